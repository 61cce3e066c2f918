' Turns images into Base64 text and stores or looks them up as LiveCycle image fields inside the
' XDP forms held in the shared _FDF array. The two XDP_Add_ImageField overloads take an image
' either as an in-memory Drawing.Image re-encoded to a chosen format, or as a URL or file path
' whose bytes are read unchanged. Both then follow the same path: find the form by name, split an
' optional "[n]" suffix off the field name, and either overwrite a matching field or append a new
' one. The XDP_GetImageBase64 overloads read that stored text back, matching on field name, type
' and optionally number. The Convert* helpers are stand-alone Base64 encoders and decoders that
' hold no state.
Imports System
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Net

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region " FDF stuff"
#Region " Private Variables "
#End Region ' Private Variables

#Region "XDP Namespaces into FDF"
    ''' '<summary>
    ''' Add FieldValue in an image file on XDP Form file. Used to "xfa:dataNode=dataGroup" namespace. 
    ''' </summary>
    ''' '<param name="FieldName">Accepted "FieldName[1]" for accept FieldNumber (Integer) in end of Field Name</param>
    ''' '<param name="FormName">Indicates XDP form (String or Integer) which contains this field.</param>
    ''' '<param name="ImageMIME">Image type. FDFApp.ImageFieldMime.JPG</param>
    ''' '<param name="ImageFieldBitmap">is a Bitmap file. Ex. New Bitmap("C:\Temp\logo.jpg")</param>
    ''' '<param name="ReplaceField">true: Replace the value of the field (is the value that appears when evaluating the form in Acrobat Reader. Default value is false (only set the value of the Node)</param>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal FormName As String, ByVal ImageMIME As ImageFieldMime, ByVal ImageFieldBitmap As Drawing.Image, Optional ByVal ReplaceField As Boolean = False)
        ' FieldNum stays 0 unless the name ends in a readable "[n]" suffix, parsed further down.
        Dim FieldNum As Integer = 0
        Dim str As String
        Try
            Dim strImageBase64 As String = ""
            ' The chosen MIME only selects the ImageFormat the image is saved in, so the Base64
            ' text always matches the type recorded in FieldValue; a value not listed here leaves
            ' strImageBase64 as the empty string.
            Select Case ImageMIME
                Case ImageFieldMime.JPG
                    ImageMIME = ImageFieldMime.JPG
                    strImageBase64 = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Jpeg)
                Case ImageFieldMime.PNG
                    ImageMIME = ImageFieldMime.PNG
                    strImageBase64 = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Png)
                Case ImageFieldMime.GIF
                    ImageMIME = ImageFieldMime.GIF
                    strImageBase64 = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Gif)
                Case ImageFieldMime.BMP
                    ImageMIME = ImageFieldMime.BMP
                    strImageBase64 = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Bmp)
                Case ImageFieldMime.EMF
                    ImageMIME = ImageFieldMime.EMF
                    strImageBase64 = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Emf)
            End Select


            Dim form_index As Integer = 0
            Dim Index As Integer = 0
            ' With no forms loaded the method returns at once and changes nothing.
            If _FDF.Length > 0 Then
                For Index = 0 To (_FDF.Length) - 1
                    If Not _FDF(Index).FormName Is Nothing Then
                        ' Form names match case-insensitively, so "Form1" finds a form stored as
                        ' "FORM1"; forms whose FormName is Nothing are skipped.
                        If FormName.ToLower = _FDF(Index).FormName.ToLower Then
                            ' The found position is also stored in the shared _CurFDFDoc, so a
                            ' later call on this object that reads _CurFDFDoc sees this form as
                            ' current.
                            _CurFDFDoc = Index
                            Exit For
                        End If
                    End If
                Next Index
            Else
                ' There isnt an XDP Forms on FDF.
                Exit Sub
            End If

            ' The original name is kept so the strip below can fall back to it if it throws.
            str = FieldName
            Try
                ' Only a "[" after the first character counts as a suffix. Example "Logo[2]": "["
                ' is at 4, so d = 5, "]" is at 6, Substring(5, 1) = "2" and FieldNum = 2.
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim d As Integer = FieldName.LastIndexOf("[") + 1
                    Dim FieldNumStr As String = FieldName.Substring(d, FieldName.LastIndexOf("]") - d)
                    FieldNum = CInt(FieldNumStr)
                End If
            Catch ex As Exception
                ' Any parse failure, such as "Logo[x]" where CInt throws, or "Logo[" where the
                ' missing "]" gives a negative length, ends with number 0 and no error logged.
                FieldNum = 0
            End Try

            Try
                ' The suffix is removed even when its number could not be parsed, so "Logo[x]" is
                ' stored as "Logo" with FieldNum 0. The stored name is what the XDP_GetImageBase64
                ' overloads compare against.
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim idx As Integer = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = str
            End Try

            ' Index is the position left by the search loop above and picks the form whose field
            ' array is changed.
            If Not _FDF(Index).FormName Is Nothing Then
                If _FDF(Index).struc_FDFFields Is Nothing = False Then
                    Dim field_update As Boolean = False
                    ' Replacement happens only when asked for; with ReplaceField False a new entry
                    ' is appended even if a field of the same name exists.
                    If ReplaceField = True Then
                        If Not _FDF(Index).struc_FDFFields Is Nothing Then
                            If _FDF(Index).struc_FDFFields.Length > 0 Then
                                Dim fieldIndex As Integer = 0
                                ' fieldIndex counts in step with the loop, so it names the array
                                ' slot of the current xField.
                                For Each xField In _FDF(Index).struc_FDFFields
                                    If Not xField.FieldName Is Nothing Then
                                        ' Field names match case-insensitively. The stored name
                                        ' takes the caller's casing, and only the first match is
                                        ' changed.
                                        If FieldName.ToLower = xField.FieldName.ToLower Then
                                            xField.FieldName = FieldName
                                            xField.ImageBase64 = strImageBase64
                                            xField.FieldEnabled = True
                                            xField.FieldNum = FieldNum
                                            xField.FieldType = FieldType.FldLiveCycleImage
                                            xField.FieldValue = New String() {XDP_IMAGE_MIME_TYPES(ImageMIME)}
                                            ' The updated element is assigned back into its slot
                                            ' so the stored array holds the new values.
                                            _FDF(Index).struc_FDFFields(fieldIndex) = xField
                                            field_update = True
                                            Exit For
                                        End If
                                    End If
                                    fieldIndex += 1
                                Next
                            End If
                        End If
                    End If

                    ' A replaced field ends the call; otherwise control falls through to the
                    ' append.
                    If field_update = True Then Exit Sub


                    ' Grows the array by one and keeps the old entries. With 3 fields, ReDim
                    ' Preserve to upper bound 3 gives 4 slots, and the new field is slot 3.
                    ReDim Preserve _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length)
                    ' The new slot needs its own one-element FieldValue array before FieldValue(0)
                    ' can be set.
                    ReDim _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldValue(0)
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldName = FieldName
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldNum = FieldNum
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldType = FieldType.FldLiveCycleImage
                    ' FieldValue(0) carries the MIME type string for the image, while the Base64
                    ' data goes in ImageBase64 on the next lines.
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldEnabled = True
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).ImageBase64 = strImageBase64
                Else
                    ' A form with no field array gets a fresh one-element array, but only for a
                    ' non-empty name.
                    If FieldName <> "" Then
                        ReDim _FDF(Index).struc_FDFFields(0)
                        ReDim _FDF(Index).struc_FDFFields(0).FieldValue(0)
                        _FDF(Index).struc_FDFFields(0).FieldName = FieldName
                        _FDF(Index).struc_FDFFields(0).FieldNum = FieldNum
                        _FDF(Index).struc_FDFFields(0).FieldType = FieldType.FldLiveCycleImage
                        _FDF(Index).struc_FDFFields(0).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                        _FDF(Index).struc_FDFFields(0).FieldEnabled = True
                        _FDF(Index).struc_FDFFields(0).ImageBase64 = strImageBase64
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception is logged in _FDFErrors as an internal error, and the method returns
            ' normally with whatever changes were made before the failure.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.XDP_Add_ImageField", 1)
        End Try

    End Sub

    ''' '<summary>
    ''' Add FieldValue in an image file on XDP Form file. Used to "xfa:dataNode=dataGroup" namespace. 
    ''' </summary>
    ''' '<param name="FieldName">Accepted "FieldName[1]" for accept FieldNumber (Integer) in end of Field Name</param>
    ''' '<param name="FormName">Indicates XDP form (String or Integer) which contains this field.</param>
    ''' '<param name="ImageUrlOrAbsolutePath">Accepted any image format (and any extension). Indicate especific Url or Absolute File´s Path</param>
    ''' '<param name="ReplaceField">true: Replace the value of the field (is the value that appears when evaluating the form in Acrobat Reader. Default value is false (only set the value of the Node)</param>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal FormName As String, ByVal ImageUrlOrAbsolutePath As String, Optional ByVal ReplaceField As Boolean = False)
        ' Same flow as the Drawing.Image overload, except the image bytes come from a URL or file
        ' and are encoded unchanged rather than re-saved in another format.
        Dim FieldNum As Integer = 0
        Dim str As String
        Try
            Dim strImageBase64 As String = ""
            Dim xImageMime As FDFApp.FDFDoc_Class.ImageFieldMime

            ' The MIME type is taken from the path alone. Every listed type reads the same raw
            ' bytes; the case only fixes which MIME string is stored with them.
            Select Case XDP_FILE_IMAGE_MIME_TYPES(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.JPG
                    xImageMime = ImageFieldMime.JPG
                    strImageBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.PNG
                    xImageMime = ImageFieldMime.PNG
                    strImageBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.GIF
                    xImageMime = ImageFieldMime.GIF
                    strImageBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.BMP
                    xImageMime = ImageFieldMime.BMP
                    strImageBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.EMF
                    xImageMime = ImageFieldMime.EMF
                    ' XDP_OpenImageToBase64String returns Nothing when the file is missing or the
                    ' download fails, so the field can be stored with ImageBase64 set to Nothing.
                    strImageBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                ' A path whose type is not recognised ends the call before any form is touched.
                Case Else
                    Exit Sub
            End Select

            Dim form_index As Integer = 0
            Dim Index As Integer = 0
            If _FDF.Length > 0 Then
                For Index = 0 To (_FDF.Length) - 1
                    If Not _FDF(Index).FormName Is Nothing Then
                        ' As in the other overload, the form is matched case-insensitively and its
                        ' position is stored in the shared _CurFDFDoc.
                        If FormName.ToLower = _FDF(Index).FormName.ToLower Then
                            _CurFDFDoc = Index
                            Exit For
                        End If
                    End If
                Next Index
            Else
                ' There isnt an XDP Forms on FDF.
                Exit Sub
            End If

            str = FieldName
            Try
                ' Same "[n]" suffix parse as the other overload: "Photo[3]" gives FieldNum 3, and
                ' an unreadable suffix gives 0.
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim d As Integer = FieldName.LastIndexOf("[") + 1
                    Dim FieldNumStr As String = FieldName.Substring(d, FieldName.LastIndexOf("]") - d)
                    FieldNum = CInt(FieldNumStr)
                End If
            Catch ex As Exception
                FieldNum = 0
            End Try

            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim idx As Integer = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = str
            End Try

            If Not _FDF(Index).FormName Is Nothing Then
                If _FDF(Index).struc_FDFFields Is Nothing = False Then
                    Dim field_update As Boolean = False
                    ' Only with ReplaceField True is an existing field of the same name, in any
                    ' casing, overwritten in place; otherwise a new entry is always appended.
                    If ReplaceField = True Then
                        If Not _FDF(Index).struc_FDFFields Is Nothing Then
                            If _FDF(Index).struc_FDFFields.Length > 0 Then
                                Dim fieldIndex As Integer = 0
                                For Each xField In _FDF(Index).struc_FDFFields
                                    If Not xField.FieldName Is Nothing Then
                                        If FieldName.ToLower = xField.FieldName.ToLower Then
                                            xField.FieldName = FieldName
                                            xField.ImageBase64 = strImageBase64
                                            xField.FieldEnabled = True
                                            xField.FieldNum = FieldNum
                                            xField.FieldType = FieldType.FldLiveCycleImage
                                            xField.FieldValue = New String() {XDP_IMAGE_MIME_TYPES(xImageMime)}
                                            _FDF(Index).struc_FDFFields(fieldIndex) = xField
                                            field_update = True
                                            Exit For
                                        End If
                                    End If
                                    fieldIndex += 1
                                Next
                            End If
                        End If
                    End If

                    If field_update = True Then Exit Sub


                    ' Appends one slot at the end, keeping earlier fields in order.
                    ReDim Preserve _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length)
                    ReDim _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldValue(0)
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldName = FieldName
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldNum = FieldNum
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldType = FieldType.FldLiveCycleImage
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldValue(0) = XDP_IMAGE_MIME_TYPES(xImageMime)
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).FieldEnabled = True
                    _FDF(Index).struc_FDFFields(_FDF(Index).struc_FDFFields.Length - 1).ImageBase64 = strImageBase64
                Else
                    ' Creates the field array for a form that has none yet, skipped for an empty
                    ' name.
                    If FieldName <> "" Then
                        ReDim _FDF(Index).struc_FDFFields(0)
                        ReDim _FDF(Index).struc_FDFFields(0).FieldValue(0)
                        _FDF(Index).struc_FDFFields(0).FieldName = FieldName
                        _FDF(Index).struc_FDFFields(0).FieldNum = FieldNum
                        _FDF(Index).struc_FDFFields(0).FieldType = FieldType.FldLiveCycleImage
                        _FDF(Index).struc_FDFFields(0).FieldValue(0) = XDP_IMAGE_MIME_TYPES(xImageMime)
                        _FDF(Index).struc_FDFFields(0).FieldEnabled = True
                        _FDF(Index).struc_FDFFields(0).ImageBase64 = strImageBase64
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are recorded in _FDFErrors, not thrown.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.XDP_Add_ImageField", 1)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the image bytes either raw or as the bytes of their Base64 text. Nothing signals a
    ''' missing file or any failure, since every exception is swallowed.
    ''' </summary>
    Public Function XDP_OpenImageToBuf(ByVal ImagePathOrUrl As String, Optional ByVal EncodeToBase64 As Boolean = True) As Byte()
        Try
            ' Anything IsValidUrl accepts is downloaded; everything else is treated as a local
            ' path.
            If IsValidUrl(ImagePathOrUrl) Then
                Dim wc As New WebClient
                ' The downloaded bytes are wrapped in a MemoryStream, whose Length is the full
                ' download, so the single Read below fills the buffer.
                Dim br As New BinaryReader(New MemoryStream(wc.DownloadData(ImagePathOrUrl)), _defaultEncoding)
                ' Buffer size is Length minus one as the upper bound, so a 1,000-byte image gives
                ' a 1,000-byte array. Lengths over Integer.MaxValue make CInt throw, and Nothing
                ' is returned.
                Dim arrImage() As Byte = New Byte(CInt(br.BaseStream.Length) - 1) {}
                br.Read(arrImage, 0, arrImage.Length)
                br.Close()
                If EncodeToBase64 = True Then
                    ' Base64 uses only ASCII characters, so the default encoding turns the text
                    ' into one byte per character: 3 input bytes become 4 output bytes.
                    Return System.Text.Encoding.Default.GetBytes(Convert.ToBase64String(arrImage))
                Else
                    Return arrImage
                End If
            Else
                ' A path that does not exist returns Nothing without any error being logged.
                If IO.File.Exists(ImagePathOrUrl) Then
                    Dim fs As New FileStream(ImagePathOrUrl, FileMode.Open, FileAccess.Read)
                    Dim arrImage() As Byte = New Byte(CInt(fs.Length) - 1) {}
                    ' The whole file is read into one buffer sized from the stream length.
                    fs.Read(arrImage, 0, arrImage.Length)
                    fs.Close()
                    If EncodeToBase64 = True Then
                        Return System.Text.Encoding.Default.GetBytes(Convert.ToBase64String(arrImage))
                    Else
                        Return arrImage
                    End If
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same loading as XDP_OpenImageToBuf, but always returns the Base64 text itself. Nothing means
    ''' the file is missing or loading failed.
    ''' </summary>
    Public Function XDP_OpenImageToBase64String(ByVal ImagePathOrUrl As String) As String
        Try
            If IsValidUrl(ImagePathOrUrl) Then
                Dim wc As New WebClient
                Dim br As New BinaryReader(New MemoryStream(wc.DownloadData(ImagePathOrUrl)), _defaultEncoding)
                Dim arrImage() As Byte = New Byte(CInt(br.BaseStream.Length) - 1) {}
                br.Read(arrImage, 0, arrImage.Length)
                br.Close()
                ' A 6-byte download gives 8 Base64 characters, since each 3 bytes become 4
                ' characters.
                Return Convert.ToBase64String(arrImage)
            Else
                If IO.File.Exists(ImagePathOrUrl) Then
                    Dim fs As New FileStream(ImagePathOrUrl, FileMode.Open, FileAccess.Read)
                    Dim arrImage() As Byte = New Byte(CInt(fs.Length) - 1) {}
                    fs.Read(arrImage, 0, arrImage.Length)
                    fs.Close()
                    Return Convert.ToBase64String(arrImage)
                Else
                    ' Nothing here flows into ImageBase64 when called from XDP_Add_ImageField.
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convert a Byte type to Base64 String.
    ''' </summary>
    ''' <param name="Filebytes"></param>
    ''' <returns>Base64 String</returns>
    ''' <remarks></remarks>
    Public Function ConvertToBase64String(ByVal Filebytes() As Byte) As String
        ' A Nothing array makes Convert.ToBase64String throw, and this helper does not catch it.
        Return Convert.ToBase64String(Filebytes)
    End Function

    ''' <summary>
    ''' Convert a file into Base64 String.
    ''' </summary>
    ''' <param name="image">Must be a Image Type</param>
    ''' <param name="newFormat">System.Drawing.Imaging.ImageFormat</param>
    ''' <returns>Base64 String</returns>
    ''' <remarks></remarks>
    Public Function ConvertToBase64String(ByVal image As System.Drawing.Image, ByVal newFormat As System.Drawing.Imaging.ImageFormat) As String
        ' Re-encodes the image into newFormat before Base64, so a bitmap loaded from a PNG can be
        ' stored as JPEG text.
        Dim bytes As Byte()
        Dim mstream As New MemoryStream()
        ' Save leaves the stream position at the end of the written data.
        image.Save(mstream, newFormat)
        ' Rewinding is required; reading from the end would copy zero bytes and give a zeroed
        ' buffer of the right size.
        If mstream.CanSeek = True Then
            mstream.Position = 0
        End If
        ' The buffer is sized from the full stream length, so one Read copies the whole image.
        bytes = New Byte(CInt(mstream.Length) - 1) {}
        mstream.Read(bytes, 0, CInt(mstream.Length))
        Return Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' Convert a Byte type to Base64 String.
    ''' </summary>
    ''' <param name="image">Must be a Image Type</param>
    ''' <returns>Base64 String</returns>
    ''' <remarks></remarks>
    Public Function ConvertToBase64String(ByVal image As System.Drawing.Image) As String
        Dim bytes As Byte()
        Dim mstream As New MemoryStream()
        ' Keeps the image's own format (RawFormat) instead of converting. The rewind below is
        ' needed for the same reason as in the other overload.
        image.Save(mstream, image.RawFormat)
        If mstream.CanSeek = True Then
            mstream.Position = 0
        End If
        bytes = New Byte(CInt(mstream.Length) - 1) {}
        mstream.Read(bytes, 0, CInt(mstream.Length))
        Return Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' Convert a Byte type to Base64 Byte. You can set in an XFA DIC Value.
    ''' </summary>
    ''' <param name="FileBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertToBase64Byte(ByVal FileBytes() As Byte) As Byte()
        ' Gives the Base64 text as bytes, one byte per character, for callers that want a byte
        ' value rather than a string.
        Dim strBase64 As String = Convert.ToBase64String(FileBytes)
        Return System.Text.Encoding.Default.GetBytes(strBase64)
    End Function

    ''' <summary>
    ''' Decodes Base64 and reads the bytes as text in the given encoding. "SGk=" decodes to bytes
    ''' 0x48 0x69, which is "Hi" in ASCII or UTF-8. Malformed Base64 throws FormatException to the
    ''' caller.
    ''' </summary>
    Public Function ConvertFromBase64ToString(ByVal strEncodedBase64 As String, ByVal ToEncoding As System.Text.Encoding) As String
        Dim decodedBytes As Byte()
        decodedBytes = Convert.FromBase64String(strEncodedBase64)
        Return ToEncoding.GetString(decodedBytes)
    End Function
    ''' <summary>
    ''' The decoded bytes are assumed to be UTF-8 and are transcoded to ToEncoding. For example, é
    ''' as UTF-8 bytes C3 A9 becomes the single byte E9 in Latin-1.
    ''' </summary>
    Public Function ConvertFromBase64ToByte(ByVal strEncodedBase64 As String, ByVal ToEncoding As System.Text.Encoding) As Byte()
        Dim decodedBytes As Byte()
        decodedBytes = Convert.FromBase64String(strEncodedBase64)
        Return System.Text.Encoding.Convert(System.Text.Encoding.UTF8, ToEncoding, decodedBytes)
    End Function

    ''' <summary>
    ''' Returns an Image Base64 String. 
    ''' </summary>
    ''' <param name="FieldName">Accepted "FieldName[1]" for accept FieldNumber (Integer) in end of Field Name</param>
    ''' <param name="CaseSensitive">If CaseSensitive = TRUE. Read a RAW UTF-8 String.  If CaseSensitive = RarFalse. Read a Lower Case String (no UTF8)
    ''' </param>
    ''' <returns>return Base64 String or null/IsNothing.</returns>
    ''' <remarks></remarks>
    Public Function XDP_GetImageBase64(ByVal FieldName As String, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        ' Searches the form returned by XDPForm for the first image field with this name.
        Dim FormIndex As Boolean = False
        Dim objPointer As FDFDocument = New FDFDocument
        ' The new FDFDocument made on the line above is replaced at once by whatever XDPForm
        ' returns for this form name.
        objPointer = Me.XDPForm(xdpFormName)
        Try
            If objPointer.struc_FDFFields Is Nothing = False Then
                If objPointer.struc_FDFFields.Length > 0 Then
                    For Each xField In objPointer.struc_FDFFields
                        ' Only fields with a non-empty name and the LiveCycle image type are
                        ' compared, so a text field of the same name is never returned.
                        If (String_IsNullOrEmpty(xField.FieldName) = False) And (xField.FieldType = FieldType.FldLiveCycleImage) Then
                            If CaseSensitive = True Then
                                ' Concat with "" turns a Nothing name or payload into "", so a
                                ' matched field with no image returns "" rather than Nothing.
                                If String.Concat(xField.FieldName, "") = FieldName Then
                                    Return String.Concat(xField.ImageBase64, "")
                                End If
                            Else
                                ' The search name is compared as given, without removing any "[n]"
                                ' suffix. Callers pass the bare name, as stored by
                                ' XDP_Add_ImageField, since "Logo[1]" would not match "Logo".
                                If String.Concat(LCase(xField.FieldName), "") = LCase(FieldName) Then
                                    Return String.Concat(xField.ImageBase64, "")
                                End If
                            End If
                        End If
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetImageBase64", 1)
            Return Nothing
        End Try
        ' Reached only when the form has fields but none match; this records a field-not-found
        ' error and returns Nothing. An empty or missing field array returns Nothing with no error
        ' logged.
        _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetImageBase64", 1)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an Image Base64 String. 
    ''' </summary>
    ''' <param name="FieldName">Accepted "FieldName[1]" for accept FieldNumber (Integer) in end of Field Name</param>
    ''' <param name="FieldNumber">Image Base64 String FieldNumber</param>
    ''' <param name="CaseSensitive">If CaseSensitive = TRUE. Read a RAW UTF-8 String.  If CaseSensitive = RarFalse. Read a Lower Case String (no UTF8)
    ''' </param>
    ''' <returns>return Base64 String or null/IsNothing.</returns>
    ''' <remarks></remarks>
    Public Function XDP_GetImageBase64(ByVal FieldName As String, ByVal FieldNumber As Integer, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        ' Like the name-only overload for a named form, but the stored FieldNum must also equal
        ' FieldNumber. A field added as "Logo[2]" is found with ("Logo", 2), not with ("Logo", 0).
        Dim FormIndex As Boolean = False
        Dim objPointer As FDFDocument = New FDFDocument
        objPointer = Me.XDPForm(xdpFormName)
        Try
            If objPointer.struc_FDFFields Is Nothing = False Then
                If objPointer.struc_FDFFields.Length > 0 Then
                    For Each xField In objPointer.struc_FDFFields
                        If (String_IsNullOrEmpty(xField.FieldName) = False) And (xField.FieldType = FieldType.FldLiveCycleImage) Then
                            If CaseSensitive = True Then
                                If String.Concat(xField.FieldName, "") = FieldName Then
                                    ' Fields of the same name but a different number are skipped,
                                    ' and the search goes on to later entries.
                                    If xField.FieldNum = FieldNumber Then
                                        Return String.Concat(xField.ImageBase64, "")
                                    End If
                                End If
                            Else
                                If String.Concat(LCase(xField.FieldName), "") = LCase(FieldName) Then
                                    If xField.FieldNum = FieldNumber Then
                                        Return String.Concat(xField.ImageBase64, "")
                                    End If
                                End If
                            End If
                        End If
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetImageBase64", 1)
            Return Nothing
        End Try
        ' Reached when no field matches both name and number, so the not-found error is logged
        ' once.
        _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetImageBase64", 1)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an Image Base64 String. 
    ''' </summary>
    ''' <param name="FieldName">Accepted "FieldName[1]" for accept FieldNumber (Integer) in end of Field Name</param>
    ''' <param name="xdpFormNumber">Multiple Xdp. Returns a concrected XFA DataSet (xdp forms index)</param>
    ''' <param name="CaseSensitive">If CaseSensitive = TRUE. Read a RAW UTF-8 String.  If CaseSensitive = RarFalse. Read a Lower Case String (no UTF8)
    ''' </param>
    ''' <returns>return Base64 String or null/IsNothing.</returns>
    ''' <remarks></remarks>
    Public Function XDP_GetImageBase64(ByVal FieldName As String, ByVal xdpFormNumber As Integer, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim FormIndex As Boolean = False
        Dim objPointer As FDFDocument = New FDFDocument
        ' Picks the form by its number through XDPForm instead of by name; the field search itself
        ' is the same as the named-form overload.
        objPointer = Me.XDPForm(xdpFormNumber)
        Try
            If objPointer.struc_FDFFields Is Nothing = False Then
                If objPointer.struc_FDFFields.Length > 0 Then
                    For Each xField In objPointer.struc_FDFFields
                        If (String_IsNullOrEmpty(xField.FieldName) = False) And (xField.FieldType = FieldType.FldLiveCycleImage) Then
                            If CaseSensitive = True Then
                                If String.Concat(xField.FieldName, "") = FieldName Then
                                    Return String.Concat(xField.ImageBase64, "")
                                End If
                            Else
                                If String.Concat(LCase(xField.FieldName), "") = LCase(FieldName) Then
                                    Return String.Concat(xField.ImageBase64, "")
                                End If
                            End If
                        End If
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetImageBase64", 1)
            Return Nothing
        End Try
        ' As in the other overloads, a form with fields but no matching image field logs
        ' field-not-found.
        _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetImageBase64", 1)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an Image Base64 String. 
    ''' </summary>
    ''' <param name="FieldName">Accepted "FieldName[1]" for accept FieldNumber (Integer) in end of Field Name</param>
    ''' <param name="CaseSensitive">If CaseSensitive = TRUE. Read a RAW UTF-8 String.  If CaseSensitive = RarFalse. Read a Lower Case String (no UTF8)
    ''' </param>
    ''' <returns>return Base64 String or null/IsNothing.</returns>
    ''' <remarks></remarks>
    Public Function XDP_GetImageBase64(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        ' Searches every loaded form in array order and returns the first matching image field
        ' found. A name used in two forms yields the earlier form's image.
        Dim FormIndex As Boolean = False
        Dim objPointer As FDFDocument = New FDFDocument

        Try
            ' objPointer is reused as the loop variable, so the FDFDocument created above only
            ' serves as its starting value.
            For Each objPointer In _FDF
                If objPointer.struc_FDFFields Is Nothing = False Then
                    If objPointer.struc_FDFFields.Length > 0 Then
                        For Each xField In objPointer.struc_FDFFields
                            If (String_IsNullOrEmpty(xField.FieldName) = False) And (xField.FieldType = FieldType.FldLiveCycleImage) Then
                                If CaseSensitive = True Then
                                    If String.Concat(xField.FieldName, "") = FieldName Then
                                        Return String.Concat(xField.ImageBase64, "")
                                    End If
                                Else
                                    If String.Concat(LCase(xField.FieldName), "") = LCase(FieldName) Then
                                        Return String.Concat(xField.ImageBase64, "")
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            ' Unlike the other overloads, a miss across all forms returns Nothing without logging
            ' a not-found error.
            Return Nothing
        Catch ex As Exception
            ' After logging, the function ends without a Return, so Visual Basic gives the caller
            ' Nothing.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetImageBase64", 1)
        End Try
    End Function


#End Region

#End Region

End Class
