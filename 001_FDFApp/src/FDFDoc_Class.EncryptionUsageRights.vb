' Partial members of FDFDoc_Class that pass form data through symmetric encryption, strip or
' detect PDF usage rights, and add image fields to the in-memory field lists. The encrypt methods
' serialize the current document through FDFSavetoStream and encrypt it with a key built from a
' string, then return a string, bytes or a written file. The decrypt methods reverse this from a
' path, a byte array or a stream. The byte helpers read and write whole files or streams. The
' image-field methods pick an _FDF entry by form name, split an index suffix off the field name,
' and then either update a matching field or append a new one, logging failures to _FDFErrors.
Option Explicit On 
Option Strict On

Imports System.text
Imports System.IO
Imports Encryption
Imports iTextSharp.text
Imports iTextSharp.text.xml
Imports iTextSharp.text.pdf
Imports System.Windows.Forms

Imports System.Drawing
Imports System.Drawing.Imaging

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Decrypted Data to File Path or Bytes"

    ''' <summary>
    ''' Decrypts the file at EncryptedFilePath with a key built from the EncryptionKey string and
    ''' the chosen provider (Rijndael by default), then writes the plain bytes to FilePath.
    ''' Decryption needs the same provider and key string used by the encrypt methods, since each
    ''' side builds its Symmetric object and key the same way. Errors from opening or decrypting are
    ''' not caught and reach the caller; only a failing Write gives False.
    ''' </summary>
    Public Function FDFDecryptData2File(ByVal FilePath As String, _
                     ByVal EncryptedFilePath As String, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Boolean

        Dim l_PDFFileData As Encryption.Data
        Dim fs As FileStream
        Dim re As Encryption.Symmetric
        Dim sr As StreamReader

        Dim l_Symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        'Assign the Key property a new Encryption.Data object containing the key. 
        l_Symmetric.Key = New Encryption.Data(EncryptionKey)

        'Call Decrypt on the encrypted file and assign the result to
        '   the object you declared above.
        sr = Nothing
        ' The StreamReader only supplies its BaseStream to Decrypt; closing the reader in Finally
        ' also closes that file handle, even when Decrypt throws.
        Try
            sr = New StreamReader(EncryptedFilePath)
            l_PDFFileData = l_Symmetric.Decrypt(sr.BaseStream)
        Finally
            If Not sr Is Nothing Then sr.Close()
        End Try

        ' FileMode.Create truncates an existing file or creates a new one; the constructor sits
        ' outside the Try, so a bad path or a locked file throws instead of returning False.
        fs = New FileStream(FilePath, FileMode.Create)

        Try
            ' Finally runs on both the success and the Catch path, so the file handle is released
            ' whether the write succeeds or fails.
            fs.Write(l_PDFFileData.Bytes, 0, l_PDFFileData.Bytes.Length)
        Catch e As Exception
            fs.Close()
            Return False
        Finally
            fs.Close()
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Same steps as the path overload, but the ciphertext comes from an in-memory byte array
    ''' wrapped in a MemoryStream; any exception from Decrypt is not caught here and reaches the
    ''' caller.
    ''' </summary>
    Public Function FDFDecryptData2File(ByVal FilePath As String, _
                     ByVal EncryptedFile() As Byte, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Boolean

        Dim l_PDFFileData As Encryption.Data
        Dim fs As FileStream
        Dim ms As MemoryStream

        Dim l_Symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        'Assign the Key property a new Encryption.Data object containing the key. 
        l_Symmetric.Key = New Encryption.Data(EncryptionKey)

        'Call Decrypt on the encrypted file and assign the result to
        '   the object you declared above.
        ms = Nothing
        Try
            ms = New MemoryStream(EncryptedFile)
            l_PDFFileData = l_Symmetric.Decrypt(ms)
        Finally
            If Not ms Is Nothing Then ms.Close()
        End Try

        fs = New FileStream(FilePath, FileMode.Create)

        Try
            fs.Write(l_PDFFileData.Bytes, 0, l_PDFFileData.Bytes.Length)
        Catch e As Exception
            fs.Close()
            Return False
        Finally
            fs.Close()
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Decrypts a caller-supplied stream and returns the plain bytes without touching the disk.
    ''' Because the wrapping StreamReader is closed in Finally, the caller's stream is closed too
    ''' when this returns, so it cannot be reused or rewound afterwards.
    ''' </summary>
    Public Function FDFDecryptData2Bytes(ByVal EncryptedFile As IO.Stream, _
                     ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Byte()

        Dim l_PDFFileData As Encryption.Data
        Dim sr As StreamReader

        Dim l_Symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        'Assign the Key property a new Encryption.Data object containing the key. 
        l_Symmetric.Key = New Encryption.Data(EncryptionKey)

        'Call Decrypt on the encrypted file and assign the result to
        '   the object you declared above.
        sr = Nothing
        Try
            sr = New StreamReader(EncryptedFile)
            l_PDFFileData = l_Symmetric.Decrypt(sr.BaseStream)
        Finally
            If Not sr Is Nothing Then sr.Close()
        End Try

        Return l_PDFFileData.Bytes
    End Function

#End Region

#Region "Decrypted string to FDF file stream functions"

    ''' <summary>
    ''' Serializes the current document as FileType through FDFSavetoStream and encrypts it with the
    ''' key built from EncryptionKey, returning the string form given by Encryption.Data.ToString.
    ''' Decrypting it needs the same provider and key string. FDFEncryptData2Byte runs the same
    ''' steps but returns raw bytes, which FDFDecryptData2Bytes and the byte overload of
    ''' FDFDecryptData2File accept.
    ''' </summary>
    Public Function FDFEncryptData2String(ByVal FileType As FDFType, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As String
        Dim l_Asymmetric As New Encryption.Asymmetric
        Dim l_Symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        'Assign the Key property a new Encryption.Data object containing the key. 
        l_Symmetric.Key = New Encryption.Data(EncryptionKey)

        'Declare an Encryption.Data object to hold the encrypted file.
        Dim l_EncryptedFile As New Encryption.Data

        'Call Encrypt on the PDF file stream and assign the result to
        '   the object you declared above.
        l_EncryptedFile = l_Symmetric.Encrypt(FDFSavetoStream(FileType, True))

        Return l_EncryptedFile.ToString()
    End Function

    ''' <summary>
    ''' Byte counterpart of FDFEncryptData2String. The returned array can later be passed, with the
    ''' same key and provider, to FDFDecryptData2Bytes through a MemoryStream or to the byte
    ''' overload of FDFDecryptData2File.
    ''' </summary>
    Public Function FDFEncryptData2Byte(ByVal FileType As FDFType, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Byte()
        Dim l_Asymmetric As New Encryption.Asymmetric
        Dim l_Symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        'Assign the Key property a new Encryption.Data object containing the key. 
        l_Symmetric.Key = New Encryption.Data(EncryptionKey)

        'Declare an Encryption.Data object to hold the encrypted file.
        Dim l_EncryptedFile As New Encryption.Data

        'Call Encrypt on the PDF file stream and assign the result to
        '   the object you declared above.
        l_EncryptedFile = l_Symmetric.Encrypt(FDFSavetoStream(FileType, True))

        Return l_EncryptedFile.Bytes
    End Function

    ''' <summary>
    ''' Encrypts the serialized document and writes the ciphertext to FilePath, replacing any
    ''' existing file. It returns False only if the write itself fails; serialization, encryption
    ''' and file-open errors propagate to the caller.
    ''' </summary>
    Public Function FDFEncryptData2File(ByVal FilePath As String, ByVal FileType As FDFType, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Boolean

        Dim l_PDFFileData As Encryption.Data
        Dim fs As FileStream

        Dim l_Asymmetric As New Encryption.Asymmetric
        Dim l_Symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        'Assign the Key property a new Encryption.Data object containing the key. 
        l_Symmetric.Key = New Encryption.Data(EncryptionKey)

        'Declare an Encryption.Data object to hold the encrypted file.
        l_PDFFileData = New Encryption.Data

        'Call Encrypt on the PDF file stream and assign the result to
        '   the object you declared above.
        l_PDFFileData = l_Symmetric.Encrypt(FDFSavetoStream(FileType, True))

        fs = New FileStream(FilePath, FileMode.Create)

        Try
            fs.Write(l_PDFFileData.Bytes, 0, l_PDFFileData.Bytes.Length)
        Catch e As Exception
            fs.Close()
            Return False
        Finally
            fs.Close()
        End Try

        Return True

    End Function

#End Region

#Region "Byte functions"

    ''' <summary>
    ''' Writes FileBytes to FilePath, creating or truncating the file. Write errors are caught and
    ''' not rethrown, so the Sub returns normally after a failed write. That includes a Nothing
    ''' array, whose Length access fails inside the Try. A bad path still throws, because the stream
    ''' is opened before the Try.
    ''' </summary>
    Public Sub SaveBytesToFile(ByVal FilePath As String, ByVal FileBytes() As Byte)

        Dim fs As FileStream

        fs = New FileStream(FilePath, FileMode.Create)

        Try
            fs.Write(FileBytes, 0, FileBytes.Length)
        Catch e As Exception
            fs.Close()
        Finally
            fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads a whole file into a new array sized from its length, opening it with FileMode.Open so
    ''' that a missing file throws. An empty file gives ReDim(-1), a zero-length array, and a file
    ''' longer than Integer.MaxValue bytes overflows CInt. A read error is rethrown after the handle
    ''' is closed.
    ''' </summary>
    Public Function ReadFileToBytes(ByVal FilePath As String) As Byte()
        Dim l_RetBytes() As Byte
        Dim fs As FileStream

        fs = New FileStream(FilePath, FileMode.Open)
        ReDim l_RetBytes(CInt(fs.Length) - 1)

        Try
            fs.Read(l_RetBytes, 0, CInt(fs.Length))
        Catch e As Exception
            fs.Close()
            Throw
        Finally
            fs.Close()
        End Try
        Return l_RetBytes
    End Function

    ''' <summary>
    ''' Same pattern as ReadFileToBytes for a caller's stream. The buffer is sized from fs.Length,
    ''' so the stream must report a length. The stream is closed on return whether the read succeeds
    ''' or not.
    ''' </summary>
    Public Function ReadStreamToBytes(ByVal fs As IO.Stream) As Byte()
        Dim l_RetBytes() As Byte

        ReDim l_RetBytes(CInt(fs.Length) - 1)

        Try
            fs.Read(l_RetBytes, 0, CInt(fs.Length))
        Catch e As Exception
            fs.Close()
            Throw
        Finally
            fs.Close()
        End Try
        Return l_RetBytes
    End Function

#End Region

#Region "Remove Usage Rights"

    Public Property RemoveUsageRights() As Boolean
        Get
            Return _removeUsageRights
        End Get
        Set(ByVal value As Boolean)
            _removeUsageRights = value
        End Set
    End Property

    ''' <summary>
    ''' Strips usage rights from an already opened reader in place and returns the same instance. A
    ''' Nothing reader is passed back unchanged, and any exception from RemoveUsageRights is
    ''' swallowed, so the caller always gets the reader back.
    ''' </summary>
    Private Function RemoveUsageRights_Reader(ByVal reader As PdfReader) As PdfReader
        Try
            If Not reader Is Nothing Then
                reader.RemoveUsageRights()
            End If
        Catch e As Exception

        End Try
        Return reader
    End Function

    ''' <summary>
    ''' Opens the PDF at the given path, removes its usage rights, and rewrites it through a
    ''' PdfStamper into memory, returning the new file's bytes. Any failure, including an unreadable
    ''' file, returns Nothing instead of throwing, so callers must check for Nothing. The byte-array
    ''' and stream overloads below follow the same steps.
    ''' </summary>
    Public Function RemoveUsageRights_PDF(ByVal PDFFile As String) As Byte()

        Try
            Dim reader As New PdfReader(PDFFile)
            If Not reader Is Nothing Then
                reader.RemoveUsageRights()
            End If

            Dim ms As New IO.MemoryStream

            Dim stamper As New PdfStamper(reader, ms)
            ' CloseStream False keeps ms open when stamper.Close writes and finishes the output,
            ' so ms still holds the complete rewritten PDF for ToArray.
            stamper.Writer.CloseStream = False
            stamper.Close()
            Return ms.ToArray
        Catch e As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Byte-array input form of the path overload; any failure again yields Nothing.
    ''' </summary>
    Public Function RemoveUsageRights_PDF(ByVal PDFFile() As Byte) As Byte()

        Try
            Dim reader As New PdfReader(PDFFile)
            If Not reader Is Nothing Then
                reader.RemoveUsageRights()
            End If

            Dim ms As New IO.MemoryStream

            Dim stamper As New PdfStamper(reader, ms)
            stamper.Writer.CloseStream = False
            stamper.Close()
            Return ms.ToArray
        Catch e As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stream input form; the reader takes its data from the caller's stream, and any failure
    ''' yields Nothing.
    ''' </summary>
    Public Function RemoveUsageRights_PDF(ByVal PDFFile As IO.Stream) As Byte()

        Try
            Dim reader As New PdfReader(PDFFile)
            If Not reader Is Nothing Then
                reader.RemoveUsageRights()
            End If

            Dim ms As New IO.MemoryStream

            Dim stamper As New PdfStamper(reader, ms)
            stamper.Writer.CloseStream = False
            stamper.Close()
            Return ms.ToArray
        Catch e As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reports whether the PDF carries usage rights, as detected by PdfReader.HasUsageRights.
    ''' Unlike the removal methods, nothing is caught here, so an unreadable PDF throws to the
    ''' caller. The stream and byte overloads behave the same way.
    ''' </summary>
    Public Function HasUsageRights_PDF(ByVal PDFFile As String) As Boolean

        Dim reader As New PdfReader(PDFFile)
        Return reader.HasUsageRights()

    End Function
    Public Function HasUsageRights_PDF(ByVal PDFFile As IO.Stream) As Boolean

        Dim reader As New PdfReader(PDFFile)
        Return reader.HasUsageRights()

    End Function
    Public Function HasUsageRights_PDF(ByVal PDFFile() As Byte) As Boolean

        Dim reader As New PdfReader(PDFFile)
        Return reader.HasUsageRights()

    End Function

#End Region

#Region "Add field to XDP Doc to set Base64 condition"

    ''' <summary>
    ''' Maps the image enum to the MIME string stored in an image field's single FieldValue slot;
    ''' any other enum value yields an empty string. JPG maps to image/jpg, so a round trip through
    ''' the string overload returns JPG.
    ''' </summary>
    Private Function XDP_IMAGE_MIME_TYPES(ByVal ImageMime As FDFDoc_Class.ImageFieldMime) As String
        Select Case ImageMime
            Case FDFDoc_Class.ImageFieldMime.JPG
                Return "image/jpg"
            Case FDFDoc_Class.ImageFieldMime.GIF
                Return "image/gif"
            Case FDFDoc_Class.ImageFieldMime.PNG
                Return "image/png"
            Case FDFDoc_Class.ImageFieldMime.BMP
                Return "image/bmp"
            Case FDFDoc_Class.ImageFieldMime.EMF
                Return "image/x-emf"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Reverse lookup, made case-insensitive through ToLower. Both image/jpeg and image/jpg give
    ''' JPG, and any unrecognised string also falls back to JPG. A Nothing argument throws on
    ''' ToLower.
    ''' </summary>
    Private Function XDP_IMAGE_MIME_TYPES(ByVal ImageMime As String) As FDFDoc_Class.ImageFieldMime
        Select Case ImageMime.ToLower()
            Case "image/jpeg"
                Return FDFDoc_Class.ImageFieldMime.JPG
            Case "image/jpg"
                Return FDFDoc_Class.ImageFieldMime.JPG
            Case "image/png"
                Return FDFDoc_Class.ImageFieldMime.PNG
            Case "image/gif"
                Return FDFDoc_Class.ImageFieldMime.GIF
            Case "image/bmp"
                Return FDFDoc_Class.ImageFieldMime.BMP
            Case "image/x-emf"
                Return FDFDoc_Class.ImageFieldMime.EMF
            Case Else
                Return FDFDoc_Class.ImageFieldMime.JPG
        End Select
    End Function

    ''' <summary>
    ''' Guesses the image type from the end of a file name, with the first matching check winning.
    ''' EndsWith is case-sensitive here, so "photo.PNG" matches nothing and falls back to JPG, as
    ''' does any name without a listed suffix. The suffix is matched without a dot, so a name ending
    ''' in "xpng" also counts as PNG.
    ''' </summary>
    Private Function XDP_FILE_IMAGE_MIME_TYPES(ByVal ImageName As String) As FDFDoc_Class.ImageFieldMime
        If ImageName.EndsWith("jpg") Then Return FDFDoc_Class.ImageFieldMime.JPG
        If ImageName.EndsWith("jpeg") Then Return FDFDoc_Class.ImageFieldMime.JPG
        If ImageName.EndsWith("png") Then Return FDFDoc_Class.ImageFieldMime.PNG
        If ImageName.EndsWith("gif") Then Return FDFDoc_Class.ImageFieldMime.GIF
        If ImageName.EndsWith("bmp") Then Return FDFDoc_Class.ImageFieldMime.BMP
        If ImageName.EndsWith("emf") Then Return FDFDoc_Class.ImageFieldMime.EMF
        Return FDFDoc_Class.ImageFieldMime.JPG
    End Function

    ''' <summary>
    ''' Adds a LiveCycle image field, given as raw bytes, to the _FDF entry whose FormName matches
    ''' FormName without regard to case. The bytes are stored as Base64 and the MIME string as the
    ''' field's single value. With ReplaceField True, an existing field with the same base name is
    ''' updated in place; otherwise a new entry is always appended, even if the name already exists.
    ''' Errors are logged to _FDFErrors rather than thrown.
    ''' </summary>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal FormName As String, ByVal ImageMIME As ImageFieldMime, ByVal ImageFieldBytes() As Byte, Optional ByVal ReplaceField As Boolean = False)

        Dim pos As Integer = 0 'Integer
        Dim l_FieldName2 As String 'String
        Dim i As Integer 'Integer
        Dim k As Integer 'Integer
        Dim fld As Integer 'Integer
        Dim fdoc As Integer 'Integer
        Dim f_idx As Integer 'Integer

        Try

            fld = 0
            fdoc = 0

            'Loop here looking for which _FDF entry to use      
            'Set FDF Doc Index
            If _FDF.Length > 0 Then
                ' On a match, _CurFDFDoc is also set to that index. With no match, the loop leaves
                ' fdoc equal to _FDF.Length and _CurFDFDoc untouched, and the clamp below moves
                ' fdoc to the last entry. For example, with 3 entries and no match, fdoc ends at 3
                ' and becomes 2.
                For fdoc = 0 To _FDF.Length - 1
                    If Not _FDF(fdoc).FormName Is Nothing Then
                        If FormName.ToLower = _FDF(fdoc).FormName.ToLower Then
                            _CurFDFDoc = fdoc
                            Exit For
                        End If
                    End If
                Next
                If fdoc >= _FDF.Length Then fdoc = _FDF.Length - 1
            Else
                ' With no _FDF entries there is nowhere to add the field, so the method returns
                ' without logging an error.
                Exit Sub
            End If


            'Check for embedded Field Number
            l_FieldName2 = FieldName
            Try
                ' A trailing index such as "Photo[2]" is split off: k points past the last '[',
                ' and the text before the last ']' is parsed, giving pos = 2 and FieldName =
                ' "Photo". A '[' at position 0 is not treated as an index. A missing ']' or
                ' non-numeric text makes Substring or CInt fail, so pos falls back to 0 while the
                ' name is still cut at the '['.
                If FieldName.LastIndexOf("[") > 0 Then
                    k = FieldName.LastIndexOf("[") + 1
                    pos = CInt(FieldName.Substring(k, FieldName.LastIndexOf("]") - k))
                End If
            Catch ex As Exception
                pos = 0
            End Try
            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    i = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = l_FieldName2
            End Try
            ' Nothing is added when the chosen entry has no FormName, which can happen when the
            ' clamp picks a last entry that has none.
            If Not _FDF(fdoc).FormName Is Nothing Then
                If Not _FDF(fdoc).struc_FDFFields Is Nothing Then
                    Dim fExists As Boolean = False
                    ' Matching compares only the base name, without regard to case. pos is written
                    ' on the match but plays no part in finding it, so "Photo[1]" and "Photo[2]"
                    ' update the same field. Only the first match is changed.
                    If ReplaceField Then
                        'If Replace Field is set we need to make sure we delete the 
                        'existing field before we add a new one
                        If Not _FDF(fdoc).struc_FDFFields Is Nothing Then
                            If _FDF(fdoc).struc_FDFFields.Length > 0 Then
                                Dim fIdx As Integer = -1
                                For Each xField In _FDF(fdoc).struc_FDFFields
                                    fIdx += 1
                                    If Not xField.FieldName Is Nothing Then
                                        If FieldName.ToLower = xField.FieldName.ToLower Then
                                            xField.ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                                            xField.FieldEnabled = True
                                            xField.FieldNum = pos
                                            xField.FieldType = FieldType.FldLiveCycleImage
                                            xField.FieldValue = New String() {XDP_IMAGE_MIME_TYPES(ImageMIME)}
                                            fExists = True
                                            ' The modified loop variable is stored back at fIdx so
                                            ' that the array element itself holds the new values.
                                            _FDF(fdoc).struc_FDFFields(fIdx) = xField
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' A successful replace returns here; if ReplaceField found no match, execution
                    ' falls through and appends as usual.
                    If fExists Then Exit Sub
                    'Add data to Struc
                    ReDim Preserve _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length)
                    ReDim _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldValue(0)
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldName = FieldName
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldNum = pos
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldType = FieldType.FldLiveCycleImage
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldEnabled = True
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                ElseIf Not FieldName = "" Then
                    ReDim _FDF(fdoc).struc_FDFFields(0)
                    ReDim _FDF(fdoc).struc_FDFFields(0).FieldValue(0)
                    _FDF(fdoc).struc_FDFFields(0).FieldName = FieldName
                    _FDF(fdoc).struc_FDFFields(0).FieldNum = pos
                    _FDF(fdoc).struc_FDFFields(0).FieldType = FieldType.FldLiveCycleImage
                    _FDF(fdoc).struc_FDFFields(0).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                    _FDF(fdoc).struc_FDFFields(0).FieldEnabled = True
                    _FDF(fdoc).struc_FDFFields(0).ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                End If
            End If
            f_idx = 0
        Catch e As Exception
            ' Any exception, such as a Nothing FormName reaching ToLower, is logged as an internal
            ' error. The document keeps whatever changes were made before the failure.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & e.Message, "FDFDoc.XDP_Add_ImageField", 1)
        End Try

    End Sub

    ''' <summary>
    ''' Base64 overload that repeats the same form selection, name parsing, replace and append
    ''' steps. ImageFieldStringBase64 is stored as given, without conversion or checking, so the
    ''' caller must supply text that is already encoded.
    ''' </summary>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal FormName As String, ByVal ImageMIME As ImageFieldMime, ByVal ImageFieldStringBase64 As String, Optional ByVal ReplaceField As Boolean = False)

        Dim pos As Integer = 0 'Integer
        Dim l_FieldName2 As String 'String
        Dim i As Integer 'Integer
        Dim k As Integer 'Integer
        Dim fld As Integer 'Integer
        Dim fdoc As Integer 'Integer
        Dim f_idx As Integer 'Integer

        Try

            fld = 0
            fdoc = 0

            'Loop here looking for which _FDF entry to use      
            'Set FDF Doc Index
            If _FDF.Length > 0 Then
                ' Same form lookup as the byte overload, including the fallback to the last entry
                ' when no FormName matches.
                For fdoc = 0 To _FDF.Length - 1
                    If Not _FDF(fdoc).FormName Is Nothing Then
                        If FormName.ToLower = _FDF(fdoc).FormName.ToLower Then
                            _CurFDFDoc = fdoc
                            Exit For
                        End If
                    End If
                Next
                If fdoc >= _FDF.Length Then fdoc = _FDF.Length - 1
            Else
                Exit Sub
            End If


            'Check for embedded Field Number
            l_FieldName2 = FieldName
            Try
                ' Same index parsing: "Logo[3]" gives pos 3 and the base name "Logo", while
                ' unparsable text leaves pos at 0.
                If FieldName.LastIndexOf("[") > 0 Then
                    k = FieldName.LastIndexOf("[") + 1
                    pos = CInt(FieldName.Substring(k, FieldName.LastIndexOf("]") - k))
                End If
            Catch ex As Exception
                pos = 0
            End Try
            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    i = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = l_FieldName2
            End Try
            If Not _FDF(fdoc).FormName Is Nothing Then
                If Not _FDF(fdoc).struc_FDFFields Is Nothing Then
                    Dim fExists As Boolean = False
                    If ReplaceField Then
                        'If Replace Field is set we need to make sure we delete the 
                        'existing field before we add a new one
                        If Not _FDF(fdoc).struc_FDFFields Is Nothing Then
                            If _FDF(fdoc).struc_FDFFields.Length > 0 Then
                                Dim fIdx As Integer = -1
                                ' Replace matches on the base name only and changes just the first
                                ' hit, writing it back at fIdx.
                                For Each xField In _FDF(fdoc).struc_FDFFields
                                    fIdx += 1
                                    If Not xField.FieldName Is Nothing Then
                                        If FieldName.ToLower = xField.FieldName.ToLower Then
                                            xField.ImageBase64 = ImageFieldStringBase64
                                            xField.FieldEnabled = True
                                            xField.FieldNum = pos
                                            xField.FieldType = FieldType.FldLiveCycleImage
                                            xField.FieldValue = New String() {XDP_IMAGE_MIME_TYPES(ImageMIME)}
                                            fExists = True
                                            _FDF(fdoc).struc_FDFFields(fIdx) = xField
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    If fExists Then Exit Sub
                    'Add data to Struc
                    ReDim Preserve _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length)
                    ReDim _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldValue(0)
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldName = FieldName
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldNum = pos
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldType = FieldType.FldLiveCycleImage
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).FieldEnabled = True
                    _FDF(fdoc).struc_FDFFields(_FDF(fdoc).struc_FDFFields.Length - 1).ImageBase64 = ImageFieldStringBase64
                ElseIf Not FieldName = "" Then
                    ReDim _FDF(fdoc).struc_FDFFields(0)
                    ReDim _FDF(fdoc).struc_FDFFields(0).FieldValue(0)
                    _FDF(fdoc).struc_FDFFields(0).FieldName = FieldName
                    _FDF(fdoc).struc_FDFFields(0).FieldNum = pos
                    _FDF(fdoc).struc_FDFFields(0).FieldType = FieldType.FldLiveCycleImage
                    _FDF(fdoc).struc_FDFFields(0).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                    _FDF(fdoc).struc_FDFFields(0).FieldEnabled = True
                    _FDF(fdoc).struc_FDFFields(0).ImageBase64 = ImageFieldStringBase64
                End If
            End If
            f_idx = 0
        Catch e As Exception
            ' Failures are logged to _FDFErrors under the same source name as the byte overload,
            ' so the log does not tell the two apart.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & e.Message, "FDFDoc.XDP_Add_ImageField", 1)
        End Try

    End Sub
#End Region

End Class
