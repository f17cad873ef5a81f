' Starts example/run on a free port for a test class (a new application each time), posts its form and reads the result lines.
Public Class ExampleHost
    Implements IDisposable

    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly objServer As Process
    Private ReadOnly objClient As New HttpClient()

    Public Sub New()
        ' Climbs one parent per pass from the test binaries' folder until one holds example/run.
        Do Until File.Exists(Folder & "/example/run")
            Folder = Path.GetDirectoryName(Folder.TrimEnd("/"c))
        Loop
        Folder &= "/example"
        ' Port 0 lets the system pick a free loopback port; the listener stops at once so the run
        ' script can bind it.
        Dim objListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort As Integer = CType(objListener.LocalEndpoint, Net.IPEndPoint).Port
        objListener.Stop()
        objServer = Process.Start(New ProcessStartInfo("bash", Folder & "/run " & intPort) With {.UseShellExecute = False})
        objClient.BaseAddress = New Uri("http://127.0.0.1:" & intPort & "/")
        ' Polls up to 120 times at half-second gaps, about a minute. A refused connection surfaces
        ' from .Result as an AggregateException, and a failure status also waits and retries.
        For intTry As Integer = 1 To 120
            Try
                If objClient.GetAsync("").Result.IsSuccessStatusCode Then Exit Sub
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
        Throw New Exception("the example did not answer")
    End Sub

    ' Posts the form: strFields as "Name=value|Name=value", and each file by its name and bytes.
    Public Function Post(ByVal strFields As String, ParamArray objFiles() As (Name As String, Data As Byte())) As Dictionary(Of String, String)
        Dim objForm As New MultipartFormDataContent()
        For Each strField As String In strFields.Split("|"c)
            ' The name is the text before the first "=" and the value is everything after it, so
            ' "Connection=Provider=x;Data Source=y" keeps its inner "=". A value cannot hold "|".
            objForm.Add(New StringContent(strField.Substring(strField.IndexOf("="c) + 1)), strField.Split("="c)(0))
        Next
        For intFile As Integer = 0 To objFiles.Length - 1
            Dim objFile As New ByteArrayContent(objFiles(intFile).Data)
            ' The content type comes from the file's extension (image/png for red.png), and parts
            ' are named File0, File1 and so on.
            objFile.Headers.ContentType = New Headers.MediaTypeHeaderValue(Web.MimeMapping.GetMimeMapping(objFiles(intFile).Name))
            objForm.Add(objFile, "File" & intFile, objFiles(intFile).Name)
        Next
        Dim strLines As String = objClient.PostAsync("", objForm).Result.Content.ReadAsStringAsync().Result
        ' "Result: True" gives key Result and value True; a repeated name would make ToDictionary
        ' throw.
        Return strLines.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).ToDictionary(Function(s) s.Split(":"c)(0), Function(s) s.Substring(s.IndexOf(": ") + 2))
    End Function

    ' An empty folder of the application's for a test to save into; its virtual path is "/uploads/" & strName.
    Public Function Uploads(ByVal strName As String) As String
        Dim strFolder As String = Folder & "/uploads/" & strName
        ' Only removes what earlier runs left; the folder is not created here.
        If Directory.Exists(strFolder) Then Directory.Delete(strFolder, True)
        Return strFolder
    End Function

    Public Shared Function Picture(ByVal objFormat As Imaging.ImageFormat) As Byte()
        Using objBitmap As New Bitmap(40, 20), objStream As New MemoryStream()
            objBitmap.SetPixel(0, 0, Color.Red)
            objBitmap.Save(objStream, objFormat)
            Return objStream.ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends the default termination signal to the bash process started above, then waits for
        ' kill and the server to exit.
        Process.Start("kill", objServer.Id.ToString()).WaitForExit()
        objServer.WaitForExit()
    End Sub
End Class
