' Fills a PDF form from the data held in this class's FDF documents and returns the stamped,
' encrypted result as a stream or byte array, keeping a copy in PDFData. Both merge routines open
' the form with iTextSharp's PdfReader, apply Set_PDF_Fields_Merge through a PdfStamper, and
' record failures in _FDFErrors instead of throwing. The stream version also adds document
' JavaScript, writes each FDF field's values and list options itself, and sets submit button URLs.
' Most of the remaining properties read or write the element of the _FDF array selected by
' _CurFDFDoc, so _CurFDFDoc must point at the intended document before they are used. The helper
' functions convert text between the escaped form used inside FDF strings and plain text.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.String
Imports System.Reflection
Imports iTextSharp.text.xml
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.languages

Partial Public Class FDFDoc_Class
    Implements IDisposable

    ' this represents the current fdfdoc that we are working with
    ' when the iFDFDoc properties are called they will work on:
    ' _FDF(_CurFDFDoc)

    Public Function PDFMergeFDF2Stream(ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Stream
        'This is an all-in-one routine to:
        '1. Merge the form data (ex: string data in FDF)
        '2. Optionally flatten the form
        '3. Optionally Set DocJS (those that should run on document open)
        '4. Optionally Set OnImportJS (those that should run on import of data)
        '5. Populate the PDFData object with the contents of the merged PDF file
        'This all-in-one routine saves time in that all you need to do is call this 
        'routine instead of calling all the routines that should be used in flattening the PDF 
        'file.
        ' A PDF file path can be supplied to overide the path that
        ' is stored in the FDFApp_Class object.
        ' If the PDF is encrypted you will need to supply the OwnerPassword
        ' when you call this.
        Dim MyPDFFormPath As String = PDFFormPath
        Dim reader As PdfReader

        ' The form path falls back to the file name of _FDF(0), not of the current document. With
        ' neither a path argument nor that name, the function returns Nothing before anything is
        ' opened.
        If PDFFormPath = "" Then
            If _FDF(0).FileName = "" Then
                Return Nothing
            End If
            MyPDFFormPath = _FDF(0).FileName & ""
        End If

        ' The reader is built before the Try block, so a missing file or a wrong owner password
        ' raises to the caller rather than being logged in _FDFErrors. The owner password is
        ' turned into bytes with DefaultEncoding.
        If String_IsNullOrEmpty(ownerPassword) Then
            reader = New PdfReader(MyPDFFormPath)
        Else
            reader = New PdfReader(MyPDFFormPath, DefaultEncoding.GetBytes(ownerPassword))
        End If


        Dim bFDF As FDFDocument
        Dim ms As New MemoryStream()

        Try

            'Remove usage rights if requested
            If (Not reader Is Nothing) Then
                ' Usage rights are removed on the reader before the stamper is created from it, so
                ' the output is written without them.
                If (Me.RemoveUsageRights = True) Then
                    reader.RemoveUsageRights()
                End If
            End If

            Dim stamper As New PdfStamper(reader, ms)
            ' Encryption is always applied here. The enum value is cast straight to the integer
            ' that SetEncryption takes, together with both passwords and the permission bits.
            stamper.SetEncryption(CType(EncryptionStrength, Integer), OpenPassword, ModificationPassword, Permissions)
            ' Set_PDF_Fields_Merge runs first, and the field loop below then works on the same
            ' AcroFields. For a name handled by both, the loop's calls come last.
            Set_PDF_Fields_Merge(reader, stamper)

            Dim form As AcroFields = stamper.AcroFields

            bFDF = _FDF(0)
            Dim objFDFApp_Class As New Global.FDFApp.FDFApp_Class()

            Dim myFDFFields() As FDFField = FDFGetFields("")
            Dim struc_Item As AcroFields.Item = New AcroFields.Item()

            Dim strDocJS As String = ""

            ' When both kinds of script exist, the document scripts come first and the import
            ' actions are appended. The text is unescaped with FDFCheckCharReverse and wrapped in
            ' a single JavaScript action that is added to the writer. When only import actions
            ' exist, they are fetched with both flags set to True and added the same way.
            If HasDocJavaScripts() Or HasDocOnImportJavaScripts() Then
                strDocJS = ""
                If HasDocJavaScripts() Then
                    strDocJS = strDocJS & GetDocJavaScripts(True)
                    If HasDocOnImportJavaScripts() Then
                        strDocJS = strDocJS & FDFGetImportJSActions(False, False)
                        strDocJS = FDFCheckCharReverse(strDocJS)
                        Dim writer As PdfWriter = stamper.Writer
                        Dim jsaDoc As PdfAction = PdfAction.JavaScript(strDocJS, writer)
                        writer.AddJavaScript(jsaDoc)
                    End If
                Else
                    If HasDocOnImportJavaScripts() Then
                        strDocJS = FDFGetImportJSActions(True, True)
                        strDocJS = FDFCheckCharReverse(strDocJS)
                        Dim writer As PdfWriter = stamper.Writer
                        Dim jsaDoc As PdfAction = PdfAction.JavaScript(strDocJS, writer)
                        writer.AddJavaScript(jsaDoc)
                    End If
                End If
            End If

            ' An FDF field is applied only when its name exists in the PDF form, that is, when
            ' GetFieldItem returns an item. Arrays of export values and display names are
            ' unescaped with FDFCheckCharReverse2, and single values with FDFCheckCharReverse.
            For Each thisField In myFDFFields
                struc_Item = New AcroFields.Item()
                If Not thisField.FieldName Is Nothing Then
                    struc_Item = form.GetFieldItem(thisField.FieldName)
                    If Not struc_Item Is Nothing Then
                        If Not thisField.FieldName Is Nothing Then
                            If Not thisField.FieldValue Is Nothing Then

                                ' This case has values and display names but no display values.
                                ' The pairs become the list options with no SetField call, and
                                ' only when both arrays have the same count. Example: FieldValue
                                ' {"A","B"} and DisplayName {"Apple","Banana"} give the options
                                ' A/Apple and B/Banana.
                                If Not thisField.FieldValue Is Nothing And thisField.DisplayValue Is Nothing And Not thisField.DisplayName Is Nothing Then
                                    If thisField.FieldValue.Length = thisField.DisplayName.Length Then
                                        form.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                    End If
                                ElseIf Not thisField.DisplayValue Is Nothing And Not thisField.DisplayName Is Nothing Then
                                    If thisField.DisplayName.Length = thisField.DisplayValue.Length Then
                                        If (form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST Or form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And thisField.FieldValue.Length = thisField.DisplayName.Length And thisField.FieldValue.Length >= 1 Then
                                            form.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.DisplayValue), FDFCheckCharReverse2(thisField.DisplayName))
                                        End If
                                        ' The selected value is FieldValue(0), even though the
                                        ' options just set came from DisplayValue.
                                        form.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                    Else
                                        If Not thisField.FieldValue Is Nothing Then
                                            ' A single value is written directly. With several
                                            ' values, the options are rebuilt only for a list or
                                            ' combo box whose names match the value count, and the
                                            ' field gets just the first value.
                                            If thisField.FieldValue.Length = 1 Then
                                                form.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0) & ""))
                                            ElseIf thisField.FieldValue.Length > 0 Then
                                                If (form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST Or form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And thisField.FieldValue.Length = thisField.DisplayName.Length And thisField.FieldValue.Length >= 1 Then
                                                    form.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                                End If
                                                form.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                            End If
                                        End If
                                    End If
                                Else
                                    If Not thisField.FieldValue Is Nothing And thisField.DisplayValue Is Nothing And Not thisField.DisplayName Is Nothing Then
                                        If thisField.FieldValue.Length = thisField.DisplayValue.Length Then
                                            If (form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST Or form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And thisField.FieldValue.Length = thisField.DisplayName.Length And thisField.FieldValue.Length >= 1 Then
                                                form.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                            Else
                                                form.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                            End If
                                        End If
                                    Else
                                        ' Fields with values but no display names land here.
                                        ' Example: FieldValue {"x"} sets the field to x, and
                                        ' {"x","y"} on a text field also sets it to x, because the
                                        ' option branch needs a list or combo box with DisplayName
                                        ' present.
                                        If Not thisField.FieldValue Is Nothing Then
                                            If thisField.FieldValue.Length = 1 Then
                                                form.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0) & ""))
                                            ElseIf thisField.FieldValue.Length > 0 Then
                                                If (form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST Or form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO) AndAlso Not thisField.DisplayName Is Nothing AndAlso thisField.FieldValue.Length = thisField.DisplayName.Length And thisField.FieldValue.Length >= 1 Then
                                                    form.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                                End If
                                                form.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' FieldValue is Nothing in this branch, and both inner paths
                                ' require FieldValue, so such a field is left unchanged in the
                                ' form.
                                If Not thisField.DisplayValue Is Nothing And Not thisField.DisplayName Is Nothing Then
                                    If Not thisField.FieldValue Is Nothing AndAlso thisField.DisplayName.Length = thisField.DisplayValue.Length Then
                                        If (form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST Or form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And thisField.FieldValue.Length = thisField.DisplayName.Length And thisField.FieldValue.Length >= 1 Then
                                            form.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.DisplayValue), FDFCheckCharReverse2(thisField.DisplayName))
                                        End If
                                        form.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                    Else
                                        If Not thisField.FieldValue Is Nothing Then
                                            If thisField.FieldValue.Length = 1 Then
                                                form.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0) & ""))
                                            ElseIf thisField.FieldValue.Length > 0 Then
                                                If (form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST Or form.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And thisField.FieldValue.Length = thisField.DisplayName.Length And thisField.FieldValue.Length >= 1 Then
                                                    form.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                                End If
                                                form.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Submit button URLs are set after all field values and before the flatten flag and
            ' Close.
            PDF_iTextSharp_SetSubmitButtonURLs(stamper, reader)

            ' Flattening and the final writing happen at stamper.Close, so FormFlattening must be
            ' set before it. Setting CloseStream to False leaves ms open, so its bytes can still
            ' be read after Close.
            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False 'This will not close the memorystream
            stamper.Close()

            If Not ms Is Nothing Then
                ' The merged bytes are stored in PDFData of the document at _CurFDFDoc, even when
                ' the form path came from _FDF(0). The position is then reset so the caller reads
                ' the returned stream from its start.
                PDFData = Me.GetUsedBytesOnly(ms)
                ms.Position = 0

                Return ms
            Else
                Return Nothing
            End If

        Catch ex As Exception

            ' Any failure after the reader is open is recorded as a file-system error and the
            ' caller gets Nothing. FDFHasErrors and FDFDocErrorsStr then expose it.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Stream", 1)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the same open, usage-rights, encryption and Set_PDF_Fields_Merge steps as
    ''' PDFMergeFDF2Stream. It has no document JavaScript, no per-field loop and no submit URLs, so
    ''' only Set_PDF_Fields_Merge carries data into the form. The same array is both stored in
    ''' PDFData and returned.
    ''' </summary>
    Public Function PDFMergeFDF2Buf(ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Byte()
        'This routine will:
        '1. Merge the form data (ex: string data in FDF)
        '2. Optionally flatten the form
        '3. Populate the PDFData object with the contents of the merged PDF file
        '-Don't forget to set fields before calling this routine

        Dim MyPDFFormPath As String = PDFFormPath

        If PDFFormPath = "" Then
            If _FDF(0).FileName = "" Then ' nothing open
                Return Nothing
            End If
            MyPDFFormPath = _FDF(0).FileName & ""
        End If

        Dim reader As PdfReader
        ' As in the stream version, errors while opening the form occur before the Try block and
        ' are not logged.
        If String_IsNullOrEmpty(ownerPassword) Then
            reader = New PdfReader(MyPDFFormPath)
        Else
            reader = New PdfReader(MyPDFFormPath, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim ms As New MemoryStream()

        Try
            'Remove usage rights if requested
            If (Not reader Is Nothing) Then
                If (Me.RemoveUsageRights = True) Then
                    reader.RemoveUsageRights()
                End If
            End If
            Dim stamper As New PdfStamper(reader, ms)
            stamper.SetEncryption(CType(EncryptionStrength, Integer), OpenPassword, ModificationPassword, Permissions)
            Set_PDF_Fields_Merge(reader, stamper)


            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False 'This will not close the memorystream
            stamper.Close()
            If Not ms Is Nothing Then


                Dim bPDFData As Byte() = Me.GetUsedBytesOnly(ms)

                'This is the important part, set PDFData to this newly merged buffer
                PDFData = bPDFData
                Return bPDFData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing

        End Try
    End Function

    Private Property FDFErrors() As FDFErrors
        Get
            Return _FDFErrors
        End Get
        Set(ByVal Value As FDFErrors)
            _FDFErrors = Value
        End Set
    End Property

    Public Function FDFHasErrors() As Boolean
        Return _FDFErrors.FDFHasErrors()
    End Function

    Public Sub ResetErrors()
        _FDFErrors.ResetErrors()
    End Sub

    ''' <summary>
    ''' The private FDFErrors property and this public one share the _FDFErrors field. Replacing the
    ''' collection here changes what FDFHasErrors, ResetErrors and FDFDocErrorsStr act on.
    ''' </summary>
    Public Property FDFDocErrors() As FDFErrors
        Get
            Return _FDFErrors
        End Get
        Set(ByVal Value As FDFErrors)
            _FDFErrors = Value
        End Set
    End Property

    Public Function FDFDocErrorsStr(Optional ByVal HTMLFormat As Boolean = False) As [String]
        Dim errorrec As FDFErrors.FDFError
        ' Each error adds four tab-indented lines after the header: type, number, module and
        ' message. The separator is <br> or CRLF. With no errors, the result is just one separator
        ' followed by the header.
        Dim outstr As [String] = IIf(HTMLFormat, "<br>", vbCrLf) & "FDFDoc Errors:"
        For Each errorrec In _FDFErrors.Err_Array
            outstr = outstr & IIf(HTMLFormat, "<br>", vbCrLf) & vbTab & "Error: " & errorrec.FDFError_Type & IIf(HTMLFormat, "<br>", vbCrLf) & vbTab & "#: " & errorrec.FDFError_Number & IIf(HTMLFormat, "<br>", vbCrLf) & vbTab & "Module: " & errorrec.FDFError_Module & IIf(HTMLFormat, "<br>", vbCrLf) & vbTab & "Message: " & errorrec.FDFError_Msg & _
            IIf(HTMLFormat, "<br>", vbCrLf)
        Next
        Return outstr
    End Function

    Public Property FDFHasChanges() As Boolean
        Get
            Return _FDF(_CurFDFDoc).HasChanges
        End Get
        Set(ByVal Value As Boolean)
            _FDF(_CurFDFDoc).HasChanges = Value
        End Set
    End Property

    Public Property FDFAppendSaves() As String
        Get
            ' An empty stored value falls back to GetChanges(-1). Concat with "" turns a Nothing
            ' result into an empty string.
            If _FDF(_CurFDFDoc).AppendSaves = "" Then
                Return [String].Concat(GetChanges(-1), "")
            Else
                Return _FDF(_CurFDFDoc).AppendSaves
            End If
        End Get
        Set(ByVal value As String)
            _FDF(_CurFDFDoc).AppendSaves = value
        End Set
    End Property

    Public Property Version() As String
        Get
            Return _FDF(_CurFDFDoc).Version
        End Get
        Set(ByVal Value As String)
            _FDF(_CurFDFDoc).Version = Value
        End Set
    End Property

    Public Property Differences() As String
        Get
            Return _FDF(_CurFDFDoc).Differences
        End Get
        Set(ByVal Value As String)
            _FDF(_CurFDFDoc).Differences = Value
        End Set
    End Property

    Public Property Annotations() As String
        Get
            Return _FDF(_CurFDFDoc).Annotations
        End Get
        Set(ByVal Value As String)
            _FDF(_CurFDFDoc).Annotations = Value
        End Set
    End Property

    Public Property FDFData() As String
        Get
            ' The cached FDF text is rebuilt with FDFSavetoStr when it is Nothing or holds only
            ' the bare header from WriteHead, and the rebuilt text is stored back. Later reads
            ' return that cache until it is cleared or reset to the header, and a value assigned
            ' through the setter is returned as it is.
            If _FDF(_CurFDFDoc).FDFData Is Nothing Or _FDF(_CurFDFDoc).FDFData = WriteHead(FDFType.FDF, False) Then
                ' Update _FDFData with the latest info
                _FDF(_CurFDFDoc).FDFData = FDFSavetoStr(FDFType.FDF, True)
            End If

            Return _FDF(_CurFDFDoc).FDFData
        End Get
        Set(ByVal Value As String)
            _FDF(_CurFDFDoc).FDFData = Value
        End Set
    End Property

    Public Property XDPData() As String
        Get
            ' Uses the same caching rule as FDFData, with the XDP header and format.
            If _FDF(_CurFDFDoc).XDPData Is Nothing Or _FDF(_CurFDFDoc).XDPData = WriteHead(FDFType.XDP, False) Then
                ' Update _XDPData with the latest info
                _FDF(_CurFDFDoc).XDPData = FDFSavetoStr(FDFType.XDP, True)
            End If

            Return _FDF(_CurFDFDoc).XDPData
        End Get
        Set(ByVal Value As String)
            _FDF(_CurFDFDoc).XDPData = Value
        End Set
    End Property

    Public Property PDFData() As Byte()
        Get
            Return _FDF(_CurFDFDoc).PDFData
        End Get
        Set(ByVal Value As Byte())
            _FDF(_CurFDFDoc).PDFData = Value
        End Set
    End Property

    ' this is really only the private name for the FDFDocNames()
    Private Property FDFFileName() As String
        Get
            Return _FDF(_CurFDFDoc).FileName
        End Get
        Set(ByVal Value As String)
            _FDF(_CurFDFDoc).FileName = Value
        End Set
    End Property

    Public Sub FDFSetStatus(ByVal Value As String, Optional ByVal ReplaceStatus As Boolean = True)
        If ReplaceStatus = True Then ' this is the default
            _FDF(_CurFDFDoc).Status = Value
        Else
            ' The appended separator is the two characters backslash and n, because Visual Basic
            ' strings do not interpret escape sequences.
            _FDF(_CurFDFDoc).Status = _FDF(_CurFDFDoc).Status & "\n" & Value
        End If
    End Sub

    Private Sub FDFAddTemplate(ByVal bNewPage As Boolean, ByVal bstrFileName As String, ByVal bstrTemplateName As String, ByVal bRename As Boolean)

        ' With documents already present, ReDim Preserve grows the array by one: the new upper
        ' bound equals the old length, and the template fills that last slot. _CurFDFDoc then
        ' moves forward by one, so later property calls work on the element after the previously
        ' current one.
        If _FDF.Length > 0 Then
            ReDim Preserve _FDF(_FDF.Length)
            _FDF(_FDF.Length - 1).FileName = bstrFileName
            _FDF(_FDF.Length - 1).TmpTemplateName = bstrTemplateName
            _FDF(_FDF.Length - 1).TmpNewPage = bNewPage
            _FDF(_FDF.Length - 1).TmpRename = bRename
            _FDF(_FDF.Length - 1).DocType = FDFDocType.FDFTemplate
            _CurFDFDoc = _CurFDFDoc + 1
            ' Each new template starts with one-element field, action and script arrays.
            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
            ReDim _FDF(_CurFDFDoc).struc_FDFActions(0)
            ReDim _FDF(_CurFDFDoc).struc_DocScript(0)
        Else ' we are starting with a new FDFDoc
            ' With an empty array, ReDim Preserve _FDF(1) creates two elements. The template goes
            ' in index 1, and index 0 keeps default values.
            ReDim Preserve _FDF(1)
            _FDF(1).FileName = bstrFileName
            _FDF(1).TmpTemplateName = bstrTemplateName
            _FDF(1).TmpNewPage = bNewPage
            _FDF(1).TmpRename = bRename
            _FDF(1).DocType = FDFDocType.FDFTemplate
            _CurFDFDoc = 1
            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
            ReDim _FDF(_CurFDFDoc).struc_FDFActions(0)
            ReDim _FDF(_CurFDFDoc).struc_DocScript(0)
        End If
    End Sub

    Public Sub FDFSetFDFVersion(ByVal bstrVersion As String)
        _FDF(_CurFDFDoc).Version = bstrVersion
    End Sub

    Public ReadOnly Property FDFGetStatus() As String
        Get
            Return _FDF(_CurFDFDoc).Status
        End Get
    End Property

    Public Function FDFFieldCount() As Integer
        ' Returns 0 when no fields are present, to avoid an array index out of range
        If _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
            Return 0
        Else
            Return _FDF(_CurFDFDoc).struc_FDFFields.Length
        End If
    End Function
    Public Function XDPFieldCount() As Integer
        ' Only fields with a non-empty name are counted. XDPGetFields is called twice, once for
        ' the Nothing check and once for the loop.
        If XDPGetFields("", "") Is Nothing Then
            Return 0
        Else
            Dim retVal As Integer = 0
            For Each t As FDFField In XDPGetFields("", "")
                If Not t.FieldName Is Nothing Then
                    If Not String_IsNullOrEmpty(t.FieldName & "") Then
                        retVal = retVal + 1
                    End If
                End If
            Next
            Return retVal
        End If
    End Function

    Public Property FDFFields() As FDFField()
        Get
            Return _FDF(_CurFDFDoc).struc_FDFFields
        End Get
        Set(ByVal Value As FDFField())
            _FDF(_CurFDFDoc).struc_FDFFields = Value
        End Set
    End Property

    Public Function FDFObjectCount() As Integer
        ' An unset objNum on the first entry is taken to mean there are no objects. Otherwise
        ' every slot of _FDFObjects is counted.
        If _FDFObjects(0).objNum Is Nothing Then
            Return 0
        Else
            Return _FDFObjects.Length
        End If
    End Function

    Public Property FDFGetObjects() As FDFDoc_Class.FDFObjects()
        Get
            Return _FDFObjects
        End Get
        Set(ByVal Value As FDFDoc_Class.FDFObjects())
            _FDFObjects = Value
        End Set
    End Property

    Public Function FDFGetObject(ByVal objNum As String) As FDFDoc_Class.FDFObjects
        Dim x As Int32 = 0
        Try
            ' Object numbers are compared case-insensitively, and x tracks the index of the
            ' current entry. With no match, the function ends without a Return and yields the
            ' type's default value. An exception, such as one from an entry whose objNum is
            ' Nothing, is logged as field-not-found.
            For Each obj_Entry In _FDFObjects
                If obj_Entry.objNum.ToLower = objNum.ToLower Then
                    Return _FDFObjects(x)
                Else
                    x = x + 1
                End If
            Next
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " & ex.Message, "FDFDoc.FDFGetObject", 1)
        End Try
    End Function

    Private Property xFDFField(ByVal FieldName As String, Optional ByVal FieldNum As Int32 = -1) As FDFField
        Get
            ' FoundField is a class-level flag that the setter also writes. The getter returns the
            ' first field whose name matches. Otherwise it returns the slot at FieldNum when one
            ' is given, and the default value when it is not.
            FoundField = False
            For Each xField In _FDF(_CurFDFDoc).struc_FDFFields
                If xField.FieldName = FieldName Then
                    Return xField
                End If
            Next
            If FoundField = False Then ' problem finding it
                If FieldNum > -1 Then
                    Return _FDF(_CurFDFDoc).struc_FDFFields(FieldNum)
                End If
            End If
        End Get
        Set(ByVal Value As FDFField)
            ' Every field with a matching name gets the new values and sets FoundField. When none
            ' matches, the value is added as a new textual field through FDFAddField.
            FoundField = False
            For Each xField In _FDF(_CurFDFDoc).struc_FDFFields
                If xField.FieldName = Value.FieldName Then
                    xField.FieldValue = Value.FieldValue
                    FoundField = True
                End If
            Next
            If FoundField = False Then ' problem finding it
                FDFAddField(Value.FieldName, Value.FieldValue, FieldType.FldTextual, True, True)
            End If
        End Set
    End Property

    Public WriteOnly Property FDFSetTargetFrame() As String
        Set(ByVal Value As String)
            ' Concat with "" stores an empty string instead of Nothing, and the getter does the
            ' same on the way out.
            _FDF(_CurFDFDoc).TargetFrame = [String].Concat(Value, "")
        End Set
    End Property

    Public ReadOnly Property FDFGetTargetFrame() As String
        Get
            Return [String].Concat(_FDF(_CurFDFDoc).TargetFrame, "")
        End Get
    End Property

    Public Sub FDFSetFile(ByVal bstrNewFile As String)
        ' This sets the file name on _PDF, not on the _FDF documents whose FileName the merge
        ' routines fall back to.
        _PDF.FileName = [String].Concat(bstrNewFile, "")
    End Sub

    Public ReadOnly Property FDFGetFile() As String
        Get
            Return [String].Concat(_PDF.FileName, "")
        End Get
    End Property

    ' pass in a filename and FileNameCheck will return
    ' a string that is stripped of all the bad chars
    Private Function FileNameCheck(ByVal strFileName As String) As String
        ' Characters are removed or replaced in order, with one pass each. Example: "My
        ' (Report)-v1.pdf" becomes "My Report_v1pdf", because the parentheses go, the hyphen
        ' becomes an underscore and the dot is dropped. Forward slashes become backslashes.
        If strFileName.Length <= 0 Then
            Return ""
        End If
        Dim sBuilder As New StringBuilder(strFileName)
        ' Double spaces are collapsed here and again at the end. One Replace pass turns three
        ' spaces into two, and removing characters can bring spaces together, as with "a ( b".
        sBuilder = sBuilder.Replace("  ", " ")
        sBuilder = sBuilder.Replace("(", "")
        sBuilder = sBuilder.Replace(")", "")
        sBuilder = sBuilder.Replace(vbCr, "")
        sBuilder = sBuilder.Replace(vbLf, "")
        sBuilder = sBuilder.Replace(vbCrLf, "")
        sBuilder = sBuilder.Replace("'", "")
        sBuilder = sBuilder.Replace("’", "")
        sBuilder = sBuilder.Replace("*", "")
        sBuilder = sBuilder.Replace("|", "")
        sBuilder = sBuilder.Replace("{", "")
        sBuilder = sBuilder.Replace("}", "")
        sBuilder = sBuilder.Replace("!", "")
        sBuilder = sBuilder.Replace("@", "")
        sBuilder = sBuilder.Replace("#", "")
        sBuilder = sBuilder.Replace("$", "")
        sBuilder = sBuilder.Replace("%", "")
        sBuilder = sBuilder.Replace("^", "")
        sBuilder = sBuilder.Replace("&", "")
        sBuilder = sBuilder.Replace("*", "")
        sBuilder = sBuilder.Replace("(", "")
        sBuilder = sBuilder.Replace("_", "_")
        sBuilder = sBuilder.Replace("-", "_")
        sBuilder = sBuilder.Replace("+", "")
        sBuilder = sBuilder.Replace("=", "")
        sBuilder = sBuilder.Replace("[", "")
        sBuilder = sBuilder.Replace("]", "")
        sBuilder = sBuilder.Replace(":", "")
        sBuilder = sBuilder.Replace(";", "")
        sBuilder = sBuilder.Replace("/", "\")
        sBuilder = sBuilder.Replace(",", "")
        sBuilder = sBuilder.Replace("?", "")
        sBuilder = sBuilder.Replace("<", "")
        sBuilder = sBuilder.Replace(">", "")
        sBuilder = sBuilder.Replace(".", "")
        sBuilder = sBuilder.Replace("  ", " ")
        Return [String].Concat(sBuilder.ToString(), "")
    End Function

    Private Function FDFCheckChar(ByVal strINPUT As String) As String
        ' Existing escapes are first undone and then everything is escaped again, so already
        ' escaped text is not escaped twice. Example: both "a(b)" and "a\(b\)" come out as
        ' "a\(b\)", and "C:\x" becomes "C:\\x".
        If strINPUT.Length <= 0 Then
            Return ""
        End If
        ' sequentially go through all the special chars
        strINPUT = strINPUT.Replace("\(", "(")
        strINPUT = strINPUT.Replace("\)", ")")
        strINPUT = strINPUT.Replace("\'", "'")
        strINPUT = strINPUT.Replace("\’", "'") 'this one is needed to prevent a fdf-parsing exception
        strINPUT = strINPUT.Replace("\\", "\")
        strINPUT = strINPUT.Replace("\", "\\")
        ' FDF spec says parentheses have to be escaped with a "\"
        strINPUT = strINPUT.Replace("(", "\(")
        strINPUT = strINPUT.Replace(")", "\)")
        ' CRLF is replaced before lone CR and LF, so a Windows line break becomes one "\r" rather
        ' than two. The platform newline is covered as well.
        strINPUT = strINPUT.Replace(vbCrLf, "\r")
        strINPUT = strINPUT.Replace(Environment.NewLine, "\r")
        strINPUT = strINPUT.Replace(vbCr, "\r")
        strINPUT = strINPUT.Replace(vbLf, "\r")
        ' Straight and curly apostrophes both come out as a backslash followed by a straight
        ' apostrophe.
        strINPUT = strINPUT.Replace("'", "\'")
        strINPUT = strINPUT.Replace("’", "\'")
        Return [String].Concat(strINPUT, "")
    End Function

    Private Function FDFCheckCharReverse(ByVal strINPUT As String) As String
        Dim myString As String
        If strINPUT.Length <= 0 Then
            Return ""
        End If

        myString = strINPUT

        ' This reverses FDFCheckChar: escaped backslashes, parentheses and quotes return to
        ' literal characters, and "\r" becomes CRLF. An escaped backslash is held as a null
        ' character until the end, so "C:\\reports" keeps its backslash and its r.
        myString = myString.Replace("\\", vbNullChar)
        ' Example: "a\(b\)\rc" becomes "a(b)" followed by CRLF and "c". A backslash directly
        ' before a real line break is replaced, together with that break, by CRLF.
        myString = myString.Replace("\(", "(")
        myString = myString.Replace("\)", ")")
        myString = myString.Replace("\r", vbCrLf)
        'added to deal with vbCrLf on mono
        myString = myString.Replace("\" & System.Environment.NewLine, vbCrLf)
        'added to deal with vbCr and vbLf
        myString = myString.Replace("\" & vbCr, vbCrLf)
        myString = myString.Replace("\" & vbLf, vbCrLf)
        myString = myString.Replace("\'", "'")
        myString = myString.Replace("\’", "'")
        myString = myString.Replace(vbNullChar, "\")

        Return myString.ToString()

    End Function


    Private Function FDFCheckCharReverse2(ByVal strINPUT() As String) As String()
        Dim i As Integer
        Dim myString As String
        ' An empty array gives Nothing rather than an empty array. Otherwise the result has the
        ' same length and order as the input, and i starts at zero by default.
        If strINPUT.Length <= 0 Then
            Return Nothing
        End If
        Dim myArray(strINPUT.Length - 1) As String

        ' Each element goes through the same steps as FDFCheckCharReverse, except that "\r" is
        ' handled after the backslash-newline forms.
        For Each item In strINPUT
            myString = item
            ' An escaped backslash is held as a null character until the end, as in
            ' FDFCheckCharReverse.
            myString = myString.Replace("\\", vbNullChar)
            myString = myString.Replace("\(", "(")
            myString = myString.Replace("\)", ")")
            myString = myString.Replace("\'", "'")
            myString = myString.Replace("\’", "'")
            'added to deal with vbCrLf on mono
            myString = myString.Replace("\" & System.Environment.NewLine, vbCrLf)
            'added to deal with vbCr and vbLf
            myString = myString.Replace("\" & vbCr, vbCrLf)
            myString = myString.Replace("\" & vbLf, vbCrLf)
            myString = myString.Replace("\r", vbCrLf)
            myString = myString.Replace(vbNullChar, "\")

            myArray(i) = [String].Concat(myString, "")
            i = i + 1
        Next

        Return myArray
    End Function

End Class 'FDFDoc_Class
