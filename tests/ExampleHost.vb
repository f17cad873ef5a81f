' Starts example/run on a free port for a test class (a new application each time), posts its form and reads the result lines.
Public Class ExampleHost
    Implements IDisposable

    Public ReadOnly Folder As String
    Private ReadOnly objServer As Process
    Private ReadOnly objClient As New HttpClient()

    Public Sub New()
        Folder = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Folder, "example", "run"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd("/"c))
        Loop
        Folder = Path.Combine(Folder, "example")
        Dim objListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort As Integer = CType(objListener.LocalEndpoint, Net.IPEndPoint).Port
        objListener.Stop()
        objServer = Process.Start(New ProcessStartInfo("bash", Path.Combine(Folder, "run") & " " & intPort) With {.UseShellExecute = False})
        objClient.BaseAddress = New Uri("http://127.0.0.1:" & intPort & "/")
        For intTry As Integer = 1 To 120
            Try
                If objClient.GetAsync("").Result.IsSuccessStatusCode Then Exit Sub
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
        Throw New Exception("the example did not answer")
    End Sub

    ' Posts the form: strFields as "Name=value|Name=value", each file by its name (which gives its type) and bytes.
    Public Function Post(ByVal strFields As String, ParamArray objFiles() As (Name As String, Data As Byte())) As Dictionary(Of String, String)
        Dim objForm As New MultipartFormDataContent()
        For Each strField As String In strFields.Split("|"c)
            Dim intEquals As Integer = strField.IndexOf("="c)
            objForm.Add(New StringContent(strField.Substring(intEquals + 1)), strField.Substring(0, intEquals))
        Next
        For intFile As Integer = 0 To objFiles.Length - 1
            Dim objFile As New ByteArrayContent(objFiles(intFile).Data)
            Dim strType As String = "text/plain"
            Select Case Path.GetExtension(objFiles(intFile).Name)
                Case ".png" : strType = "image/png"
                Case ".jpg" : strType = "image/jpeg"
                Case ".gif" : strType = "image/gif"
            End Select
            objFile.Headers.ContentType = New Headers.MediaTypeHeaderValue(strType)
            objForm.Add(objFile, "File" & (intFile + 1), objFiles(intFile).Name)
        Next
        Dim objLines As New Dictionary(Of String, String)
        For Each strLine As String In objClient.PostAsync("", objForm).Result.Content.ReadAsStringAsync().Result.Split(ChrW(10))
            Dim intColon As Integer = strLine.IndexOf(": ")
            If intColon > 0 Then objLines(strLine.Substring(0, intColon)) = strLine.Substring(intColon + 2)
        Next
        Return objLines
    End Function

    ' An empty folder under the application for a test to save into; its virtual path is "/uploads/" & strName.
    Public Function Uploads(ByVal strName As String) As String
        Dim strFolder As String = Path.Combine(Folder, "uploads", strName)
        If Directory.Exists(strFolder) Then Directory.Delete(strFolder, True)
        Return strFolder
    End Function

    Public Shared Function Picture(ByVal intWidth As Integer, ByVal intHeight As Integer, ByVal objFormat As Imaging.ImageFormat) As Byte()
        Using objBitmap As New Bitmap(intWidth, intHeight), objStream As New MemoryStream()
            objBitmap.SetPixel(0, 0, Color.Red)
            objBitmap.Save(objStream, objFormat)
            Return objStream.ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", objServer.Id.ToString()).WaitForExit()
        objServer.WaitForExit()
    End Sub
End Class
