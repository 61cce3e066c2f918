Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class FDFDoc_Class
    Implements IDisposable

    Public Function FDFSavetoStr(Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As String
        ' Returns FDF data in a string

        Dim str As String = ""

        Try
            If FDFData IsNot Nothing Then
                Select Case eFDFType
                    Case FDFType.FDF
                        str = FDFExportString(AppendSaves)
                    Case FDFType.XFDF
                        str = XFDFExportString()
                    Case FDFType.XML
                        str = XMLExportString()
                    Case FDFType.XDP
                        str = XDPExportString()
                End Select
            Else
                Select Case eFDFType
                    Case FDFType.FDF
                        str = FDFExportString(AppendSaves)
                    Case FDFType.XFDF
                        str = XFDFExportString()
                    Case FDFType.XML
                        str = XMLExportString()
                    Case FDFType.XDP
                        str = XDPExportString()
                End Select
            End If
            ' Encoding to bytes and back with the same encoding keeps only the characters that
            ' _defaultEncoding can represent.
            FDFSavetoStr = ByteArrayToStr(_defaultEncoding.GetBytes(str)) & ""
        Catch err As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & err.Message, "FDFApp.FDFSavetoStr", 1)
            FDFSavetoStr = ""
        End Try
    End Function

    Public Function FDFSavetoArray(Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Char()
        'returns FDF data as Char Array
        Dim str As String = ""
        Try
            If FDFData IsNot Nothing Then
                ' PDF and XPDF data always goes out as the PDF buffer, whatever eFDFType asks for.
                If Determine_Type(FDFData) = FDFType.PDF Then
                    str = New String(Me.PDFExportBuffer(True))
                ElseIf Determine_Type(FDFData) = FDFType.XPDF Then
                    str = New String(Me.PDFExportBuffer(True))
                Else
                    Select Case eFDFType
                        Case FDFType.FDF
                            str = New String(Me.FDFExportBuffer(AppendSaves))
                        Case FDFType.XFDF
                            str = New String(Me.XFDFExportBuffer())
                        Case FDFType.XML
                            str = New String(Me.XMLExportBuffer())
                        Case FDFType.XDP
                            str = New String(Me.XDPExportBuffer())
                    End Select
                End If
            Else
                Select Case eFDFType
                    Case FDFType.FDF
                        str = New String(Me.FDFExportBuffer(AppendSaves))
                    Case FDFType.XFDF
                        str = New String(Me.XFDFExportBuffer())
                    Case FDFType.XML
                        str = New String(Me.XMLExportBuffer())
                    Case FDFType.XDP
                        str = New String(Me.XDPExportBuffer())
                End Select
            End If
            FDFSavetoArray = CType(str & "", Char())
        Catch err As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & err.Message, "FDFApp.FDFSavetoBuf", 1)
            ' On failure the error is logged and an empty array is returned instead of an
            ' exception.
            FDFSavetoArray = CType("", Char())
        End Try
    End Function

    Private Function ExportStream(ByVal str As String) As System.IO.Stream

        ' Returns FDF data in a stream
        Dim stream As System.IO.Stream = New System.IO.MemoryStream
        Dim byteData() As Byte
        byteData = _defaultEncoding.GetBytes(str)
        stream.Write(byteData, 0, byteData.Length)
        ' Rewinds to the start so the caller reads the data from its first byte.
        stream.Position = 0

        Return stream

    End Function

    Private Function StrToByteArray(ByVal str As String) As Byte()
        Return (_defaultEncoding.GetBytes(str))
    End Function

    Private Function ByteArrayToStr(ByVal dBytes() As Byte) As String
        Return _defaultEncoding.GetString(dBytes)
    End Function

    '
    ' Writes dataset data to the response output stream using the format specified 
    ' usually ExportFormat.XLS will be used for spreadsheets. ExportFormat.XML will create an XML file
    Private Function ExportDataset(ByRef OutResponse As System.Web.HttpResponse, ByVal dsImport As DataSet, ByVal enFormat As ExportFormat, ByVal strColDelim As String, ByVal strRowDelim As String, ByVal strFileName As String) As Boolean

        '  Crate a dataGrid & Bind the dataset
        Dim dgExp As New System.Web.UI.WebControls.DataGrid
        dgExp.AllowPaging = False

        dgExp.DataSource = dsImport
        ' GetXml uses the DataSet name as its root element, so the XML export always has the root
        ' "ExportDataset".
        dsImport.DataSetName = "ExportDataset"
        ' Only the first table is exported. A DataSet with no tables throws here.
        dgExp.DataMember = dsImport.Tables(0).TableName
        dgExp.DataBind()

        '  Set the content type
        OutResponse.Clear()
        ' Buffering keeps the output back so that the headers and content type set below still
        ' apply.
        OutResponse.Buffer = True
        OutResponse.ContentEncoding = System.Text.Encoding.UTF8
        ' An empty Charset leaves the charset parameter out of the Content-Type header.
        OutResponse.Charset = ""

        ' Add the file name to the response headerr
        OutResponse.AddHeader("Content-Disposition", "attachment; filename=" & strFileName)
        Dim oStrWr As System.IO.StringWriter
        Dim oHtmlTxtWr As System.Web.UI.HtmlTextWriter
        Select Case enFormat
            Case ExportFormat.XLS
                ' The Excel output is the grid's HTML table markup sent with an Excel content
                ' type.
                OutResponse.ContentType = "application/vnd.ms-excel"
                oStrWr = New System.IO.StringWriter
                oHtmlTxtWr = New System.Web.UI.HtmlTextWriter(oStrWr)
                dgExp.RenderControl(oHtmlTxtWr)
                OutResponse.Write(oStrWr.ToString)
            Case ExportFormat.TSV
                OutResponse.ContentType = "text/txt"
                Dim oSw As New System.IO.StringWriter
                Dim oWr As New System.Web.UI.HtmlTextWriter(oSw)
                dgExp.RenderControl(oWr)
                Dim x As String = oSw.ToString()

                x = ParseToDelim(x, strRowDelim, strColDelim)

                OutResponse.Write(x)
            Case ExportFormat.CSV
                ' The caller's delimiters are ignored here and replaced by a newline and a comma.
                ' Values are not quoted.
                strRowDelim = System.Environment.NewLine
                strColDelim = ","
                OutResponse.ContentType = "text/txt"

                Dim oSw As New System.IO.StringWriter
                Dim oWr As New System.Web.UI.HtmlTextWriter(oSw)
                dgExp.RenderControl(oWr)
                Dim x As String = oSw.ToString()

                x = ParseToDelim(x, strRowDelim, strColDelim)

                OutResponse.Write(x)
            Case ExportFormat.CUSTOM
                ' A newline and a tab are used only where the caller gives no delimiter.
                If String.IsNullOrEmpty(strRowDelim) Then strRowDelim = System.Environment.NewLine
                If String.IsNullOrEmpty(strColDelim) Then strColDelim = vbTab
                OutResponse.ContentType = "text/txt"

                Dim oSw As New System.IO.StringWriter
                Dim oWr As New System.Web.UI.HtmlTextWriter(oSw)
                dgExp.RenderControl(oWr)
                Dim x As String = oSw.ToString()

                x = ParseToDelim(x, strRowDelim, strColDelim)

                OutResponse.Write(x)
            Case ExportFormat.XML
                OutResponse.ContentType = "text/xml"
                OutResponse.Write(dsImport.GetXml())
            Case ExportFormat.HTML
                OutResponse.ContentType = "text/html"
                Dim oStrWr2 As New System.IO.StringWriter
                Dim oHtmlTxtWr2 As New System.Web.UI.HtmlTextWriter(oStrWr2)
                dgExp.RenderControl(oHtmlTxtWr2)
                OutResponse.Write(oStrWr2.ToString)
        End Select
        Return True

    End Function

    ''' <summary>
    ''' Depends on the table markup the DataGrid renders. Example with a newline row delimiter and a
    ''' comma column delimiter:
    ''' "&lt;tr&gt;&lt;td&gt;a&lt;/td&gt;&lt;td&gt;b&lt;/td&gt;&lt;/tr&gt;&lt;tr&gt;&lt;td&gt;c&lt;/td&gt;&lt;td&gt;d&lt;/td&gt;&lt;/tr&gt;"
    ''' becomes "a,b" and "c,d" on two lines. The header row is a row like any other.
    ''' </summary>
    Private Function ParseToDelim(ByVal strText As String, ByVal strRowDelim As String, ByVal strColDelim As String) As String

        ' Collapsing whitespace between tags must come first so that a row boundary reads as one
        ' run of text that the replacements below can match. A cell holding only whitespace ends
        ' up empty.
        Dim rexTagsWhtSpace As New Regex("(>\s+<)", RegexOptions.IgnoreCase)
        ' Condense the white space between the tags
        strText = rexTagsWhtSpace.Replace(strText, "><")

        ' First clean up any excess carriage returns..
        strText = strText.Replace(Environment.NewLine, "")
        ' Replace the tr/td with the appropriate row / column delimiter
        strText = strText.Replace("</td></tr><tr><td>", strRowDelim)
        strText = strText.Replace("</td><td>", strColDelim)

        ' Remove the remaining tags such as <table>, <tr>, <td> etc..
        Dim rexClean As New Regex("<[^>]*>", RegexOptions.IgnoreCase)
        strText = rexClean.Replace(strText, "")

        ' Decoding comes after the tags are stripped, so a "<" that decodes out of cell text is
        ' not taken for a tag.
        strText = HttpUtility.HtmlDecode(strText)

        Return strText

    End Function

    Private Function ExportByte(ByVal str As String) As Byte()

        Dim u8 As New System.Text.UTF8Encoding
        Dim byteData() As Byte
        ' Precondition: Encoding.Default writes one byte per character, because the buffer is
        ' sized to str.Length.
        ReDim byteData(str.Length - 1)

        System.Text.Encoding.Default.GetBytes(str, 0, str.Length, byteData, 0)

        Return byteData

    End Function

    Public Function ConvertString_ISO88591_UTF8(ByVal str As String) As String
        ' Code page 1252 is used on both sides of the conversion. Characters it cannot hold are
        ' replaced before the text comes back as UTF-8.
        Dim strBytes() As Byte = System.Text.Encoding.GetEncoding(1252).GetBytes(str)
        Dim utfBytes() As Byte = System.Text.Encoding.Convert(System.Text.Encoding.GetEncoding(1252), System.Text.Encoding.UTF8, strBytes)
        Return System.Text.Encoding.UTF8.GetString(utfBytes)

    End Function

    Public Function ConvertString_UTF8_ISO88591(ByVal str As String) As String
        Dim strBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(str)
        Dim utfBytes() As Byte = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding(1252), strBytes)
        Return System.Text.Encoding.GetEncoding(1252).GetString(utfBytes)
    End Function
    Private Function ExportBuffer(ByVal str As String) As Char()
        ' Returns FDF data in a string array

        Return str.ToCharArray

    End Function

    Public Property DocType() As FDFDocType
        Get
            ' Acts on the currently selected form, _CurFDFDoc.
            Return _FDF(_CurFDFDoc).DocType
        End Get
        Set(ByVal Value As FDFDocType)
            _FDF(_CurFDFDoc).DocType = Value
        End Set
    End Property

    '--------------------------------------------------------
    '' XDP methods
    '--------------------------------------------------------

    Public Function GetXDPForms() As FDFDocument()
        ' The caller gets the array this instance works on, not a copy.
        Return _FDF
    End Function

    Public Sub XDPAddForm(ByVal bstrFormName As String, ByVal bstrFileName As String)
        If _FDF.Length > 0 Then
            If Not _FDF(_FDF.Length - 1).DocType = FDFDocType.None Then
                If _FDF(_FDF.Length - 1).DocType = FDFDocType.XDPForm Then
                    ' The upper bound becomes the old length, which grows the array by exactly one
                    ' entry and keeps the existing ones.
                    ReDim Preserve _FDF(_FDF.Length)
                    _CurFDFDoc = _FDF.Length - 1
                    _FDF(_CurFDFDoc).FileName = bstrFileName
                    _PDF.FileName = bstrFileName
                    _FDF(_CurFDFDoc).FormName = bstrFormName
                    _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm
                    ' Each new form starts with one empty slot in its field, action and script
                    ' lists.
                    ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
                    ReDim _FDF(_CurFDFDoc).struc_FDFActions(0)
                    ReDim _FDF(_CurFDFDoc).struc_DocScript(0)
                    Return
                End If
            End If
        End If
        ' When the list is empty or its last entry is not an XDP form, the list is cut down to its
        ' first entry and that entry is overwritten, so every other form is dropped.
        ReDim Preserve _FDF(0)
        _FDF(0).FileName = bstrFileName
        _PDF.FileName = bstrFileName
        _FDF(0).FormName = bstrFormName
        _FDF(0).DocType = FDFDocType.XDPForm
        _CurFDFDoc = 0
        ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
        ReDim _FDF(_CurFDFDoc).struc_FDFActions(0)
        ReDim _FDF(_CurFDFDoc).struc_DocScript(0)
    End Sub

    ' THIS IS THE RECOMMONED METHOD TO USE FOR ADDING SUBFORMS

    Public Function XDPAddSubForm(ByVal ParentFormNames() As String, ByVal SubFormName As String, ByVal PDFFilePath As String) As Integer
        ' This will add a subform to the hierarchy of subforms

        Dim fullSubformName As String = String.Join("/", ParentFormNames) & "/" & SubFormName
        ' Returns the index of the new entry, or 0 when SubFormName is empty. 0 is also the index
        ' of the first form.
        If Not String_IsNullOrEmpty(SubFormName) Then
            If _FDF.Length <= 0 Then
                'Redim first if no forms exist
                ReDim _FDF(_FDF.Length)
            Else
                'Redim then add subform
                ReDim Preserve _FDF(_FDF.Length)
            End If

            _CurFDFDoc = _FDF.Length - 1
            _FDF(_CurFDFDoc).FileName = PDFFilePath
            _PDF.FileName = PDFFilePath
            _FDF(_CurFDFDoc).FormName = SubFormName
            _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm
            ' Example: parents {"", "form1"} and "sub" join to "/form1/sub", which is stored as
            ' "form1/sub". Replace makes only one pass, so a run of three slashes still leaves
            ' "//".
            _FDF(_CurFDFDoc).FormLevel = fullSubformName.ToString
            _FDF(_CurFDFDoc).FormLevel = _FDF(_CurFDFDoc).FormLevel.TrimStart("/"c)
            _FDF(_CurFDFDoc).FormLevel = _FDF(_CurFDFDoc).FormLevel.TrimEnd("/"c)
            _FDF(_CurFDFDoc).FormLevel = _FDF(_CurFDFDoc).FormLevel.Replace("//", "/")
            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
            ReDim _FDF(_CurFDFDoc).struc_FDFActions(0)
            ReDim _FDF(_CurFDFDoc).struc_DocScript(0)
            ReDim _FDF(_CurFDFDoc).XDPSubForms(0)
            Return _CurFDFDoc
        Else
            Return 0
        End If

    End Function

    Public Function XDPAddSubForm(ByVal SubFormName As String, ByVal PDFFilePath As String) As Integer
        ' This will add a subform to the hierarchy of subforms

        If _FDF.Length > 0 Then
            If _FDF(_CurFDFDoc).DocType = FDFDocType.None Then
                Return 0
            ElseIf Not _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm Then
                Return 0
            End If
        Else
            Return 0
        End If

        Dim formLevelString As String
        If Not String_IsNullOrEmpty(SubFormName) Then
            formLevelString = ""
            If _FDF.Length <= 0 Then
                'Redim first if no forms exist
                ReDim _FDF(_FDF.Length)
                _CurFDFDoc = _FDF.Length - 1
                formLevelString = SubFormName
            Else
                'Redim then add subform
                Dim parentDoc As Integer = _CurFDFDoc
                ReDim Preserve _FDF(_FDF.Length)
                _CurFDFDoc = _FDF.Length - 1
                Try
                    formLevelString = _FDF(parentDoc).FormLevel.TrimEnd("/"c) & "/" & SubFormName
                Catch exErr As Exception
                    ' The FormLevel was not used or set by the user so form there's no form level data yet
                    formLevelString = SubFormName
                End Try
            End If

            _FDF(_CurFDFDoc).FileName = PDFFilePath
            _PDF.FileName = PDFFilePath
            _FDF(_CurFDFDoc).FormName = SubFormName
            _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm
            _FDF(_CurFDFDoc).FormLevel = formLevelString.ToString
            _FDF(_CurFDFDoc).FormLevel = _FDF(_CurFDFDoc).FormLevel.TrimStart("/"c)
            _FDF(_CurFDFDoc).FormLevel = _FDF(_CurFDFDoc).FormLevel.TrimEnd("/"c)
            _FDF(_CurFDFDoc).FormLevel = _FDF(_CurFDFDoc).FormLevel.Replace("//", "/")
            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
            ReDim _FDF(_CurFDFDoc).struc_FDFActions(0)
            ReDim _FDF(_CurFDFDoc).struc_DocScript(0)
            ReDim _FDF(_CurFDFDoc).XDPSubForms(0)
            Return _CurFDFDoc
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Precondition: SubFormNames is not empty. The last element is the form name and the whole
    ''' array is its path. Example: {"form1", "sub"} gives FormName "sub" and FormLevel "form1/sub".
    ''' </summary>
    Public Function XDPAddSubForm(ByVal SubFormNames() As String, ByVal PDFFilePath As String) As Integer
        ' This will add a subform to the hierarchy of subforms
        Dim fullSubformName As String = String.Join("/", SubFormNames)
        If Not String_IsNullOrEmpty(SubFormNames(SubFormNames.Length - 1)) Then
            If _FDF.Length <= 0 Then
                'Redim first if no forms exist
                ReDim _FDF(_FDF.Length)
                _CurFDFDoc = _FDF.Length - 1
            Else
                'Redim then add subform
                ReDim Preserve _FDF(_FDF.Length)
                _CurFDFDoc = _FDF.Length - 1
            End If

            _FDF(_CurFDFDoc).FileName = PDFFilePath
            _PDF.FileName = PDFFilePath
            _FDF(_CurFDFDoc).FormName = SubFormNames(SubFormNames.Length - 1)
            _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm
            _FDF(_CurFDFDoc).FormLevel = String.Join("/", SubFormNames)
            _FDF(_CurFDFDoc).FormLevel = _FDF(_CurFDFDoc).FormLevel.TrimStart("/"c)
            _FDF(_CurFDFDoc).FormLevel = _FDF(_CurFDFDoc).FormLevel.TrimEnd("/"c)
            _FDF(_CurFDFDoc).FormLevel = _FDF(_CurFDFDoc).FormLevel.Replace("//", "/")
            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
            ReDim _FDF(_CurFDFDoc).struc_FDFActions(0)
            ReDim _FDF(_CurFDFDoc).struc_DocScript(0)
            ReDim _FDF(_CurFDFDoc).XDPSubForms(0)
            Return _CurFDFDoc
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the form with the given name
    ''' </summary>
    ''' <param name="SubFormName"></param>
    ''' <param name="FDFDoc"></param>
    ''' <returns>The form with the given name, or Nothing if the first form has no subforms or no form matches</returns>
    Protected Friend Function GetSubformByName(ByVal SubFormName As String, ByVal FDFDoc As FDFDocument) As FDFDocument
        ' This gate looks only at the first entry. The search below covers every entry, including
        ' top-level forms, and returns the first exact, case-sensitive match.
        If _FDF(0).XDPSubForms Is Nothing Then
            Return Nothing
        Else
            For Each item As FDFDocument In _FDF
                If item.FormName = SubFormName Then Return item
            Next
            Return Nothing

        End If
    End Function

    ''' <summary>
    ''' Gets the xfa form based on number in the catalog
    ''' </summary>
    ''' <param name="intFormNumber">Zero based index of the form to be returned and the form to set the current form number to be</param>
    ''' <returns>The form specified or the first form if no form of the catalog was specified</returns>
    Public ReadOnly Property XDPForm(ByVal intFormNumber As Integer) As FDFDocument
        Get
            Dim intStartPoint As Integer = 0

            If _FDF.Length > 0 Then
                For fnum As Integer = 0 To _FDF.Length - 1
                    ' Reading this property also changes the current form. When the index is out
                    ' of range the first form comes back and the current form stays as it was.
                    If intFormNumber = fnum Then
                        _CurFDFDoc = fnum
                        Return _FDF(fnum)
                    End If
                Next
            Else
                Return Nothing
            End If

            'No form found:
            Return _FDF(0)
        End Get
    End Property

    ''' <summary>
    ''' Gets the xfa form based on the form name given
    ''' </summary>
    ''' <param name="FormName">The form name of the form to be returned and set as the current form</param>
    ''' <returns>The form specified or the first form if no form of that name was found</returns>
    Public ReadOnly Property XDPForm(ByVal FormName As String) As FDFDocument
        Get
            Dim intStartPoint As Integer = 0

            If _FDF.Length > 0 Then
                For fnum As Integer = 0 To _FDF.Length - 1
                    If _FDF(fnum).FormName IsNot Nothing Then
                        ' Matching ignores case and skips entries without a name. A FormName of
                        ' Nothing throws here.
                        If FormName.ToLower = _FDF(fnum).FormName.ToLower Then
                            _CurFDFDoc = fnum
                            Return _FDF(fnum)
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If

            'No form found:
            Return _FDF(0)
        End Get
    End Property

    ''' <summary>
    ''' Gets and Sets the Form name for the currently selected form
    ''' </summary>
    ''' <value>The form name</value>
    ''' <returns>The current form name if there is one</returns>
    Public Property XDPFormName() As String
        Get
            ' Never returns Nothing, only "".
            If _FDF.Length > 0 AndAlso _FDF(_CurFDFDoc).FormName IsNot Nothing Then
                XDPFormName = _FDF(_CurFDFDoc).FormName & ""
            Else
                XDPFormName = ""
            End If
        End Get
        Set(ByVal Value As String)
            If _FDF.Length > 0 Then
                ' Only a name that already exists is replaced. An entry whose FormName is Nothing
                ' keeps it.
                If _FDF(_CurFDFDoc).FormName IsNot Nothing Then
                    _FDF(_CurFDFDoc).FormName = Value
                End If
            Else
                ReDim _FDF(0)
                _CurFDFDoc = 0
                _FDF(_CurFDFDoc).FormName = Value
            End If
        End Set
    End Property

    Public Property XDPFileName() As String
        Get
            If _FDF.Length > 0 AndAlso _FDF(_CurFDFDoc).FileName IsNot Nothing Then
                XDPFileName = _FDF(_CurFDFDoc).FileName & ""
            Else
                XDPFileName = ""
            End If
        End Get
        Set(ByVal Value As String)
            If _FDF.Length > 0 Then
                ' Only a file name that already exists is replaced.
                If _FDF(_CurFDFDoc).FileName IsNot Nothing Then
                    _FDF(_CurFDFDoc).FileName = Value
                End If
            Else
                ReDim _FDF(0)
                _CurFDFDoc = 0
                _FDF(_CurFDFDoc).FileName = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the form number based on the form name given and sets it as the current form
    ''' </summary>
    ''' <param name="FormName">The form name to be set as the current form</param>
    ''' <returns>The current form number if there is one else 0</returns>
    Public ReadOnly Property XDPFormNumber(ByVal FormName As String) As Integer
        Get
            Dim cou As Integer = 0

            If _FDF.Length > 0 Then

                For Each temp As FDFDocument In _FDF
                    ' Matches against FormName and ignores case. When nothing matches, the getter
                    ' returns 0, the same as a match on the first entry.
                    If temp.FormName IsNot Nothing AndAlso temp.FormName.ToLower = FormName.ToLower Then
                        _CurFDFDoc = cou
                        Return _CurFDFDoc
                    End If
                    cou += 1
                Next
            End If
        End Get
    End Property

    Public ReadOnly Property XDPFormNumber(ByVal FormNames() As String) As Integer
        Get
            Dim cou As Integer = 0
            If _FDF.Length > 0 Then
                For Each temp As FDFDocument In _FDF

                    ' Trimmed the same way as FormLevel in XDPAddSubForm so the two compare in the
                    ' same form. Example: {"form1", "sub"} finds FormLevel "form1/sub", ignoring
                    ' case.
                    Dim searchforString As String = String.Join("/", FormNames)
                    searchforString = searchforString.TrimStart("/"c)
                    searchforString = searchforString.TrimEnd("/"c)
                    searchforString = searchforString.Replace("//", "/")
                    ' An entry that throws during the comparison is skipped and the search goes
                    ' on.
                    Try
                        If Not String_IsNullOrEmpty(temp.FormLevel & "") Then
                            If temp.FormLevel.ToLower = searchforString.ToLower Then
                                _CurFDFDoc = cou
                                Return _CurFDFDoc
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                    cou += 1
                Next
            End If

        End Get
    End Property

End Class
