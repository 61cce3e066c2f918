' Fills a PDF form's fields from FDF data and returns the finished PDF as a byte array. The FDF
' data comes from this instance or from another FDFDoc_Class instance. Every PDFMergeFDF2Buf
' overload follows the same sequence: open a PdfReader on a file path, stream or byte array,
' optionally strip usage rights, wrap the reader in a PdfStamper that writes to a MemoryStream,
' optionally set encryption, call Set_PDF_Fields_Merge, set flattening, close the stamper and copy
' the bytes out. Set_PDF_Fields_Merge adds document-level JavaScript, writes field values and
' option lists, then updates submit button URLs. The result is kept in PDFData, and failures after
' the reader opens are recorded in _FDFErrors rather than thrown.
Option Strict Off
Option Explicit On

Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Text
Partial Public Class FDFDoc_Class
    Implements IDisposable


    '/////////////////////////////////////////////////////////////////////////////
    '//	FDFDoc private members
    '/////////////////////////////////////////////////////////////////////////////


    '/////////////////////////////////////////////////////////////////////////////
    '//	FDFDoc public methods
    '/////////////////////////////////////////////////////////////////////////////

    '////////////////////////////////////////////////////////////////////////////
    '//	The PDFMergeFDF2Buf() function takes an FDF document stored in a buffer
    '//	and a PDF form and merges the FDF data into the PDF file, returning the
    '//	result (a completed PDF file with the form field values filled out) in RAM.
    '//	NOTE: This does NOT modify the incoming FDF document.
    Public Function PDFMergeFDF2Buf(Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()
        Dim PDFFormName As String = PDFFormPath
        Dim ReaderOwner As PdfReader
        Dim pdfStamper As PdfStamper
        Dim PDFStream As System.IO.MemoryStream
        '// make sure we have a path to the form in case we loaded bytes instead of a file
        If (PDFFormName = "") Then
            ' An empty argument falls back to the file name stored in the first FDF entry. When
            ' both are empty, no reader is opened and the caller gets Nothing without any error
            ' being recorded.
            If (_FDF(0).FileName = "") Then
                Return Nothing
            Else
                PDFFormName = _FDF(0).FileName & ""
            End If
        End If
        ' A non-empty owner password is turned into bytes with DefaultEncoding so the reader can
        ' open a protected form. The reader is built before the Try, so a missing file or a
        ' rejected password raises an exception to the caller instead of being added to
        ' _FDFErrors.
        If String_IsNullOrEmpty(ownerPassword) Then
            ReaderOwner = New PdfReader(PDFFormName)
        Else
            ReaderOwner = New PdfReader(PDFFormName, DefaultEncoding.GetBytes(ownerPassword))
        End If
        PDFStream = New MemoryStream
        Try
            If Not (ReaderOwner Is Nothing) Then
                ' RemoveUsageRights is a class-level switch read by every overload. When it is
                ' set, the reader's usage-rights entries are removed before the stamper copies the
                ' document.
                If RemoveUsageRights Then ReaderOwner.RemoveUsageRights()
            End If
            ' The stamper writes the modified PDF into the in-memory stream when Close is called,
            ' so every field change must happen before Close.
            pdfStamper = New PdfStamper(ReaderOwner, PDFStream)
            ' Field values, document scripts and submit URLs all come from this instance's own FDF
            ' data.
            Set_PDF_Fields_Merge(ReaderOwner, pdfStamper)

            ' Flattening takes effect at Close and turns the filled fields into page content, so
            ' the returned PDF has no editable form.
            pdfStamper.FormFlattening = Flatten
            ' This keeps the MemoryStream open after the stamper closes, so GetUsedBytesOnly can
            ' still read the output from it.
            pdfStamper.Writer.CloseStream = False
            pdfStamper.Close()
            If Not PDFStream Is Nothing Then
                ' The bytes are stored in PDFData as well as returned, so the last merge result
                ' stays available on the instance.
                Dim b() As Byte = GetUsedBytesOnly(PDFStream)
                PDFData = b
                Return b
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' A failure anywhere from stripping rights through Close is logged with
            ' FDFErcFileSysErr under this method's name. The caller sees only a Nothing result.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing
        End Try
    End Function

    Public Function PDFMergeFDF2Buf(ByVal PDFStream As System.IO.Stream, Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()

        ' PDFFormName starts empty and nothing sets it before the fallback below. When no stream
        ' is passed, the form is therefore always opened from _FDF(0).FileName.
        Dim PDFFormName As String = ""
        Dim ReaderOwner As PdfReader = Nothing
        Dim pdfStamper As PdfStamper
        Dim PDFStreamOutput As System.IO.MemoryStream

        'PDF Stream

        If Not PDFStream Is Nothing Then
            ' The stream is rewound before reading, so it must be seekable. A caller that has
            ' already read the stream still gets the whole form.
            PDFStream.Position = 0
            If String_IsNullOrEmpty(ownerPassword) Then
                ReaderOwner = New PdfReader(PDFStream)
            Else
                ReaderOwner = New PdfReader(PDFStream, DefaultEncoding.GetBytes(ownerPassword))
            End If

        Else

            '// if we didn't get a stream, proceed as before...
            '// make sure we have a path to the form in case we loaded bytes instead of a file
            If (PDFFormName = "") Then
                ' With no stream and no stored file name, the method returns Nothing before any
                ' output stream is created.
                If (_FDF(0).FileName = "") Then
                    Return Nothing
                Else
                    PDFFormName = _FDF(0).FileName & ""
                End If
            End If

            If String_IsNullOrEmpty(ownerPassword) Then
                ReaderOwner = New PdfReader(PDFFormName)
            Else
                ReaderOwner = New PdfReader(PDFFormName, DefaultEncoding.GetBytes(ownerPassword))
            End If

        End If

        ' A separate output stream leaves the input stream untouched; the merged PDF is written
        ' only here.
        PDFStreamOutput = New MemoryStream
        'end of PDF Stream


        Try
            If Not (ReaderOwner Is Nothing) Then
                If RemoveUsageRights Then ReaderOwner.RemoveUsageRights()
            End If
            pdfStamper = New PdfStamper(ReaderOwner, PDFStreamOutput)

            Set_PDF_Fields_Merge(ReaderOwner, pdfStamper)

            pdfStamper.FormFlattening = Flatten
            ' As in the path overload, the output stream must stay open past Close so its bytes
            ' can be read afterwards.
            pdfStamper.Writer.CloseStream = False
            pdfStamper.Close()
            If Not PDFStreamOutput Is Nothing Then
                Dim b() As Byte = GetUsedBytesOnly(PDFStreamOutput)
                PDFData = b
                Return b
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing
        End Try
    End Function

    Public Function PDFMergeFDF2Buf(ByVal PDFStream As System.IO.Stream, ByVal OpenPassword As String, _
                ByVal ModificationPassword As String, ByVal Permissions As Int32, Optional ByVal Flatten As Boolean = False, _
                Optional ByVal EncryptionStrength As EncryptionStrength = FDFDoc_Class.EncryptionStrength.STRENGTH128BITS, _
                 Optional ByVal ownerPassword As String = "") As Byte()

        '// first open the PDF form to get its default values
        Dim ReaderOwner As PdfReader
        Dim pdfStamper As PdfStamper
        Dim PDFStream2 As System.IO.MemoryStream

        ' An empty input stream returns Nothing at once without logging. Reading Length and
        ' setting Position both require a seekable stream.
        If PDFStream.Length = 0 Then Return Nothing

        PDFStream.Position = 0
        If String_IsNullOrEmpty(ownerPassword) Then
            ReaderOwner = New PdfReader(PDFStream)
        Else
            ReaderOwner = New PdfReader(PDFStream, DefaultEncoding.GetBytes(ownerPassword))
        End If

        PDFStream2 = New MemoryStream
        Try
            If Not (ReaderOwner Is Nothing) Then
                If RemoveUsageRights Then ReaderOwner.RemoveUsageRights()
            End If
            pdfStamper = New PdfStamper(ReaderOwner, PDFStream2)
            ' Encryption is set right after the stamper is built and before any field changes.
            ' OpenPassword is passed as the user password, ModificationPassword as the owner
            ' password of the output, and Permissions as the allowed-operation flags.
            ' ownerPassword only unlocks the input form.
            pdfStamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
            Set_PDF_Fields_Merge(ReaderOwner, pdfStamper)
            pdfStamper.FormFlattening = Flatten
            pdfStamper.Writer.CloseStream = False
            pdfStamper.Close()
            If Not PDFStream2 Is Nothing Then
                Dim b() As Byte = GetUsedBytesOnly(PDFStream2)
                PDFData = b
                Return b
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing
        End Try
    End Function
    '///////////////////////////////////////////////////////////////////////////

    '////////////////////////////////////////////////////////////////////////////
    '//	The PDFMergeFDF2Buf() function takes an FDF document stored in a buffer
    '//	and a PDF form and merges the FDF data into the PDF file, returning the
    '//	result (a completed PDF file with the form field values filled out) in RAM.
    '//	NOTE: This does NOT modify the incoming FDF document.
    Public Function PDFMergeFDF2Buf(ByVal FDFDocument As FDFDoc_Class, ByVal PDFForm() As Byte, _
    Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()
        Dim ReaderOwner As PdfReader
        Dim pdfStamper As PdfStamper
        Dim PDFStream As System.IO.MemoryStream
        '// make sure we have a path to the form in case we loaded bytes instead of a file
        If (PDFForm.Length = 0) Then Return Nothing
        ' An empty byte array returns Nothing before a reader is made. In this overload the form
        ' is read only from PDFForm, never from a stored file name.
        If String_IsNullOrEmpty(ownerPassword) Then
            ReaderOwner = New PdfReader(PDFForm)
        Else
            ReaderOwner = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If
        PDFStream = New MemoryStream
        Try
            If Not (ReaderOwner Is Nothing) Then
                If RemoveUsageRights Then ReaderOwner.RemoveUsageRights()
            End If
            pdfStamper = New PdfStamper(ReaderOwner, PDFStream)
            ' Field data comes from the FDFDocument argument, so errors inside the merge go to
            ' FDFDocument's own error list. RemoveUsageRights, PDFData and the errors caught below
            ' all belong to this instance.
            FDFDocument.Set_PDF_Fields_Merge(ReaderOwner, pdfStamper)

            pdfStamper.FormFlattening = Flatten
            pdfStamper.Writer.CloseStream = False
            pdfStamper.Close()
            If Not PDFStream Is Nothing Then
                Dim b() As Byte = GetUsedBytesOnly(PDFStream)
                PDFData = b
                Return b
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing
        End Try
    End Function

    Public Function PDFMergeFDF2Buf(ByVal FDFDocument As FDFDoc_Class, ByVal PDFForm() As Byte, _
                ByVal OpenPassword As String, ByVal ModificationPassword As String, _
                ByVal Permissions As Int32, Optional ByVal Flatten As Boolean = False, _
                Optional ByVal EncryptionStrength As EncryptionStrength = FDFDoc_Class.EncryptionStrength.STRENGTH128BITS, _
                Optional ByVal ownerPassword As String = "") As Byte()

        '// first open the PDF form to get its default values
        Dim ReaderOwner As PdfReader
        Dim pdfStamper As PdfStamper
        Dim PDFStream As System.IO.MemoryStream

        '// make sure we have a path to the form in case we loaded bytes instead of a file
        If (PDFForm.Length = 0) Then Return Nothing
        ' The form comes only from PDFForm; an empty array has already returned Nothing above
        ' without logging.
        If String_IsNullOrEmpty(ownerPassword) Then
            ReaderOwner = New PdfReader(PDFForm)
        Else
            ReaderOwner = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        PDFStream = New MemoryStream
        Try
            If Not (ReaderOwner Is Nothing) Then
                If RemoveUsageRights Then ReaderOwner.RemoveUsageRights()
            End If
            pdfStamper = New PdfStamper(ReaderOwner, PDFStream)
            ' This is the same encryption setup as the stream overload: the output gets
            ' OpenPassword and ModificationPassword, while ownerPassword only opens the input.
            pdfStamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
            ' The merge uses FDFDocument's data, but the encrypted result is stored in this
            ' instance's PDFData.
            FDFDocument.Set_PDF_Fields_Merge(ReaderOwner, pdfStamper)
            pdfStamper.FormFlattening = Flatten
            pdfStamper.Writer.CloseStream = False
            pdfStamper.Close()
            If Not PDFStream Is Nothing Then
                Dim b() As Byte = GetUsedBytesOnly(PDFStream)
                PDFData = b
                Return b
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing
        End Try
    End Function


    '* This function is needed to set the field entries from the FDF
    '* file on the PDF form
    Private Sub Set_PDF_Fields_Merge(ByRef reader As PdfReader, ByRef stamper As PdfStamper)
        ' Runs three stages, each in its own Try: document JavaScript, field values, then submit
        ' button URLs. A failure in one stage is logged with a stage number as the last argument
        ' (1, 2 or 3, and 4 for setup), and the next stage still runs. An exception raised inside
        ' never reaches the caller.
        Dim MainFDF As FDFDoc_Class.FDFDocument
        Dim thisField As FDFDoc_Class.FDFField
        Dim allFields() As FDFDoc_Class.FDFField
        Dim fields As AcroFields
        Dim strongClass As FDFApp_Class
        Dim formx As AcroFields.Item
        Dim js As String = ""

        Try
            ' Fields are edited through the stamper's AcroFields, so every change is written into
            ' the output document.
            fields = stamper.AcroFields
            MainFDF = CType(_FDF(0), FDFDoc_Class.FDFDocument)

            strongClass = New FDFApp_Class
            ' The loop below walks the list returned by FDFGetFields(""). Entries whose names the
            ' form lacks are skipped one by one.
            allFields = FDFGetFields("")
            formx = New AcroFields.Item

            Try

                ' When both kinds exist, the document scripts come first and the import scripts
                ' follow. They are added to the output as one JavaScript action. When only one
                ' kind exists, it is added on its own.
                If (HasDocJavaScripts() Or HasDocOnImportJavaScripts()) Then
                    Dim importScripts As String = ""
                    js = ""
                    ' FDFCheckCharReverse runs once on the combined text, and a single
                    ' document-level JavaScript action is then added through the stamper's writer.
                    ' The import scripts are fetched here with both flags False.
                    If (HasDocJavaScripts()) Then
                        js &= GetDocJavaScripts(True)
                        If (HasDocOnImportJavaScripts()) Then
                            js &= FDFGetImportJSActions(False, False)
                        End If
                        js = FDFCheckCharReverse(js)
                        Dim pdfWriter As PdfWriter = stamper.Writer
                        Dim pdfAction As PdfAction = PdfAction.JavaScript(js, pdfWriter)
                        pdfWriter.AddJavaScript(pdfAction)
                    Else
                        If (HasDocOnImportJavaScripts()) Then
                            ' In the import-only case the scripts are fetched with both flags
                            ' True, unlike in the combined case above.
                            importScripts = FDFGetImportJSActions(True, True)
                            importScripts = FDFCheckCharReverse(importScripts)

                            Dim pdfWriter As PdfWriter = stamper.Writer
                            Dim pdfAction As PdfAction = PdfAction.JavaScript(importScripts, pdfWriter)
                            pdfWriter.AddJavaScript(pdfAction)

                        End If
                    End If

                End If
            Catch ex As Exception
                ' A script failure is logged as stage 1, and field filling still runs.
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.Set_PDF_Fields_Merge", 1)
            End Try

            Try
                ' The Try encloses the whole loop, so an exception on one field stops all
                ' remaining fields, which are not retried.
                For Each thisField In allFields
                    formx = New AcroFields.Item
                    If Not thisField.FieldName Is Nothing Then
                        ' GetFieldItem returns Nothing for a name the form does not contain, so
                        ' that FDF field is passed over.
                        formx = fields.GetFieldItem(thisField.FieldName)
                        If Not formx Is Nothing Then
                            If Not thisField.FieldName Is Nothing Then
                                If Not thisField.FieldValue Is Nothing Then
                                    ' FieldValue is passed to SetListOption as the export values
                                    ' and DisplayName as the display texts. With no DisplayValue,
                                    ' the list is replaced only when both arrays have equal
                                    ' length, e.g. FieldValue {"A","B"} with DisplayName
                                    ' {"Alpha","Beta"}. In this branch no value is selected.
                                    If (Not thisField.FieldValue Is Nothing) And (thisField.DisplayValue Is Nothing) And (Not thisField.DisplayName Is Nothing) Then
                                        If thisField.FieldValue.Length = thisField.DisplayName.Length Then
                                            fields.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                        End If
                                    ElseIf Not thisField.DisplayValue Is Nothing And Not thisField.DisplayName Is Nothing Then
                                        ' This path needs DisplayName and DisplayValue of equal
                                        ' length. When their lengths differ, only the value is set
                                        ' further down.
                                        If (thisField.DisplayName.Length = thisField.DisplayValue.Length) Then
                                            ' The option list is rebuilt only for combo or list
                                            ' fields whose value and display-name arrays match in
                                            ' length. Example: FieldValue {"1","2"} and
                                            ' DisplayName {"One","Two"} on a combo give options
                                            ' 1/One and 2/Two, and the selection becomes "1". The
                                            ' field always takes FieldValue(0), so an empty
                                            ' FieldValue throws here and ends the loop.
                                            If ((fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO _
                                    Or (fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST))) _
                                        And (thisField.FieldValue.Length = thisField.DisplayName.Length) And (thisField.FieldValue.Length >= 1) Then
                                                fields.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                            End If
                                            fields.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                        ElseIf Not thisField.FieldValue Is Nothing Then
                                            ' A single value is set directly. With several values,
                                            ' the field takes the first one, and for combo or list
                                            ' fields with matching display names the option list
                                            ' is replaced first.
                                            If (thisField.FieldValue.Length = 1) Then
                                                fields.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0) & ""))
                                            ElseIf thisField.FieldValue.Length > 0 Then
                                                If ((fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO _
                                      Or (fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST))) _
                                          And (thisField.FieldValue.Length = thisField.DisplayName.Length) And (thisField.FieldValue.Length >= 1) Then
                                                    fields.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                                End If
                                                fields.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                            End If
                                        End If
                                    ElseIf Not thisField.FieldValue Is Nothing And thisField.DisplayValue Is Nothing And Not thisField.DisplayName Is Nothing Then
                                        If thisField.FieldValue.Length = thisField.DisplayValue.Length Then
                                            If ((fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO _
                                  Or (fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST))) _
                                    And (thisField.FieldValue.Length = thisField.DisplayName.Length) And (thisField.FieldValue.Length >= 1) Then
                                                fields.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                            End If
                                            fields.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                        End If
                                    Else
                                        ' DisplayName is Nothing whenever this Else is reached, so
                                        ' the field simply takes its first value.
                                        If Not thisField.FieldValue Is Nothing Then
                                            If thisField.FieldValue.Length = 1 Then
                                                fields.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0) & ""))
                                            ElseIf thisField.FieldValue.Length > 0 Then
                                                If ((fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO _
                                  Or (fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST))) _
                                    AndAlso Not thisField.DisplayName Is Nothing AndAlso (thisField.FieldValue.Length = thisField.DisplayName.Length) And (thisField.FieldValue.Length >= 1) Then
                                                    fields.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                                End If
                                                fields.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                            End If
                                        End If
                                    End If
                                Else
                                    ' This is reached when the FDF field has no FieldValue array.
                                    If Not thisField.DisplayValue Is Nothing And Not thisField.DisplayName Is Nothing Then
                                        If Not thisField.FieldValue Is Nothing AndAlso (thisField.DisplayName.Length = thisField.DisplayValue.Length) Then
                                            If ((fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO _
                                    Or (fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST))) _
                                And (thisField.FieldValue.Length = thisField.DisplayName.Length) And (thisField.FieldValue.Length >= 1) Then
                                                fields.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                            End If
                                            fields.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                        Else
                                            If Not thisField.FieldValue Is Nothing Then
                                                If thisField.FieldValue.Length = 1 Then
                                                    fields.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0) & ""))
                                                ElseIf thisField.FieldValue.Length > 0 Then
                                                    If ((fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_COMBO _
                                      Or (fields.GetFieldType(thisField.FieldName) = AcroFields.FIELD_TYPE_LIST))) _
                                        And (thisField.FieldValue.Length = thisField.DisplayName.Length) And (thisField.FieldValue.Length >= 1) Then
                                                        fields.SetListOption(thisField.FieldName & "", FDFCheckCharReverse2(thisField.FieldValue), FDFCheckCharReverse2(thisField.DisplayName))
                                                    End If
                                                    fields.SetField(thisField.FieldName & "", FDFCheckCharReverse(thisField.FieldValue(0)))
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Field errors are logged as stage 2, and the submit URL stage still runs.
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.Set_PDF_Fields_Merge", 2)
            End Try
            Try
                ' Submit button URLs are updated last, after all values are set, using both the
                ' stamper and the original reader.
                PDF_iTextSharp_SetSubmitButtonURLs(stamper, reader)
            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.Set_PDF_Fields_Merge", 3)
            End Try
        Catch ex As Exception
            ' Stage 4 catches failures outside the inner blocks, such as reading the stamper's
            ' AcroFields, casting _FDF(0) or building the field list.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.Set_PDF_Fields_Merge", 4)
        End Try
    End Sub
    '///////////////////////////////////////////////////////////////////////////

    '////////////////////////////////////////////////////////////////////////////
    '//	The PDFMergeFDF2Buf() function takes an FDF document stored in a buffer
    '//	and a PDF form and merges the FDF data into the PDF file, returning the
    '//	result (a completed PDF file with the form field values filled out) in RAM.
    '//	NOTE: This does NOT modify the incoming FDF document.
    Function PDFMergeFDF2Buf(ByVal PDFForm() As Byte, Optional ByVal Flatten As Boolean = False, _
    Optional ByVal ownerPassword As String = "") As Byte()
        Dim ReaderOwner As PdfReader
        Dim pdfStamper As PdfStamper
        Dim PDFStream As System.IO.MemoryStream
        '// make sure we have a path to the form in case we loaded bytes instead of a file
        If (PDFForm.Length = 0) Then Return Nothing
        ' Only an empty array returns Nothing early. The form is always read from PDFForm, and the
        ' fields come from this instance.
        If String_IsNullOrEmpty(ownerPassword) Then
            ReaderOwner = New PdfReader(PDFForm)
        Else
            ReaderOwner = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If
        PDFStream = New MemoryStream
        Try
            If Not (ReaderOwner Is Nothing) Then
                If RemoveUsageRights Then ReaderOwner.RemoveUsageRights()
            End If
            pdfStamper = New PdfStamper(ReaderOwner, PDFStream)
            ' Set_PDF_Fields_Merge logs its own failures and never throws, so Close still runs
            ' even when some fields were not set.
            Set_PDF_Fields_Merge(ReaderOwner, pdfStamper)

            pdfStamper.FormFlattening = Flatten
            pdfStamper.Writer.CloseStream = False
            pdfStamper.Close()
            If Not PDFStream Is Nothing Then
                Dim b() As Byte = GetUsedBytesOnly(PDFStream)
                PDFData = b
                Return b
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing
        End Try
    End Function

    Function PDFMergeFDF2Buf(ByVal PDFForm() As Byte, ByVal OpenPassword As String, _
                ByVal ModificationPassword As String, ByVal Permissions As Int32, _
                Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = FDFDoc_Class.EncryptionStrength.STRENGTH128BITS, _
                Optional ByVal ownerPassword As String = "") As Byte()

        '// first open the PDF form to get its default values
        Dim ReaderOwner As PdfReader
        Dim pdfStamper As PdfStamper
        Dim PDFStream As System.IO.MemoryStream

        '// make sure we have a path to the form in case we loaded bytes instead of a file
        If (PDFForm.Length = 0) Then Return Nothing
        ' ownerPassword opens the input form. It is separate from OpenPassword and
        ' ModificationPassword, which protect the output.
        If String_IsNullOrEmpty(ownerPassword) Then
            ReaderOwner = New PdfReader(PDFForm)
        Else
            ReaderOwner = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        PDFStream = New MemoryStream
        Try
            If Not (ReaderOwner Is Nothing) Then
                If RemoveUsageRights Then ReaderOwner.RemoveUsageRights()
            End If
            pdfStamper = New PdfStamper(ReaderOwner, PDFStream)
            ' Encryption is configured before merging, as in the other encrypting overloads.
            ' Permissions is passed to iTextSharp unchanged.
            pdfStamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
            Set_PDF_Fields_Merge(ReaderOwner, pdfStamper)
            pdfStamper.FormFlattening = Flatten
            pdfStamper.Writer.CloseStream = False
            pdfStamper.Close()
            If Not PDFStream Is Nothing Then
                Dim b() As Byte = GetUsedBytesOnly(PDFStream)
                PDFData = b
                Return b
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing
        End Try
    End Function

    '////////////////////////////////////////////////////////////////////////////
    '//	The PDFMergeFDF2Buf() function takes an FDF document stored in a buffer
    '//	and a PDF form and merges the FDF data into the PDF file, returning the
    '//	result (a completed PDF file with the form field values filled out) in RAM.
    '//	NOTE: This does NOT modify the incoming FDF document.
    Public Function PDFMergeFDF2Buf(ByVal FDFDocument As FDFDoc_Class, Optional ByVal PDFFormPath As String = "", _
    Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()
        ' The path comes from PDFFormPath and falls back to FDFDocument.FDFGetFile rather than to
        ' this instance's stored file name. When both are empty, Nothing is returned.
        Dim PDFFormName As String = PDFFormPath & ""
        Dim ReaderOwner As PdfReader
        Dim pdfStamper As PdfStamper
        Dim PDFStream As System.IO.MemoryStream
        '// make sure we have a path to the form in case we loaded bytes instead of a file
        If (PDFFormName = "") Then
            If (FDFDocument.FDFGetFile = "") Then
                Return Nothing
            Else
                PDFFormName = FDFDocument.FDFGetFile & ""
            End If
        End If
        If String_IsNullOrEmpty(ownerPassword) Then
            ReaderOwner = New PdfReader(PDFFormName)
        Else
            ReaderOwner = New PdfReader(PDFFormName, DefaultEncoding.GetBytes(ownerPassword))
        End If
        PDFStream = New MemoryStream
        Try
            If Not (ReaderOwner Is Nothing) Then
                If RemoveUsageRights Then ReaderOwner.RemoveUsageRights()
            End If
            pdfStamper = New PdfStamper(ReaderOwner, PDFStream)
            ' Values come from FDFDocument, while the output bytes and the errors caught below
            ' stay with this instance.
            FDFDocument.Set_PDF_Fields_Merge(ReaderOwner, pdfStamper)

            pdfStamper.FormFlattening = Flatten
            pdfStamper.Writer.CloseStream = False
            pdfStamper.Close()
            If Not PDFStream Is Nothing Then
                Dim b() As Byte = GetUsedBytesOnly(PDFStream)
                PDFData = b
                Return b
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing
        End Try
    End Function

    Private Function Change_SubmitButtonURL(ByVal pdfStamper As PdfStamper, ByVal pdfReader As PdfReader, _
                                         ByVal fdfReader As FdfReader, ByVal fieldname As String, ByVal submitURL As String) _
                                         As PdfStamper
        ' Finds the named field's widget, follows its /AA additional-actions entry to the /D
        ' (mouse-down) action, and replaces that action's /F entry with submitURL. Any exception,
        ' such as a missing entry or an object of an unexpected type, is swallowed by the empty
        ' Catch, and the same stamper is returned either way.
        Dim fields As iTextSharp.text.pdf.AcroFields = pdfStamper.AcroFields
        Dim hFields As IDictionary(Of String, AcroFields.Item) = fields.Fields
        Try
            If (Not fields.Fields(fieldname) Is Nothing) Then
                Dim field As iTextSharp.text.pdf.AcroFields.Item
                field = hFields(fieldname)
                '// for buttons, widget_refs only *has* one even if it is an array...
                Dim indirectReference As PRIndirectReference
                ' Only the first widget is examined. Its object number is used to fetch the widget
                ' dictionary from the reader, not from the stamper.
                indirectReference = CType(field.widget_refs(0), PRIndirectReference)
                Dim refNumb As Integer = indirectReference.Number
                Dim pRef As PdfDictionary
                pRef = CType(pdfReader.GetPdfObject(refNumb), PdfDictionary)
                Dim dic As PdfDictionary
                ' /AA holds the widget's additional actions; when it is absent, nothing is
                ' changed.
                dic = CType(pRef.Get(PdfName.AA), PdfDictionary)
                If Not (dic Is Nothing) Then
                    Dim d As PdfIndirectReference
                    ' The /D entry must be an indirect reference; a direct dictionary makes this
                    ' cast throw, and the URL is left as it was.
                    d = CType(dic.Get(PdfName.D), PdfIndirectReference)

                    Dim refNumb2 As Integer = d.Number
                    Dim pRef2 As PdfDictionary
                    pRef2 = CType(pdfReader.GetPdfObject(refNumb2), PdfDictionary)
                    Dim dic2 As PdfDictionary

                    ' The cast requires /F to be a dictionary, e.g. a file specification such as
                    ' << /FS /URL /F (old) >>. If /F is a plain string, the cast throws and
                    ' nothing changes. Otherwise the Put below replaces the whole /F entry with a
                    ' PdfString of submitURL.
                    dic2 = CType(pRef2.Get(PdfName.F), PdfDictionary)
                    '// so here we presumably get the dictionary entry for the dingus
                    dic2.Put(PdfName.F, New PdfString(submitURL))
                End If
            End If
        Catch ex As Exception

        End Try
        ' The stamper is returned whether or not the change was made, so the caller cannot tell
        ' from the result which happened.
        Return pdfStamper
    End Function

End Class
