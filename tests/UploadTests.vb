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
