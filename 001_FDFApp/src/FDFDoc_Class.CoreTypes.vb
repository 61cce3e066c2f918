' Defines the shared state and data types of FDFDoc_Class: an array of FDFDocument records with a
' current-document index, an error collector, and structures for fields, actions, scripts and
' embedded objects that other methods of the class fill and read. The two XDP_Add_ImageField
' overloads encode an image as Base64, either from an Image object or from a path or URL, and then
' add or replace an image field in the current document. They act only when that document has a
' form name and is an XDP form. Failures are recorded in _FDFErrors instead of being thrown.
' Dispose and FDFClose release the state, after which the instance cannot be used again.
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Web
Imports System.Web.Mail
Imports System.Drawing

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region " Private Vars "
    ''' <summary>
    ''' Holds every loaded document, and _CurFDFDoc selects the one that methods such as
    ''' XDP_Add_ImageField read and change, so that index must stay inside this array's bounds;
    ''' construction starts with a single default element.
    ''' </summary>
    Private _FDF(0) As FDFDocument
    Private _CurFDFDoc As Integer = 0
    ''' <summary>
    ''' Starts as a one-element array like _FDF, and Dispose sets it to Nothing.
    ''' </summary>
    Private _FDFObjects(0) As FDFObjects
    ''' <summary>
    ''' Methods append their failures here instead of raising them, so callers must inspect this
    ''' collection to learn that an operation did nothing.
    ''' </summary>
    Private _FDFErrors As FDFErrors = New FDFErrors
    Private _defaultEncoding As Encoding = Encoding.UTF8
    Private _removeUsageRights As Boolean = False
