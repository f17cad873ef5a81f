''' <summary>
''' xUnit tests that run the example page in a real server through ExampleHost, post form fields and
''' files, and check the printed result lines and the files or database rows written. IClassFixture
''' gives each test class one shared host, so UploadTests' tests share one application and first
''' clear their own folders through Uploads. TrialTests takes its own host, so its saves start in an
''' application untouched by UploadTests. The handler builds a fresh UploadPro per post, so
''' properties set in one post never carry into the next.
''' </summary>
Public Class UploadTests
    Implements IClassFixture(Of ExampleHost)

    Private ReadOnly objHost As ExampleHost
    ''' <summary>
    ''' Thirteen characters and a line feed: 14 bytes, the size expected for every text upload.
    ''' </summary>
    Private ReadOnly objText As Byte() = Text.Encoding.ASCII.GetBytes("hello, upload" & vbLf)

    Public Sub New(ByVal objHost As ExampleHost)
        Me.objHost = objHost
    End Sub

    <Fact>
    Public Sub InspectsTextAndImage()
        Dim objLines = objHost.Post("Action=Filestream", ("notes.txt", objText))
        ' Filestream reports the stream's length, so Result and Size agree; plain text is no image
        ' and reports 0 by 0.
        Assert.Equal({"14", "text/plain", "14", "False", "0", "0"}, {objLines("Result"), objLines("MimeType"), objLines("Size"), objLines("IsImage"), objLines("ImageWidth"), objLines("ImageHeight")})
        Dim objPng As Byte() = ExampleHost.Picture(Imaging.ImageFormat.Png)
        objLines = objHost.Post("Action=Filestream", ("red.png", objPng))
        Assert.Equal({CStr(objPng.Length), "image/png", CStr(objPng.Length), "True", "40", "20"}, {objLines("Result"), objLines("MimeType"), objLines("Size"), objLines("IsImage"), objLines("ImageWidth"), objLines("ImageHeight")})
    End Sub

    <Fact>
    Public Sub SavesUnderNewNameAndOverwritesOnlyWhenAllowed()
        Dim strFile As String = objHost.Uploads("save") & "/renamed.txt"
        ' Path is given without "~" here and with it later. Filename has no extension, and the
        ' stored name gains .txt from the upload.
        Dim objLines = objHost.Post("Action=Save|Path=/uploads/save|Filename=renamed", ("notes.txt", objText))
        Assert.Equal({"True", "1", "renamed.txt", "14"}, {objLines("Result"), objLines("Count"), objLines("Filename"), objLines("NewSize")})
        Assert.Equal(objText, File.ReadAllBytes(strFile))
        ' With OverwriteFiles=false the existing renamed.txt makes the save fail with an error
        ' naming it. Only the next post, with true, replaces the content with the single byte 65.
        objLines = objHost.Post("Action=Save|Path=~/uploads/save|Filename=renamed|OverwriteFiles=false", ("notes.txt", {65}))
        Assert.Equal("False", objLines("Result"))
        Assert.Contains("renamed.txt", objLines("ErrorMessage"))
        Assert.Equal("True", objHost.Post("Action=Save|Path=~/uploads/save|Filename=renamed|OverwriteFiles=true", ("notes.txt", {65}))("Result"))
        Assert.Equal({65}, File.ReadAllBytes(strFile))
    End Sub

    <Fact>
    Public Sub ResizesAndRotatesImagesButNotGif()
        Dim strFolder As String = objHost.Uploads("images")
        ' The sub/ part of Filename is dropped: the file is expected directly in the folder as
        ' small.png. It is resized from 40 by 20 to 20 by 10, stays PNG, and NewSize matches its
        ' size on disk.
        Dim objLines = objHost.Post("Action=Save|Path=/uploads/images|Filename=sub/small.png|NewImageWidth=20|NewImageHeight=10", ("red.png", ExampleHost.Picture(Imaging.ImageFormat.Png)))
        Using objImage As Image = Image.FromFile(strFolder & "/small.png")
            Assert.Equal({20, 10}, {objImage.Width, objImage.Height})
            Assert.Equal(Imaging.ImageFormat.Png, objImage.RawFormat)
        End Using
        Assert.Equal({"small.png", CStr(New FileInfo(strFolder & "/small.png").Length)}, {objLines("Filename"), objLines("NewSize")})
        ' Without Filename the upload keeps its own name; the expected 20 by 40 means width and
        ' height were swapped.
        objHost.Post("Action=Save|Path=/uploads/images|RotateFlip=7", ("red.jpg", ExampleHost.Picture(Imaging.ImageFormat.Jpeg)))
        Using objImage As Image = Image.FromFile(strFolder & "/red.jpg")
            Assert.Equal({20, 40}, {objImage.Width, objImage.Height})
        End Using
        Dim objGif As Byte() = ExampleHost.Picture(Imaging.ImageFormat.Gif)
        ' A GIF reports success but is stored byte for byte, not resized.
        Assert.Equal("True", objHost.Post("Action=Save|Path=/uploads/images|NewImageWidth=20", ("red.gif", objGif))("Result"))
        Assert.Equal(objGif, File.ReadAllBytes(strFolder & "/red.gif"))
    End Sub

    <Fact>
    Public Sub SavesSeveralFilesUnderTheirNames()
        Dim strFolder As String = objHost.Uploads("several")
        Dim objLines = objHost.Post("Action=Save|Path=/uploads/several", ("one.txt", objText), ("two.txt", {65}), ("red.jpg", ExampleHost.Picture(Imaging.ImageFormat.Jpeg)))
        Assert.Equal({"True", "3"}, {objLines("Result"), objLines("Count")})
        Assert.Equal({"one.txt", "red.jpg", "two.txt"}, Directory.GetFiles(strFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
        ' OverwriteFiles=true ends with this request, so the next save into the folder fails and
        ' one.txt keeps its first content.
        objHost.Post("Action=Filestream|OverwriteFiles=true", ("notes.txt", objText))
        Assert.Equal("False", objHost.Post("Action=Save|Path=/uploads/several", ("one.txt", {65}), ("two.txt", {65}))("Result"))
        Assert.Equal(objText, File.ReadAllBytes(strFolder & "/one.txt"))
    End Sub

    <Fact>
    Public Sub StoresUploadInDatabase()
        Dim strFile As String = Path.GetTempFileName()
        Using objDatabase As New SqliteConnection("Data Source=" & strFile)
            objDatabase.Open()
            Call New SqliteCommand("CREATE TABLE Images (Data BLOB)", objDatabase).ExecuteNonQuery()
            ' The connection string arrives whole because Post splits at the first "=". The OleDb
            ' stub opens this file with SQLite and ignores the Jet provider.
            Dim strFields As String = "Action=SaveToDatabase|Connection=Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFile & "|SQL=INSERT INTO Images (Data) VALUES (@ImageBlob)"
            Assert.Equal("True", objHost.Post(strFields & "|NewImageWidth=20|NewImageHeight=10", ("red.png", ExampleHost.Picture(Imaging.ImageFormat.Png)))("Result"))
            Assert.Equal("True", objHost.Post(strFields, ("notes.txt", objText))("Result"))
            Dim objLines = objHost.Post(strFields.Replace("Images", "Missing"), ("notes.txt", objText))
            Assert.Equal("False", objLines("Result"))
            Assert.Contains("no such table: Missing", objLines("ErrorMessage"))
            Dim objFind As Process = Process.Start(New ProcessStartInfo("find", "/proc -maxdepth 3 -path */fd/* -lname " & strFile) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Each /proc/<pid>/fd/ link to the database is cut to its prefix, as /proc/123/fd/7
            ' gives /proc/123/. Only this test process may hold the file, so the server must have
            ' closed it.
            Assert.Equal({"/proc/" & Process.GetCurrentProcess().Id & "/"}, objFind.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Remove(s.IndexOf("/fd/") + 1)).Distinct())
            ' Rows are expected in insert order: the resized PNG, then the text bytes.
            Dim objReader As SqliteDataReader = New SqliteCommand("SELECT Data FROM Images", objDatabase).ExecuteReader()
            objReader.Read()
            Using objImage As Image = Image.FromStream(New MemoryStream(CType(objReader(0), Byte())))
                Assert.Equal({20, 10}, {objImage.Width, objImage.Height})
                Assert.Equal(Imaging.ImageFormat.Png, objImage.RawFormat)
            End Using
            objReader.Read()
            Assert.Equal(objText, objReader(0))
        End Using
    End Sub

    <Fact>
    Public Sub ReportsPostWithoutFiles()
        Dim objLines = objHost.Post("Action=Save|Path=/uploads/none")
        Assert.Equal({"No Files Present", "0"}, {objLines("ErrorMessage"), objLines("Count")})
    End Sub
End Class

Public Class TrialTests
    Implements IClassFixture(Of ExampleHost)

    Private ReadOnly objHost As ExampleHost

    Public Sub New(ByVal objHost As ExampleHost)
        Me.objHost = objHost
    End Sub

    <Fact>
    Public Sub RefusesTheTwentyFirstSave()
        ' Clearing the folder means none of the twenty names exists yet. Saves 1 to 20 succeed,
        ' and the 21st is refused with the trial message.
        objHost.Uploads("trial")
        For intSave As Integer = 1 To 20
            Assert.Equal("True", objHost.Post("Action=Save|Path=/uploads/trial|Filename=file" & intSave, ("notes.txt", {65}))("Result"))
        Next
        Dim objLines = objHost.Post("Action=Save|Path=/uploads/trial|Filename=file21", ("notes.txt", {65}))
        Assert.Equal({"False", "Your Trial Period Has Expired"}, {objLines("Result"), objLines("ErrorMessage")})
    End Sub
End Class
