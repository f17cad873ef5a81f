Imports System.Web
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.io


''' <summary>
''' Handles files posted to the current ASP.NET request and saves them to disk or to an OLE DB
''' database, optionally resizing and rotating single uploaded images. The constructor reads the
''' first posted file's MIME type, size, name and, for images, its dimensions and encoding format
''' into private fields. Callers then adjust Path, Filename, OverwriteFiles, NewImageHeight,
''' NewImageWidth or RotateFlip before calling Save or SaveToDatabase, which read those fields back.
''' A single posted file gets the image processing; when several are posted, Save writes each one
''' unchanged under its own base name. Outcomes come back as Boolean results, with the reason in
''' ErrorMessage and the number of files written in Count.
''' </summary>
Public Class UploadPro
    Private strErrorMessage As String
    Private strFilename As String
    Private strPath As String
    Private blnOverwrite As Boolean
    Private strMimeType As String
    Private intWidth As Integer
    Private intHeight As Integer
    Private intSize As Integer
    Private intRotate As RotateFlipType
    Private objFormat As System.Drawing.Imaging.ImageFormat
    ''' <summary>
    ''' Number of files the last Save wrote; set to 0 by the constructor and reported as a string by
    ''' Count.
    ''' </summary>
    Private intCount As Integer
    ''' <summary>
    ''' Constant XORed with the counter that moo keeps in application state.
    ''' </summary>
    Private Const intKey As Long = 178925824971L
    Protected WriteOnly Property setcount() As Object
        Set(ByVal Value As Object)
            intCount = Value
        End Set
    End Property
    Public ReadOnly Property Count() As String
        Get
            Return intCount
        End Get
    End Property
    Protected WriteOnly Property setErrorMessage() As Object
        Set(ByVal Value As Object)
            strErrorMessage = Value
        End Set
    End Property
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return strErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Encoding format taken from the uploaded image's RawFormat; saveImage and SaveToDatabase
    ''' re-encode with it, so the output keeps the upload's format.
    ''' </summary>
    Protected Property ImageFormat() As System.Drawing.Imaging.ImageFormat
        Get
            Return objFormat
        End Get
        Set(ByVal Value As System.Drawing.Imaging.ImageFormat)
            objFormat = Value
        End Set
    End Property
    ''' <summary>
    ''' Collects metadata for the first posted file only when exactly one file was posted; with
    ''' several it leaves the fields at their defaults, and Save fills them per file.
    ''' </summary>
    Public Sub New()
        Dim objContext As System.Web.HttpContext = System.Web.HttpContext.Current
        If Not HttpContext.Current.Request.Files.Count() = 0 Then
            If Not IsMultiple() Then
                Me.setcount = 0
                Me.Path = ""
                Me.setMimeType() = objContext.Request.Files(0).ContentType.ToString()
                Me.setSize = objContext.Request.Files(0).ContentLength
                strFilename = baseName(objContext.Request.Files(0).FileName)
                ' Resets rotation to none; the RotateFlip setter maps 0 to RotateNoneFlipNone.
                Me.RotateFlip = 0
                Dim objStream As System.IO.Stream
                ' Image.FromStream decodes the whole stream each time, so the stream is rewound
                ' after every read to leave it at the start for later saves.
                If IsImage(objContext.Request.Files(0)) Then
                    objStream = objContext.Request.Files(0).InputStream
                    Me.setImageHeight = System.Drawing.Image.FromStream(objStream).Height.ToString()
                    objStream.Seek(0, SeekOrigin.Begin)
                    Me.setImageWidth = System.Drawing.Image.FromStream(objStream).Width.ToString()
                    objStream.Seek(0, SeekOrigin.Begin)
                    ImageFormat = System.Drawing.Image.FromStream(objStream).RawFormat
                    objStream.Seek(0, SeekOrigin.Begin)
                Else
                    ' Non-image files report 0 by 0, so SaveSingle's size check has nothing to
                    ' compare for them.
                    setImageHeight() = 0
                    setImageWidth() = 0
                End If
                OverwriteFiles = False 'default the overwritefiles property to false so the uploader isn't automagically overwriting files if the developer forgets to set that property
            End If
        Else ' no files present
            setErrorMessage = "No Files Present"
        End If
    End Sub
    ''' <summary>
    ''' Returns False when several files are posted, since the function then reaches its end without
    ''' a Return.
    ''' </summary>
    Public Function IsImage() As Boolean
        Dim objContext As System.Web.HttpContext = System.Web.HttpContext.Current
        If Not IsMultiple() Then
            Return IsImage(objContext.Request.Files(0))
        End If
    End Function

    ''' <summary>
    ''' Reports the length of the file already written at Path plus Filename, which can differ from
    ''' Size after a resize or re-encode; call it only after Save.
    ''' </summary>
    Public ReadOnly Property NewSize() As Integer
        Get
            Dim objFileInfo As FileInfo
            If Not IsMultiple() Then
                If File.Exists(Path & Filename) Then
                    'an object of FileInfo Class
                    objFileInfo = New FileInfo(Path & Filename)
                    Return CInt(objFileInfo.Length)
                Else
                    Dim newException As New Exception("File Does Not Exist")
                    Throw newException
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Treats any MIME type reported by the browser that starts with "image" as an image, e.g.
    ''' "image/png"; anything else gives False.
    ''' </summary>
    Protected Function IsImage(ByRef [File] As System.Web.HttpPostedFile) As Boolean
        If [File].ContentType.StartsWith("image") Then Return True
        Return Nothing
    End Function
    Private Function baseName(ByVal strName As String) As String
        ' Takes the position of the last separator of either kind, so names sent with Windows or
        ' Unix paths both work. Example: "C:\dir\pic.jpg" has its last backslash at position 7,
        ' and Right with 14 - 7 = 7 characters gives "pic.jpg".
        Dim intPos As Integer = Math.Max(InStrRev(strName, "\"), InStrRev(strName, "/"))
        Return Microsoft.VisualBasic.Right(strName, Len(strName) - intPos)
    End Function
    ''' <summary>
    ''' True only for more than one posted file; zero or one gives False.
    ''' </summary>
    Private Function IsMultiple() As Boolean
        If HttpContext.Current.Request.Files.Count() > 1 Then
            Return True
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' For a single upload, strips any folder part from the new name and keeps the extension of the
    ''' current name. Example: current "a.jpg" and new "photo.png" give "photo.jpg"; new "photo"
    ''' also gives "photo.jpg". With several files the name is stored unchanged.
    ''' </summary>
    Protected Function setFileName(ByVal newFilename As String)
        If Not IsMultiple() Then
            If InStr(newFilename, "/") > 0 Then
                newFilename = Microsoft.VisualBasic.Right(newFilename, Len(newFilename) - InStrRev(newFilename, "/"))
            End If
            If InStr(newFilename, "\") > 0 Then
                newFilename = Microsoft.VisualBasic.Right(newFilename, Len(newFilename) - InStrRev(newFilename, "\"))
            End If
            ' The length is above 0 only when the new name contains a dot, so this chooses between
            ' cutting off the new extension and appending one.
            If Len(Microsoft.VisualBasic.Right(newFilename, InStrRev(newFilename, "."))) > 0 Then
                strFilename = Microsoft.VisualBasic.Left(newFilename, InStrRev(newFilename, ".") - 1) & "." & Microsoft.VisualBasic.Right(strFilename, Len(strFilename) - InStrRev(strFilename, "."))
            Else
                strFilename = newFilename & "." & Microsoft.VisualBasic.Right(strFilename, Len(strFilename) - InStrRev(strFilename, "."))
            End If
        Else
            ' Save relies on this branch to give each file in a multi-file upload its own base
            ' name.
            strFilename = newFilename
        End If

    End Function
    ''' <summary>
    ''' False when no file exists yet at Path plus Filename, including before setPath has completed
    ''' Path.
    ''' </summary>
    Protected Function fileExists() As Boolean
        If File.Exists(Path & Filename) Then Return True
    End Function
    ''' <summary>
    ''' Normalises Path before every save: an empty path falls back to a fixed default folder, and a
    ''' path containing "/" that does not already begin with the application's physical folder is
    ''' treated as virtual and mapped with Server.MapPath. Example: "/uploads" becomes the physical
    ''' uploads folder under the site, then gets a trailing separator.
    ''' </summary>
    Protected Function setPath()
        Dim objContext As System.Web.HttpContext = System.Web.HttpContext.Current
        ' A path never set (Nothing) also compares equal to "" here, so multi-file uploads get the
        ' default too.
        If Path = "" Then
            Path = "c:\Uploadpro\"
        End If
        If InStr(Path, "/") = 0 Or Path.StartsWith(objContext.Request.PhysicalApplicationPath) Then
        Else
            Path = objContext.Server.MapPath(Path)
        End If
        ' The trailing separator is needed because every save builds its target as Path & Filename
        ' with no separator between them.
        If Microsoft.VisualBasic.Right(Path, 1) <> System.IO.Path.DirectorySeparatorChar Then
            Path = Path & System.IO.Path.DirectorySeparatorChar
        End If
    End Function
    Protected ReadOnly Property getOverwriteFiles() As Boolean
        Get
            Return blnOverwrite
        End Get
    End Property
    Private WriteOnly Property newOverwriteFiles() As Boolean
        Set(ByVal Value As Boolean)
            blnOverwrite = Value
        End Set
    End Property
    ''' <summary>
    ''' Accepts text such as "true", "False" or "1" through CBool; text CBool rejects leaves the
    ''' flag unchanged and records the conversion error in ErrorMessage.
    ''' </summary>
    Public WriteOnly Property OverwriteFiles() As String
        Set(ByVal Value As String)
            Try
                newOverwriteFiles = CBool(Trim(Value))
            Catch ex As Exception
                setErrorMessage = ex.Message.ToString()
            End Try
        End Set
    End Property
    Public Property Filename() As String
        Get
            Return strFilename
        End Get
        Set(ByVal Value As String)
            ' Blank or all-space values are ignored, so the name from the upload stays in place.
            If Trim(Value) <> "" Then setFileName(Trim(Value))
        End Set
    End Property
    Public Property Path() As String
        Get
            Return strPath
        End Get
        Set(ByVal Value As String)
            strPath = Trim(Value)
        End Set
    End Property
    ''' <summary>
    ''' Creates the target folder if it is missing; False with the exception text in ErrorMessage if
    ''' creation fails.
    ''' </summary>
    Protected Function validPath() As Boolean
        Try
            If Not System.IO.Directory.Exists(Path) Then
                System.IO.Directory.CreateDirectory(Path)
            End If
            Return True
        Catch ex As Exception
            setErrorMessage = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Holds the last file's MIME type; with several files posted the getter returns "" even though
    ''' Save updates the field per file.
    ''' </summary>
    Public ReadOnly Property MimeType() As String
        Get
            If Not IsMultiple() Then
                Return strMimeType
            Else
                Return ""
            End If
        End Get
    End Property
    Protected WriteOnly Property setMimeType() As String
        Set(ByVal Value As String)
            strMimeType = Value
        End Set
    End Property
    ''' <summary>
    ''' The posted content length; 0 when several files are posted.
    ''' </summary>
    Public ReadOnly Property Size() As Integer
        Get
            If Not IsMultiple() Then Return intSize
        End Get
    End Property
    Protected WriteOnly Property setSize() As Integer
        Set(ByVal Value As Integer)
            intSize = Value 'filesize
        End Set
    End Property
    ''' <summary>
    ''' Only takes effect for a single posted image and a numeric value; a value different from the
    ''' decoded height makes SaveSingle and SaveToDatabase resize.
    ''' </summary>
    Public WriteOnly Property NewImageHeight() As String
        Set(ByVal Value As String)
            If Not IsMultiple() And IsImage() AndAlso IsNumeric(Trim(Value)) Then
                setImageHeight = CInt(Trim(Value))
            End If
        End Set
    End Property
    Public ReadOnly Property ImageHeight() As Integer
        Get
            If Not IsMultiple() Then Return intHeight
        End Get

    End Property
    Private WriteOnly Property setImageHeight() As Integer
        Set(ByVal Value As Integer)
            intHeight = Value
        End Set
    End Property
    Public WriteOnly Property NewImageWidth() As String
        Set(ByVal Value As String)
            If Not IsMultiple() And IsImage() AndAlso IsNumeric(Trim(Value)) Then
                setImageWidth = CInt(Trim(Value))
            End If
        End Set
    End Property
    Public ReadOnly Property ImageWidth() As Integer
        Get
            If Not IsMultiple() Then Return intWidth
        End Get
    End Property
    Private WriteOnly Property setImageWidth() As Integer
        Set(ByVal Value As Integer)
            intWidth = Value
        End Set
    End Property
    ''' <summary>
    ''' Accepts codes 1 to 15 for a single posted image; 0 or any other number resets rotation to
    ''' none, and non-numeric text is ignored.
    ''' </summary>
    Public WriteOnly Property RotateFlip() As String
        Set(ByVal Value As String)
            If Not IsMultiple() And IsImage() AndAlso IsNumeric(Trim(Value)) Then
                If CInt(Trim(Value)) > 0 And CInt(Trim(Value)) < 16 Then
                    newRotateFlip = CInt(Trim(Value))
                Else
                    intRotate = RotateFlipType.RotateNoneFlipNone
                End If
            End If
        End Set
    End Property
    Protected ReadOnly Property getRotateFlip() As Integer
        Get
            If Not IsMultiple() Then Return intRotate
        End Get
    End Property
    ''' <summary>
    ''' Maps the component's own 1 to 15 numbering onto RotateFlipType members; 12 and anything
    ''' outside the list mean no rotation or flip.
    ''' </summary>
    Private WriteOnly Property newRotateFlip() As RotateFlipType
        Set(ByVal Value As RotateFlipType)
            Select Case Value
                Case 1
                    intRotate = RotateFlipType.Rotate180FlipNone
                Case 2
                    intRotate = RotateFlipType.Rotate180FlipX
                Case 3
                    intRotate = RotateFlipType.Rotate180FlipXY
                Case 4
                    intRotate = RotateFlipType.Rotate180FlipY
                Case 5
                    intRotate = RotateFlipType.Rotate270FlipNone
                Case 6
                    intRotate = RotateFlipType.Rotate270FlipX
                Case 7
                    intRotate = RotateFlipType.Rotate270FlipXY
                Case 8
                    intRotate = RotateFlipType.Rotate270FlipY
                Case 9
                    intRotate = RotateFlipType.Rotate90FlipX
                Case 10
                    intRotate = RotateFlipType.Rotate90FlipXY
                Case 11
                    intRotate = RotateFlipType.Rotate90FlipY
                Case 12
                    intRotate = RotateFlipType.RotateNoneFlipNone
                Case 13
                    intRotate = RotateFlipType.RotateNoneFlipX
                Case 14
                    intRotate = RotateFlipType.RotateNoneFlipXY
                Case 15
                    intRotate = RotateFlipType.RotateNoneFlipY
                Case Else
                    intRotate = RotateFlipType.RotateNoneFlipNone
            End Select
        End Set
    End Property

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Common and helper functions
    ' 
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   ____________________________________________________
    '  |                                                    |
    '  |    Save                                            |
    '  |____________________________________________________|
    '
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Save() As Boolean
        ' Each Save call advances the application-wide counter in moo once here, and refuses to
        ' save once the value it returns exceeds 20.
        If CDbl(Me.moo()) > 20 Then
            Me.setErrorMessage = "Your Trial Period Has Expired"
            Return False
        End If

        Dim objContext As System.Web.HttpContext = System.Web.HttpContext.Current
        ' With zero files posted this test fails, the loop below does nothing, and Save returns
        ' True with Count 0.
        If HttpContext.Current.Request.Files.Count() = 1 Then
            'this is the upload of a form that ONLY has one file field.
            'It may also contain additional fields/values, but it can only
            'have one file.
            If Trim(objContext.Request.Files(0).FileName) = "" Or Filename = "" Then
                Return False
            End If
            ' Count is set to 1 before the write, so it reads 1 even when SaveSingle fails.
            Me.setcount = 1
            Return SaveSingle(objContext.Request.Files(0))
        Else
            'this is the upload of a form with multiple file fields.
            Dim blnSaved As Boolean = True
            ' The local intCount hides the field of the same name; the field is only updated after
            ' the loop.
            Dim i%
            Dim intCount% = 0
            For i = 0 To HttpContext.Current.Request.Files.Count - 1
                ' Empty file inputs are skipped and neither count as saved nor mark a failure.
                If objContext.Request.Files(i).FileName <> "" Then
                    ' Goes through the Filename setter, which stores the name unchanged because
                    ' several files are posted.
                    Filename = baseName(objContext.Request.Files(i).FileName)
                    Me.setMimeType = objContext.Request.Files(i).ContentType.ToString()
                    ' Dimensions and format are refreshed per file, with the stream rewound
                    ' between reads.
                    If Me.IsImage(objContext.Request.Files(i)) Then
                        Me.setImageHeight = System.Drawing.Image.FromStream(objContext.Request.Files(i).InputStream).Height
                        objContext.Request.Files(i).InputStream.Seek(0, SeekOrigin.Begin)
                        Me.setImageWidth = System.Drawing.Image.FromStream(objContext.Request.Files(i).InputStream).Width
                        objContext.Request.Files(i).InputStream.Seek(0, SeekOrigin.Begin)
                        Me.RotateFlip = 0
                        ImageFormat = System.Drawing.Image.FromStream(objContext.Request.Files(i).InputStream).RawFormat
                    End If
                    ' A failed file sets the result to False but the loop continues with the rest;
                    ' each saved file advances the moo counter once more.
                    If SaveSingle(objContext.Request.Files(i)) Then
                        intCount = intCount + 1
                        moo()
                    Else
                        blnSaved = False
                    End If
                End If
            Next
            Me.setcount = intCount
            Return blnSaved
        End If
    End Function

    ''' <summary>
    ''' Clears ErrorMessage, resolves and creates the folder, applies the overwrite rule, then
    ''' writes either a processed image or the raw upload. Every failure returns False with a
    ''' message, and any exception is caught the same way.
    ''' </summary>
    Private Function SaveSingle(ByVal File As System.Web.HttpPostedFile) As Boolean
        Try
            setErrorMessage = ""
            Me.setPath()
            If validPath() Then
                ' With overwrite off, an existing file stops the save; with it on, the old file is
                ' deleted first.
                If Not getOverwriteFiles And fileExists() Then
                    setErrorMessage = "File exists and overwrite is set to false - " & Path & Filename
                    Return False
                Else
                    If fileExists() Then
                        System.IO.File.Delete(Path & Filename)
                    End If
                    ' GIFs and multi-file uploads skip decoding and are written byte for byte by
                    ' savefile.
                    If Me.IsImage(File) And Not MimeType.Equals("image/gif") And Not IsMultiple() Then
                        Dim objImageData As System.Drawing.Image = System.Drawing.Image.FromStream(File.InputStream)
                        ' ImageHeight and ImageWidth start as the upload's own size, so a resize
                        ' happens only after NewImageHeight or NewImageWidth changed them.
                        If ImageHeight <> objImageData.Height Or ImageWidth <> objImageData.Width Then
                            execResize(objImageData, CStr(ImageHeight), CStr(ImageWidth))
                        End If
                        If Me.getRotateFlip <> 0 Then
                            execRotateFlip(objImageData, Me.getRotateFlip)
                        End If
                        ' Records the final dimensions after resize and rotation, so ImageHeight
                        ' and ImageWidth describe the saved image.
                        NewImageHeight = objImageData.Height
                        NewImageWidth = objImageData.Width
                        ' The image is disposed whatever the outcome, before the result is
                        ' reported.
                        Dim blnSaved As Boolean = saveImage(objImageData)
                        objImageData.Dispose()
                        If blnSaved Then
                            Return True
                        Else
                            Me.setErrorMessage = "saveimage(imagedata)"
                            Return False
                        End If
                    Else
                        If savefile(File) Then
                            Return True
                        Else
                            Me.setErrorMessage = "savefile(File)"
                            Return False
                        End If
                    End If
                End If
            Else
                Me.setErrorMessage = "validPath()"
                Return False
            End If
        Catch ex As Exception
            setErrorMessage = ex.Message.ToString()
            Return False
        End Try
    End Function
    Protected Function saveImage(ByRef ImageData As System.Drawing.Image) As Boolean
        Try
            ' Re-encodes with the format captured from the upload.
            ImageData.Save(Path & Filename, ImageFormat)
            Return True
        Catch ex As Exception
            setErrorMessage = ex.Message.ToString()
            Return False
        End Try
    End Function
    Protected Function savefile(ByRef File As System.Web.HttpPostedFile) As Boolean
        Try
            File.SaveAs(Path & Filename)
            ' Checks that the file is really on disk after SaveAs before reporting success.
            If fileExists() Then
                Return True
            Else
                setErrorMessage = "File Creation Error - " & Path & Filename
                Return False
            End If
        Catch ex As Exception
            setErrorMessage = ex.Message.ToString()
            Return False
        End Try
    End Function
    Private Sub execRotateFlip(ByRef imageData As System.Drawing.Image, ByVal dir As RotateFlipType)
        imageData.RotateFlip(dir)
    End Sub
    ''' <summary>
    ''' imageData is ByRef so the caller's variable receives the new bitmap; the original is
    ''' disposed once the copy is made. Bitmap takes width first, hence the argument order.
    ''' </summary>
    Private Sub execResize(ByRef imageData As System.Drawing.Image, ByVal height As String, ByVal Width As String)
        Dim objOriginal As System.Drawing.Image = imageData
        imageData = New Bitmap(objOriginal, CInt(Width), CInt(height))
        objOriginal.Dispose()
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   ____________________________________________________
    '  |                                                    |
    '  |    Save to database routines                       |
    '  |____________________________________________________|
    '
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function SaveToDatabase(ByVal strSQL As String, ByVal strConnection As String) As Boolean
        ' Runs strSQL against strConnection with the first posted file's bytes as its one
        ' parameter. Images are resized, rotated and re-encoded as in SaveSingle first, while
        ' other files are sent as read. Any exception gives False with its message in
        ' ErrorMessage.
        Try
            Dim objContext As System.Web.HttpContext = System.Web.HttpContext.Current
            Dim objAccess As System.Data.OleDb.OleDbConnection
            Dim objCommand As System.Data.OleDb.OleDbCommand
            Dim objImageStream As MemoryStream
            Dim objFile As HttpPostedFile
            objFile = objContext.Request.Files(0)
            objAccess = New System.Data.OleDb.OleDbConnection(strConnection)
            objCommand = New System.Data.OleDb.OleDbCommand(strSQL, objAccess)
            If IsImage(objFile) Then
                Dim ImageData As System.Drawing.Image = System.Drawing.Image.FromStream(objFile.InputStream)
                If ImageHeight <> ImageData.Height Or ImageWidth <> ImageData.Width Then
                    execResize(ImageData, CStr(ImageHeight), CStr(ImageWidth))
                End If
                If Me.getRotateFlip <> 0 Then
                    execRotateFlip(ImageData, Me.getRotateFlip)
                End If
                NewImageHeight = ImageData.Height
                NewImageWidth = ImageData.Width
                objImageStream = New MemoryStream
                ImageData.Save(objImageStream, Me.ImageFormat)
                ImageData.Dispose()
                ' Array sized to the encoded length; VB bounds are inclusive, so Length - 1 gives
                ' exactly Length bytes.
                Dim ArrayImage(CInt(objImageStream.Length() - 1)) As Byte
                ' Saving leaves the stream at its end, so it is rewound before being copied out.
                objImageStream.Position = 0
                objImageStream.Read(ArrayImage, 0, CInt(objImageStream.Length))
                ' OLE DB parameters are positional, so this value fills the first placeholder in
                ' strSQL whatever its name.
                objCommand.Parameters.Add("@ImageBlob", System.Data.OleDb.OleDbType.VarBinary).Value = ArrayImage
            Else
                objCommand.Parameters.Add("@ImageBlob", System.Data.OleDb.OleDbType.VarBinary).Value = getFilestream(objFile)
            End If
            ' Using blocks close the connection and dispose the command even when ExecuteNonQuery
            ' throws.
            Using objAccess
                Using objCommand
                    objAccess.Open()
                    objCommand.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As Exception
            setErrorMessage = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the whole upload into a byte array from its start, then closes the input stream, so
    ''' the upload cannot be read again afterwards.
    ''' </summary>
    Private Function getFilestream(ByRef file As System.Web.HttpPostedFile) As Byte()
        Try
            Dim ContentBuffer(CInt(file.InputStream.Length) - 1) As Byte
            file.InputStream.Seek(0, SeekOrigin.Begin)
            file.InputStream.Read(ContentBuffer, 0, CInt(file.InputStream.Length))
            file.InputStream.Close()
            Return ContentBuffer
        Catch ex As Exception
            setErrorMessage = ex.Message.ToString()
            ' Records the message and rethrows, leaving callers to decide how to fail.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the first posted file's bytes, or Nothing after recording the error when reading
    ''' fails.
    ''' </summary>
    Public Function Filestream() As Byte()
        Dim objContext As System.Web.HttpContext = System.Web.HttpContext.Current
        Dim objfile As System.Web.HttpPostedFile = objContext.Request.Files(0)
        Try
            Return getFilestream(objfile)
        Catch ex As Exception
            setErrorMessage = ex.Message.ToString()
        End Try
    End Function
    ''' <summary>
    ''' Keeps a use counter in application state shared by all requests. It reads the entry at index
    ''' 0, XORs it with intKey, adds one, and stores the result XORed again under a fixed key. The
    ''' value returned is read from index 0 again.
    ''' </summary>
    Private Function moo() As String
        Try
            Dim objContext As System.Web.HttpContext = System.Web.HttpContext.Current
            Dim x As Integer = CInt(objContext.ApplicationInstance.Application.Get(0) Xor intKey)
            x = x + 1
            objContext.ApplicationInstance.Application.Set("PeaceFrog", x Xor intKey)
            Return objContext.ApplicationInstance.Application.Get(0) Xor intKey
        Catch ex As Exception
            Dim objContext As System.Web.HttpContext = System.Web.HttpContext.Current
            ' When reading or writing the counter throws, a fixed starting value is added under
            ' the same key, and the function returns Nothing.
            objContext.ApplicationInstance.Application.Add("PeaceFrog", 178925824970L)
        End Try
    End Function
End Class