#End Region

    ''' <summary>
    ''' All other instance setup is delegated to Initialize, which runs on every construction.
    ''' </summary>
    Public Sub New()
        Initialize()
    End Sub

#Region "XDP Specific"
    ''' <summary>
    ''' Values 5 to 7 are not used, and the numbers of OnFocus and OnBlur match FDFOnFocus and
    ''' FDFOnBlur in FDFActionTrigger.
    ''' </summary>
    Public Enum XDPActionTrigger

        Clicked = 0
        OnMouseEnter = 1
        OnMouseExit = 2
        MouseDown = 3
        MouseUp = 4
        OnFocus = 8
        OnBlur = 9
        OnHover = 10

    End Enum

    ''' <summary>
    ''' Instances are kept in FDFDocument.struc_XDPActions of each document.
    ''' </summary>
    Public Structure XDPActions

        Public FieldName As String
        Public FieldNum As Integer
        Public FieldType As FieldType
        Public JavaScript_URL As String
        Public ActionType As ActionTypes
        Public Trigger As XDPActionTrigger ' We don't parse the XDP trigger since this action is for inside the XDP script
        Public Exported As Boolean
        ' for use on the XFAForm-xdpContent
        Public xdpContent As String
        Public EmbedPDF As Boolean
        Public Format As String
        Public Lock As Boolean
        Public use As String
        Public ID As String

    End Structure

    Public Enum FDFDocType

        None = 0
        FDFDoc = 1
        FDFTemplate = 2
        XDPForm = 3

    End Enum

    ''' <summary>
    ''' The enum value itself is the index into XDP_IMAGE_MIME_TYPES when a field's value is
    ''' written, so renumbering or reordering these members changes which MIME string an image field
    ''' receives.
    ''' </summary>
    Public Enum ImageFieldMime

        JPG = 0 '"image/jpeg" 
        PNG = 1 '"image/png"
        GIF = 2 '"image/gif"
        BMP = 3 '"image/bmp"
        EMF = 4 '"image/x-emf"

    End Enum

    ' Fortunatelly Base64 does not need any encoding for reserved HTML chars. So for XDP & FDF type files we don't "extrict" here.

    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal ImageMIME As ImageFieldMime, ByVal ImageFieldBitmap As System.Drawing.Image, Optional ByVal ReplaceField As Boolean = False)

        ' The value of the FldLiveCycleImage type field is only 
        ' ["image/x-emf" | "image/bmp" | "image/png" | "image/gif" | "image/jpeg"]

        '<field name="Image1">
        '   <value>image/jpeg</value>
        '</field>

        Dim _num As Integer = 0
        ' Deal with the bracket stuff for images
        Dim strImageValue As String = ""
        ' Everything below, including the image conversion, runs inside this Try, so any exception
        ' is recorded in _FDFErrors and the caller never sees it.
        Try

            ' If ImageMIME is not one of the five members, no case matches and strImageValue stays
            ' empty.
            Select Case ImageMIME
                Case ImageFieldMime.JPG
                    ImageMIME = ImageFieldMime.JPG
                    strImageValue = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Jpeg)
                Case ImageFieldMime.PNG
                    ImageMIME = ImageFieldMime.PNG
                    strImageValue = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Png)
                Case ImageFieldMime.GIF
                    ImageMIME = ImageFieldMime.GIF
                    strImageValue = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Gif)
                Case ImageFieldMime.BMP
                    ImageMIME = ImageFieldMime.BMP
                    strImageValue = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Bmp)
                Case ImageFieldMime.EMF
                    ImageMIME = ImageFieldMime.EMF
                    strImageValue = ConvertToBase64String(ImageFieldBitmap, System.Drawing.Imaging.ImageFormat.Emf)
            End Select

            Dim st As Integer = 0
            Dim strSaveFieldName As String = FieldName
            Dim idx As Integer

            ' A trailing index is read from the name, e.g. "Image1[2]": the last "[" is at 6, so
            ' st is 7, the last "]" is at 8, Substring(7, 1) is "2" and _num becomes 2.
            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    st = FieldName.LastIndexOf("[") + 1
                    ' Without a closing "]" the length is negative and Substring throws, and a
                    ' non-numeric index such as "Img[x]" makes CInt throw; both land in the Catch
                    ' and leave _num at 0.
                    _num = CInt(FieldName.Substring(st, FieldName.LastIndexOf("]") - st))
                End If
            Catch ex As Exception
                _num = 0
            End Try

            Try
                ' The name is cut at the last "[" whether or not the index parsed, so "Image1[2]"
                ' is stored as "Image1"; a "[" at position 0 is not treated as an index because
                ' the test is greater than 0.
                If FieldName.LastIndexOf("[") > 0 Then
                    idx = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = strSaveFieldName
            End Try

            ' The field is only written when the current document has a FormName and its DocType
            ' is XDPForm; otherwise an error is recorded and the document is left unchanged.
            If Not _FDF(_CurFDFDoc).FormName Is Nothing Then

                If _FDF(_CurFDFDoc).DocType = FDFDoc_Class.FDFDocType.XDPForm Then

                    If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then

                        Dim _exist As Boolean = False
                        ' With ReplaceField False there is no search, so a field with an existing
                        ' name is appended a second time.
                        If ReplaceField Then

                            If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then

                                If _FDF(_CurFDFDoc).struc_FDFFields.Length > 0 Then

                                    Dim fieldIndex As Integer = 0
                                    ' For Each yields copies of these structure elements, so
                                    ' changes to xField are lost unless written back by position;
                                    ' fieldIndex counts that position.
                                    For Each xField In _FDF(_CurFDFDoc).struc_FDFFields

                                        If Not xField.FieldName Is Nothing Then

                                            ' Field names are matched regardless of case
                                            If FieldName.ToLower = xField.FieldName.ToLower Then

                                                xField.FieldName = FieldName
                                                xField.ImageBase64 = strImageValue
                                                xField.FieldEnabled = True
                                                xField.FieldNum = _num
                                                xField.FieldType = FieldType.FldLiveCycleImage
                                                ' The whole FieldValue array is replaced by a single
                                                ' MIME entry, dropping any earlier values of the
                                                ' field.
                                                xField.FieldValue = New String() {XDP_IMAGE_MIME_TYPES(ImageMIME)}
                                                ' The write-back that makes the changes to the copy
                                                ' xField take effect in the document.
                                                _FDF(_CurFDFDoc).struc_FDFFields(fieldIndex) = xField
                                                _exist = True
                                                Exit For

                                            End If

                                        End If

                                        fieldIndex += 1
                                    Next

                                End If

                            End If

                        End If

                        ' After a replacement the method must return here, or the append below
                        ' would add the same field again.
                        If _exist Then Exit Sub

                        ' The new upper bound equals the old Length, so the array grows by one,
                        ' e.g. 3 elements become indices 0 to 3, and the new last element starts
                        ' with default values.
                        ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length)

                        ' The new element's FieldValue array is Nothing, so it needs one slot
                        ' before index 0 is assigned below.
                        ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(0)

                        ' Add a new field
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldNum = _num
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType.FldLiveCycleImage
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = True
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).ImageBase64 = strImageValue

                    Else

                        ' When the document has no field array yet, an empty name creates nothing
                        ' and records no error; the append path above does not make this check.
                        If FieldName <> "" Then

                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0)
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldName = FieldName
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldNum = _num
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldType = FieldType.FldLiveCycleImage
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldEnabled = True
                            _FDF(_CurFDFDoc).struc_FDFFields(0).ImageBase64 = strImageValue

                        End If

                    End If

                Else
                    ' Incorrect type
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
                End If

            Else
                ' Hmm, No Form
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
            End If

        Catch ex As Exception
            ' Only the exception message is kept, tagged with this method's name.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.XDP_Add_ImageField", 1)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Same as the Image overload, except the format comes from the path or URL through
    ''' XDP_FILE_IMAGE_MIME_TYPES and the Base64 text is read with XDP_OpenImageToBase64String.
    ''' </summary>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal ImageUrlOrAbsolutePath As String, Optional ByVal ReplaceField As Boolean = False)

        ' The value of the FldLiveCycleImage type field is only 
        ' ["image/x-emf" | "image/bmp" | "image/png" | "image/gif" | "image/jpeg"]

        '<field name="Image1">
        '   <value>image/jpeg</value>
        '</field>

        Dim _num As Integer = 0
        ' Deal with the bracket stuff for images
        Dim strImageValue As String = ""
        Dim imageInMime As ImageFieldMime

        Try

            ' Every supported format is read the same way; the case only decides imageInMime,
            ' which selects the MIME string stored as the field value.
            Select Case XDP_FILE_IMAGE_MIME_TYPES(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.JPG
                    imageInMime = ImageFieldMime.JPG
                    strImageValue = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.PNG
                    imageInMime = ImageFieldMime.PNG
                    strImageValue = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.GIF
                    imageInMime = ImageFieldMime.GIF
                    strImageValue = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.BMP
                    imageInMime = ImageFieldMime.BMP
                    strImageValue = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.EMF
                    imageInMime = ImageFieldMime.EMF
                    strImageValue = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)
                ' An unrecognised format returns without recording an error, so the caller gets no
                ' sign that nothing was added.
                Case Else
                    Exit Sub
            End Select

            Dim st As Integer = 0
            Dim strSaveFieldName As String = FieldName
            Dim idx As Integer

            ' The same trailing-index parse as the other overload: "Photo[3]" gives _num 3, and
            ' bad or missing brackets give 0.
            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    st = FieldName.LastIndexOf("[") + 1
                    _num = CInt(FieldName.Substring(st, FieldName.LastIndexOf("]") - st))
                End If
            Catch ex As Exception
                _num = 0
            End Try

            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    idx = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = strSaveFieldName
            End Try

            ' The same form-name and XDPForm requirements apply here; otherwise an error is
            ' recorded.
            If Not _FDF(_CurFDFDoc).FormName Is Nothing Then
                If _FDF(_CurFDFDoc).DocType = FDFDoc_Class.FDFDocType.XDPForm Then

                    If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then

                        Dim _exist As Boolean = False
                        If ReplaceField Then

                            If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then

                                If _FDF(_CurFDFDoc).struc_FDFFields.Length > 0 Then

                                    Dim fieldIndex As Integer = 0
                                    ' Each xField is a copy, so it is written back through
                                    ' fieldIndex on a match.
                                    For Each xField In _FDF(_CurFDFDoc).struc_FDFFields

                                        If Not xField.FieldName Is Nothing Then

                                            ' Field names are matched regardless of case
                                            If FieldName.ToLower = xField.FieldName.ToLower Then

                                                xField.FieldName = FieldName
                                                xField.ImageBase64 = strImageValue
                                                xField.FieldEnabled = True
                                                xField.FieldNum = _num
                                                xField.FieldType = FieldType.FldLiveCycleImage
                                                xField.FieldValue = New String() {XDP_IMAGE_MIME_TYPES(imageInMime)}
                                                _FDF(_CurFDFDoc).struc_FDFFields(fieldIndex) = xField
                                                _exist = True
                                                Exit For

                                            End If

                                        End If

                                        fieldIndex += 1
                                    Next

                                End If

                            End If

                        End If

                        ' Returning after a replacement keeps the field from being appended twice.
                        If _exist Then Exit Sub

                        ' Grows the field array by one element, as in the other overload.
                        ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length)

                        ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(0)

                        ' Add a new field
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldNum = _num
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType.FldLiveCycleImage
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = XDP_IMAGE_MIME_TYPES(imageInMime)
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = True
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).ImageBase64 = strImageValue

                    Else
                        ' An empty name with no existing field array adds nothing and records no
                        ' error.
                        If FieldName <> "" Then
                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0)
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldName = FieldName
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldNum = _num
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldType = FieldType.FldLiveCycleImage
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0) = XDP_IMAGE_MIME_TYPES(imageInMime)
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldEnabled = True
                            _FDF(_CurFDFDoc).struc_FDFFields(0).ImageBase64 = strImageValue
                        End If
                    End If
                Else
                    ' Incorrect type
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
                End If
            Else
                ' Hmm, No Form
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
            End If

        Catch ex As Exception
            ' Exceptions from reading the file or writing the field end here and are recorded
            ' rather than raised.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.XDP_Add_ImageField", 1)
            Exit Sub
        End Try

    End Sub


#End Region

#Region "Enums Structures"

    ''' <summary>
    ''' Stored in the ActionType member of FDFActions and XDPActions.
    ''' </summary>
    Public Enum ActionTypes As Integer
        JavaScript = 1
        Submit = 2
        URL = 3
        Reset = 4
        SubmitXDP = 5
    End Enum

    Private Enum ExportFormat As Integer
        XML = 0
        XLS = 1
        HTML = 2
        CSV = 3
        CUSTOM = 4
        TSV = 5
    End Enum

    Public Enum FDFActionTrigger As Integer
        FDFEnter = 0
        FDFExit = 1
        FDFDown = 2
        FDFUp = 3
        FDFFormat = 4
        FDFValidate = 5
        FDFKeystroke = 6
        FDFCalculate = 7
        FDFOnFocus = 8
        FDFOnBlur = 9
    End Enum

    ''' <summary>
    ''' Sorting an array of these with Array.Sort uses CompareTo below.
    ''' </summary>
    Public Structure FDFActions
        Implements IComparable
        Public FieldName As String
        Public FieldNum As Integer
        Public FieldType As FieldType
        Public JavaScript_URL As String
        Public ActionType As ActionTypes
        Public Trigger As FDFActionTrigger
        Public Exported As Boolean

        ' Array.Sort orders the action list by field name, then by trigger.
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim other As FDFActions = CType(obj, FDFActions)
            ' The ordinal comparison is case-sensitive, so "Btn" sorts before "btn"; field lookup
            ' in XDP_Add_ImageField, by contrast, ignores case.
            Dim result As Integer = String.Compare(FieldName, other.FieldName, StringComparison.Ordinal)
            ' Equal names fall back to trigger order, e.g. FDFEnter (0) against FDFExit (1) gives
            ' a negative result, so the Enter action sorts first.
            If result = 0 Then result = Trigger.CompareTo(other.Trigger)
            Return result
        End Function
    End Structure

    ''' <summary>
    ''' One loaded document; XDPSubForms nests further documents of the same shape. The array
    ''' members stay Nothing until something is added, and XDP_Add_ImageField treats a Nothing
    ''' struc_FDFFields as having no fields.
    ''' </summary>
    Public Structure FDFDocument
        Public FileName As String
        Public Status As String
        Public FDFData As String
        Public XDPData As String
        Public PDFData() As Byte
        Public HasChanges As Boolean
        Public Version As String
        Public Differences As String
        Public Annotations As String
        Public AppendSaves As String
        Public TargetFrame As String
        Public DocType As FDFDocType
        ''' <summary>
        ''' For image fields, XDP_Add_ImageField stores the MIME string as the single FieldValue and
        ''' the encoded image in ImageBase64.
        ''' </summary>
        Public struc_FDFFields() As FDFField
        Public struc_FDFActions() As FDFActions
        Public struc_DocScript() As FDFScripts
        Public struc_ImportScripts() As FDFImportScript
        Public struc_HideActions() As FDFHideAction
        Public struc_NamedActions() As FDFNamedAction
        Public struc_ImportDataAction() As FDFImportDataAction
        Public struc_XDPActions() As XDPActions
        Public TmpNewPage As Boolean
        Public TmpTemplateName As String
        Public TmpRename As Boolean
        Public FormName As String
        Public FormLevel As String
        Public XDPSubForms() As FDFDocument
        Public WrittenXDP As Boolean
    End Structure

    ''' <summary>
    ''' Value members are arrays so that one field can carry several entries; XDP_Add_ImageField
    ''' always writes exactly one FieldValue.
    ''' </summary>
    Public Structure FDFField
        Public FieldName As String
        Public FieldValue() As String
        Public FieldNum As Integer
        Public FieldType As FieldType
        Public FieldEnabled As Boolean
        Public DefaultValue() As String
        Public DisplayName() As String
        Public DisplayValue() As String
        Public ImageBase64 As String
    End Structure

    Public Structure FDFHideAction
        Public FieldName As String
        Public Trigger As FDFActionTrigger
        Public Target As String
        Public Hide As Boolean
        Public Exported As Boolean
    End Structure

    Public Structure FDFImportDataAction
        Public FieldName As String
        Public Trigger As FDFActionTrigger
        Public FileName As String
        Public Exported As Boolean
    End Structure

    Public Structure FDFImportScript
        Public ScriptCode As String
        Public Before As Boolean
    End Structure

    Public Structure FDFNamedAction
        Public FieldName As String
        Public Trigger As FDFActionTrigger
        Public Name As String
        Public Hide As Boolean
        Public Exported As Boolean
    End Structure

    Public Structure FDFObjects
        Public objNum As String
        Public objInteger As Integer
        Public objData As String
        Public objAnnotations As String
        Public objDifferences As String
        Public objVersion As String
    End Structure

    Public Structure FDFScripts
        Public ScriptName As String
        Public ScriptCode As String
    End Structure

    Public Structure FDFTemplate
        Public FDFFields() As FDFField
        Public FileName As String
        Public FDFJSActions() As FDFActions
    End Structure

    Public Enum FDFType As Integer
        FDF = 1
        xFDF = 2
        XML = 3
        PDF = 4
        XDP = 5
        XPDF = 6
        SIGNATURE = 7
    End Enum

    Public Enum FieldType As Integer
        FldNone = 0
        FldTextual = 1
        FldMultiSelect = 3
        FldOption = 5
        FldButton = 10
        FldLiveCycleImage = 20
    End Enum

    Public Structure PDFDoc
        Public FileName As String
    End Structure

    ''' <summary>
    ''' The members are bit values meant to be combined with Or; AllowPrinting is 2052, which is
    ''' 2048 plus 4, so it already includes the AllowDegradedPrinting bit.
    ''' </summary>
    Public Enum PDFPermissions As Integer
        AllowPrinting = 2052
        AllowModifyContents = 8
        AllowCopy = 16
        AllowModifyAnnotations = 32
        AllowFillIn = 256
        AllowScreenReaders = 512
        AllowAssembly = 1024
        AllowDegradedPrinting = 4
    End Enum

    'Private Helper Methods
    '--------------------
    Protected Function Decimal_IsNullOrEmpty(ByVal o As Object) As Decimal

        ' Returns -1 only for DBNull; Nothing, an empty string or any other value all give 0.
        If IsDBNull(o) Then Return -1

        Return 0

    End Function

    Protected Function Integer_IsNullOrEmpty(ByVal i As Object) As Integer

        ' Returns -1 for DBNull and 0 for everything else, including Nothing.
        If IsDBNull(i) Then Return -1

        Return 0

    End Function

    Protected Function String_IsNullOrEmpty(ByVal s As Object) As Boolean

        ' http://stackoverflow.com/questions/45644/c-nullorempty-blues

        If IsDBNull(s) Then Return True
        ' In VB, Nothing & "" yields "", so both Nothing and an empty string count as empty here.
        If String.Empty = s & "" Then Return True
        Return False

    End Function

    Protected Function SNE(ByVal s As Object) As String

        ' DBNull, Nothing and empty strings all come back as String.Empty.
        If IsDBNull(s) Then Return String.Empty
        If String.Empty = s & "" Then Return String.Empty

        ' Any other value is returned through implicit conversion to String.
        Return s

    End Function

