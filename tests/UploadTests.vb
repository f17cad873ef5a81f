Public Class UploadTests
    Implements IClassFixture(Of ExampleHost)

    Private ReadOnly objHost As ExampleHost
    Private ReadOnly objText As Byte() = Text.Encoding.ASCII.GetBytes("hello, upload" & vbLf)

    Public Sub New(ByVal objHost As ExampleHost)
        Me.objHost = objHost
    End Sub

    <Fact>
    Public Sub InspectsTextAndImage()
        Dim objLines = objHost.Post("Action=Filestream", ("notes.txt", objText))
        Assert.Equal({"14", "text/plain", "14", "False", "0", "0"}, {objLines("Result"), objLines("MimeType"), objLines("Size"), objLines("IsImage"), objLines("ImageWidth"), objLines("ImageHeight")})
        Dim objPng As Byte() = ExampleHost.Picture(40, 20, Imaging.ImageFormat.Png)
        objLines = objHost.Post("Action=Filestream", ("red.png", objPng))
        Assert.Equal({CStr(objPng.Length), "image/png", CStr(objPng.Length), "True", "40", "20", "red.png"}, {objLines("Result"), objLines("MimeType"), objLines("Size"), objLines("IsImage"), objLines("ImageWidth"), objLines("ImageHeight"), objLines("Filename")})
    End Sub

    <Fact>
    Public Sub SavesUnderNewNameKeepingExtension()
        Dim strFolder As String = objHost.Uploads("save")
        Dim objLines = objHost.Post("Action=Save|Path=/uploads/save|Filename=renamed", ("notes.txt", objText))
        Assert.Equal({"True", "1", "renamed.txt", "14"}, {objLines("Result"), objLines("Count"), objLines("Filename"), objLines("NewSize")})
        Assert.Equal(objText, File.ReadAllBytes(Path.Combine(strFolder, "renamed.txt")))
    End Sub

    <Fact>
    Public Sub OverwritesOnlyWhenAllowed()
        Dim strFolder As String = objHost.Uploads("overwrite")
        Assert.Equal("True", objHost.Post("Action=Save|Path=~/uploads/overwrite", ("notes.txt", objText))("Result"))
        Dim objLines = objHost.Post("Action=Save|Path=~/uploads/overwrite|OverwriteFiles=false", ("notes.txt", {65}))
        Assert.Equal("False", objLines("Result"))
        Assert.Contains("notes.txt", objLines("ErrorMessage"))
        Assert.Equal(objText, File.ReadAllBytes(Path.Combine(strFolder, "notes.txt")))
        Assert.Equal("True", objHost.Post("Action=Save|Path=~/uploads/overwrite|OverwriteFiles=true", ("notes.txt", {65}))("Result"))
        Assert.Equal({65}, File.ReadAllBytes(Path.Combine(strFolder, "notes.txt")))
    End Sub

    <Fact>
    Public Sub ResizesAndRotatesImagesButNotGif()
        Dim strFolder As String = objHost.Uploads("images")
        Dim objLines = objHost.Post("Action=Save|Path=/uploads/images|NewImageWidth=20|NewImageHeight=10", ("red.png", ExampleHost.Picture(40, 20, Imaging.ImageFormat.Png)))
        Using objImage As Image = Image.FromFile(Path.Combine(strFolder, "red.png"))
            Assert.Equal({20, 10}, {objImage.Width, objImage.Height})
            Assert.Equal(Imaging.ImageFormat.Png, objImage.RawFormat)
        End Using
        Assert.Equal(CStr(New FileInfo(Path.Combine(strFolder, "red.png")).Length), objLines("NewSize"))
        objHost.Post("Action=Save|Path=/uploads/images|RotateFlip=7", ("red.jpg", ExampleHost.Picture(40, 20, Imaging.ImageFormat.Jpeg)))
        Using objImage As Image = Image.FromFile(Path.Combine(strFolder, "red.jpg"))
            Assert.Equal({20, 40}, {objImage.Width, objImage.Height})
        End Using
        Dim objGif As Byte() = ExampleHost.Picture(40, 20, Imaging.ImageFormat.Gif)
        Assert.Equal("True", objHost.Post("Action=Save|Path=/uploads/images|NewImageWidth=20", ("red.gif", objGif))("Result"))
        Assert.Equal(objGif, File.ReadAllBytes(Path.Combine(strFolder, "red.gif")))
    End Sub

    <Fact>
    Public Sub SavesSeveralFilesUnderTheirNames()
        Dim strFolder As String = objHost.Uploads("several")
        Dim objLines = objHost.Post("Action=Save|Path=/uploads/several", ("one.txt", objText), ("two.txt", {65}), ("red.jpg", ExampleHost.Picture(40, 20, Imaging.ImageFormat.Jpeg)))
        Assert.Equal({"True", "3"}, {objLines("Result"), objLines("Count")})
        Assert.Equal({"one.txt", "red.jpg", "two.txt"}, Directory.GetFiles(strFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub DropsFolderFromNewFilename()
        Dim strFolder As String = objHost.Uploads("sub")
        Assert.Equal("small.png", objHost.Post("Action=Save|Path=/uploads/sub|Filename=sub/small.png", ("red.png", ExampleHost.Picture(4, 2, Imaging.ImageFormat.Png)))("Filename"))
        Assert.True(File.Exists(Path.Combine(strFolder, "small.png")))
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
        objHost.Uploads("trial")
        For intSave As Integer = 1 To 20
            Assert.Equal("True", objHost.Post("Action=Save|Path=/uploads/trial|Filename=file" & intSave, ("notes.txt", {65}))("Result"))
        Next
        Dim objLines = objHost.Post("Action=Save|Path=/uploads/trial|Filename=file21", ("notes.txt", {65}))
        Assert.Equal({"False", "Your Trial Period Has Expired"}, {objLines("Result"), objLines("ErrorMessage")})
    End Sub
End Class
