' The example page: a form that posts files to UploadPro, and the results of its call, one a line.
Public Class Handler
    Implements IHttpHandler

    ''' <summary>
    ''' Form fields copied onto the UploadPro properties of the same names before any action.
    ''' Connection and SQL are also shown on the form, but they only become arguments of
    ''' SaveToDatabase.
    ''' </summary>
    Private Shared ReadOnly strProperties As String() = {"Path", "Filename", "OverwriteFiles", "NewImageWidth", "NewImageHeight", "RotateFlip"}

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim objForm As System.Collections.Specialized.NameValueCollection = context.Request.Form
        ' Any method other than POST, such as a browser's first GET, gets the blank form and
        ' returns without creating UploadPro.
        If context.Request.HttpMethod <> "POST" Then
            context.Response.ContentType = "text/html"
            context.Response.Write("<html><body><form method=""post"" enctype=""multipart/form-data"">" &
                "<input type=""file"" name=""File1""><br><input type=""file"" name=""File2""><br>")
            For Each strName As String In strProperties.Concat({"Connection", "SQL"})
                context.Response.Write(strName & " <input name=""" & strName & """><br>")
            Next
            For Each strName As String In {"Save", "SaveToDatabase", "Filestream"}
                context.Response.Write("<input type=""submit"" name=""Action"" value=""" & strName & """> ")
            Next
            context.Response.Write("</form></body></html>")
            Exit Sub
        End If
        context.Response.ContentType = "text/plain"
        Dim objUpload As New ComponentPro.UploadPro()
        For Each strName As String In strProperties
            ' An empty or absent field leaves the property at its default, since Nothing equals ""
            ' in VB; otherwise late binding converts the string to the property's type.
            If objForm(strName) <> "" Then CallByName(objUpload, strName, CallType.Set, objForm(strName))
        Next
        ' These are read after the action, in this order, each through WriteLine, so a getter that
        ' throws prints its message and the remaining lines still print.
        Dim strNames As New List(Of String) From {"Count", "ErrorMessage", "Filename", "MimeType", "Size", "IsImage", "ImageWidth", "ImageHeight"}
        Select Case objForm("Action")
            Case "SaveToDatabase"
                WriteLine(context, "Result", Function() objUpload.SaveToDatabase(objForm("SQL"), objForm("Connection")))
            Case "Filestream"
                WriteLine(context, "Result", Function() objUpload.Filestream().Length)
            ' Any other Action value, including none, saves.
            Case Else
                Dim blnSaved As Boolean = objUpload.Save()
                WriteLine(context, "Result", Function() blnSaved)
                ' NewSize is read only after a successful save of exactly one posted file.
                If blnSaved And context.Request.Files.Count = 1 Then strNames.Add("NewSize")
        End Select
        For Each strName As String In strNames
            WriteLine(context, strName, Function() CallByName(objUpload, strName, CallType.Get))
        Next
    End Sub

    ' Writes "Name: value" on one line, or the message of what reading the value threw.
    Private Sub WriteLine(ByVal context As HttpContext, ByVal strName As String, ByVal objValue As Func(Of Object))
        Dim strValue As String
        Try
            strValue = CStr(objValue())
        Catch ex As Exception
            strValue = ex.Message
        End Try
        ' Dropping CR and turning LF into a space keeps a value such as "a" CR LF "b" on one line
        ' as "a b", which lets ExampleHost.Post split the response at LF.
        context.Response.Write(strName & ": " & Replace(Replace(strValue, vbCr, ""), vbLf, " ") & vbLf)
    End Sub
End Class