#End Region

#Region "IDisposable"
    ''' <summary>
    ''' Set once cleanup has run, so repeated Dispose calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls


    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Exceptions during cleanup are swallowed, so Dispose never throws from here.
                Try

                    _CurFDFDoc = 0
                    _FDFObjects = Nothing
                    ' After this, _FDF is Nothing and any method that indexes _FDF(_CurFDFDoc)
                    ' fails, so the instance must not be reused.
                    _FDF = Nothing
                    _PDF = Nothing
                    _FDFErrors.Dispose()
                    _FDFErrors = Nothing

                Catch ex As Exception

                End Try
            End If

        End If
        ' The flag is set even when disposing is False, which also blocks a later managed cleanup.
        Me.disposedValue = True
    End Sub
#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) Overrides.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Managed state is released first; SuppressFinalize then tells the garbage collector that
        ' finalization is not needed.
        Dispose(True)

        GC.SuppressFinalize(Me)

    End Sub
#End Region

#End Region

#Region "Public Functions/Definitions"
    Public Enum EncryptionStrength

        STRENGTH40BITS = 0
        ''' <summary>
        ''' 0 and 1 are iTextSharp's encryption types RC4 40-bit and RC4 128-bit, which the
        ''' stampers' SetEncryption(Integer, ...) receives.
        ''' </summary>
        STRENGTH128BITS = 1

    End Enum

    ''' <summary>
    ''' Calls Dispose(True) directly, releasing the same state without calling GC.SuppressFinalize;
    ''' a later Dispose call then skips the cleanup because disposedValue is already set.
    ''' </summary>
    Public Sub FDFClose()
        Me.Dispose(True)
    End Sub

#End Region

End Class 'FDFDoc_Class
