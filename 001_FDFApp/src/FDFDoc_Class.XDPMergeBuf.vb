' Builds XDP subform markup from the class's FDF pages and fills PDF forms with the class's XFA
' data, returning the filled PDF as bytes. The two private writers walk the pages and pick those
' whose slash-separated FormLevel fits a requested level. They emit each picked page's fields as
' XML elements, with images as base64 content, and append nested subforms through
' WriteXDPSubforms. The WrittenXDP flags on the _FDF pages are shared state that keeps a page from
' being emitted twice. Each PDFMergeXDP2Buf overload saves the class as an XDP string, extracts
' its XFA data element, and stamps it into the form with an iTextSharp PdfStamper, which either
' merges it into AcroForm fields or replaces the XFA. Failures are recorded in _FDFErrors, and the
' writers then return "" while the merge overloads return Nothing.
Imports System.IO
Imports System.Xml
Imports iTextSharp.text.pdf

Partial Public Class FDFDoc_Class
    Implements IDisposable

    ''' <summary>
    ''' Walks _FDF and collects XML for every unwritten page whose level is formLevel or lies
    ''' beneath it. Each such page is marked as written. The concatenated markup is returned, or ""
    ''' after any error.
    ''' </summary>
    Private Function WriteXDPSubforms_3D_Works_Good(ByVal formLevel As String) As String
        ' Position of the current page inside _FDF. It starts at 0 and is raised once per page at
        ' the end of the loop, so _FDF(PageIndexCounter) is the same page as the loop variable.
        Dim PageIndexCounter As Integer
        Dim XDPSubForm As String = ""
        ' Counts pages whose level matched. It is used only to build a default name of the form
        ' "subform" & PageIndex + 1.
        Dim PageIndex As Integer = 0
        Try
            For Each page As FDFDocument In _FDF

                ' Runs for every page, including pages that are skipped later, so each page has a
                ' tag name before any level test.
                If String_IsNullOrEmpty(page.FormName & "") Then page.FormName = "subform1"

                If formLevel = page.FormLevel And PageIndexCounter = -100 Then
                    If Not _FDF(PageIndexCounter).WrittenXDP Then
                        _FDF(PageIndexCounter).WrittenXDP = True

                        If Not page.struc_FDFFields Is Nothing Then
                            If String_IsNullOrEmpty(page.FormName & "") Then page.FormName = "subform" & PageIndex + 1
                            If String_IsNullOrEmpty(page.FormLevel & "") Then page.FormLevel = page.FormName & ""
                            If Not _FDF(PageIndexCounter).WrittenXDP Then
                                _FDF(PageIndexCounter).WrittenXDP = True
                                If Not formLevel.ToLower = page.FormLevel.ToLower Then
                                    XDPSubForm = XDPSubForm & "<" & page.FormName & ">"
                                End If

                                Try
                                    For Each fld As FDFField In page.struc_FDFFields
                                        If Not fld.FieldName Is Nothing Then
                                            If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                                If Not fld.ImageBase64 Is Nothing Then
                                                    XDPSubForm = XDPSubForm & "<" & fld.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                    XDPSubForm = XDPSubForm & fld.ImageBase64
                                                    XDPSubForm = XDPSubForm & "</" & fld.FieldName & ">"
                                                End If
                                            Else
                                                If fld.FieldValue.Length > 0 Then
                                                    If String_IsNullOrEmpty(fld.FieldValue(0).ToString) Then
                                                        XDPSubForm = XDPSubForm & "<" & fld.FieldName & ">" & "</" & fld.FieldName & ">"
                                                    Else
                                                        XDPSubForm = XDPSubForm & "<" & fld.FieldName & ">" & XDPCheckChar(fld.FieldValue(0)) & "</" & fld.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                                If Not fld.ImageBase64 Is Nothing AndAlso Not fld.FieldName Is Nothing Then
                                                    XDPSubForm = XDPSubForm & "<" & fld.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                    XDPSubForm = XDPSubForm & fld.ImageBase64
                                                    XDPSubForm = XDPSubForm & "</" & fld.FieldName & ">"
                                                End If
                                            End If
                                        End If
                                    Next
                                    XDPSubForm = XDPSubForm & WriteXDPSubforms(page.FormLevel)
                                Catch ex As Exception
                                    Throw New Exception(ex.Message, ex)
                                Finally
                                    If Not formLevel.ToLower = page.FormLevel.ToLower Then
                                        XDPSubForm = XDPSubForm & "</" & page.FormName & ">"
                                    End If
                                End Try

                            End If
                        End If
                        PageIndex += 1
                    End If
                Else
                    ' Only pages with a non-empty level whose own WrittenXDP is still False go on
                    ' to the level test.
                    If (Not String_IsNullOrEmpty(page.FormLevel & "") And page.FormLevel <> "" And page.WrittenXDP = False) Then
                        Dim values() As String = formLevel.Split("/")
                        ' This accepts any page whose level equals formLevel or starts with it
                        ' followed by "/", case-sensitively, at the same depth or deeper. For formLevel
                        ' "root/form1", both "root/form1" and "root/form1/sub1/inner" pass.
                        If (page.FormLevel = formLevel Or page.FormLevel.StartsWith(formLevel & "/", StringComparison.Ordinal)) And page.FormLevel.Split("/").Length >= formLevel.Split("/").Length Then
                            ' A matching page with no field list writes nothing, yet it still
                            ' counts in PageIndex at the end of this block.
                            If Not page.struc_FDFFields Is Nothing Then
                                If String_IsNullOrEmpty(page.FormName & "") Then page.FormName = "subform" & PageIndex + 1
                                If String_IsNullOrEmpty(page.FormLevel & "") Then page.FormLevel = page.FormName & ""
                                ' The written flag is checked again through _FDF at the counter's
                                ' position.
                                If Not _FDF(PageIndexCounter).WrittenXDP Then
                                    ' The flag is set before any output and before the nested call
                                    ' below. Any later pass over _FDF that tests the flag
                                    ' therefore skips this page, including a pass started from
                                    ' that call.
                                    _FDF(PageIndexCounter).WrittenXDP = True
                                    ' A page at exactly formLevel gets no wrapper, so its fields
                                    ' land directly inside the caller's current element.
                                    ' Comparison here ignores case. With formLevel "root/form1", a
                                    ' page at "root/form1" writes its fields bare, while a page at
                                    ' "root/form1/sub1" named "sub1" is wrapped in <sub1>…</sub1>.
                                    ' The tag is the FormName, not the last level segment.
                                    If Not formLevel.ToLower = page.FormLevel.ToLower Then
                                        XDPSubForm = XDPSubForm & "<" & page.FormName & ">"
                                    End If

                                    Try
                                        For Each fld As FDFField In page.struc_FDFFields
                                            If Not fld.FieldName Is Nothing Then
                                                ' Image fields become one element carrying the MIME
                                                ' type and the base64 data as its text.
                                                If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                                    If Not fld.ImageBase64 Is Nothing Then
                                                        ' The MIME type is FieldValue(0), or "image/jpg"
                                                        ' when that is empty. For FieldValue(0) =
                                                        ' "image/png" the result is <logo
                                                        ' xfa:contentType="image/png"
                                                        ' href="">…base64…</logo>. IIf evaluates both
                                                        ' arguments, so FieldValue(0) is read in either
                                                        ' case.
                                                        XDPSubForm = XDPSubForm & "<" & fld.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                        XDPSubForm = XDPSubForm & fld.ImageBase64
                                                        XDPSubForm = XDPSubForm & "</" & fld.FieldName & ">"
                                                    End If
                                                Else
                                                    ' A field with an empty value array writes no
                                                    ' element at all. Only the first value is ever
                                                    ' written, and any further values are dropped.
                                                    If fld.FieldValue.Length > 0 Then
                                                        ' An empty first value still yields an empty
                                                        ' element, so the field stays present in the data.
                                                        If String_IsNullOrEmpty(fld.FieldValue(0).ToString) Then
                                                            XDPSubForm = XDPSubForm & "<" & fld.FieldName & ">" & "</" & fld.FieldName & ">"
                                                        Else
                                                            ' Non-empty values pass through XDPCheckChar before
                                                            ' they are placed between the tags.
                                                            XDPSubForm = XDPSubForm & "<" & fld.FieldName & ">" & XDPCheckChar(fld.FieldValue(0)) & "</" & fld.FieldName & ">"
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                                    If Not fld.ImageBase64 Is Nothing AndAlso Not fld.FieldName Is Nothing Then
                                                        XDPSubForm = XDPSubForm & "<" & fld.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                        XDPSubForm = XDPSubForm & fld.ImageBase64
                                                        XDPSubForm = XDPSubForm & "</" & fld.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' Output from WriteXDPSubforms for this page's own level
                                        ' is appended before the closing tag, which nests any
                                        ' deeper subforms inside this page's element.
                                        XDPSubForm = XDPSubForm & WriteXDPSubforms(page.FormLevel)
                                    Catch ex As Exception
                                        ' The exception is rethrown with the same message, keeping
                                        ' the original as its inner exception. The outer Catch
                                        ' then logs it and discards all markup built so far.
                                        Throw New Exception(ex.Message, ex)
                                    Finally
                                        If Not formLevel.ToLower = page.FormLevel.ToLower Then
                                            XDPSubForm = XDPSubForm & "</" & page.FormName & ">"
                                        End If
                                    End Try

                                End If
                            End If
                            ' Counts every level match, whether or not the page had fields or had
                            ' already been flagged in _FDF.
                            PageIndex += 1
                        End If
                    End If
                End If
                ' Advanced for every page, matched or not, which keeps the counter aligned with
                ' the page's position in _FDF.
                PageIndexCounter += 1
            Next

            ' Appending "" guarantees a String is returned, never Nothing.
            Return XDPSubForm & ""

        Catch ex As Exception
            ' Any failure is logged as an internal error under the name "FDFApp.WriteTemplates".
            ' The caller receives "", which looks the same as "no matching pages" unless it checks
            ' the error list.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteTemplates", 1)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Walks the given pages and emits only the direct children of formLevel, each wrapped in its
    ''' own element with its fields and nested subforms. Pages at level "root" and pages already
    ''' written are never picked. Returns the markup, or "" after any error.
    ''' </summary>
    Private Function WriteXDPSubforms_Good(ByVal FDFDocs() As FDFDocument, ByVal formLevel As String) As String
        ' The index of the page within FDFDocs is also used to reach _FDF. FDFDocs must therefore
        ' list pages in the same order as _FDF.
        Dim PageIndexCounter As Integer = 0
        Dim XDPSubForm As String = ""
        Dim PageIndex As Integer = 0
        Try
            For Each page As FDFDocument In FDFDocs
                ' Every page gets a tag name before any test, including pages that are skipped
                ' later.
                If String_IsNullOrEmpty(page.FormName & "") Then page.FormName = "subform1"

                Dim values() As String = formLevel.Split("/")

                ' The exact, case-sensitive level "root" is excluded, as is any page whose own
                ' WrittenXDP is already True.
                If (Not String_IsNullOrEmpty(page.FormLevel & "") And (page.FormLevel & "") <> "root" And page.WrittenXDP = False) Then
                    ' Only direct children pass: the page level must start with formLevel and "/" and have
                    ' exactly one more "/" segment. For formLevel "root/form1" (2 segments),
                    ' "root/form1/sub1" (3) matches, while "root/form1/sub1/inner" (4) is left for
                    ' the nested call at that page's level.
                    If page.FormLevel.StartsWith(formLevel & "/", StringComparison.Ordinal) And page.FormLevel.Split("/").Length = formLevel.Split("/").Length + 1 Then
                        ' A matching page with no field list writes nothing, but it is still
                        ' counted in PageIndex below.
                        If Not page.struc_FDFFields Is Nothing Then

                            If String_IsNullOrEmpty(page.FormName & "") Then page.FormName = "subform" & PageIndex + 1
                            If String_IsNullOrEmpty(page.FormLevel & "") Then page.FormLevel = page.FormName & ""

                            ' The written flag is read from _FDF at the same index as this page in
                            ' FDFDocs, rather than from the loop variable.
                            If Not _FDF(PageIndexCounter).WrittenXDP Then
                                ' A match always sits one level deeper than formLevel, so unlike
                                ' the writer above, every emitted page is wrapped in an element
                                ' named by its FormName.
                                XDPSubForm = XDPSubForm & "<" & page.FormName & ">"

                                Try
                                    For Each fld As FDFField In page.struc_FDFFields
                                        If Not fld.FieldName Is Nothing Then
                                            If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                                If Not fld.ImageBase64 Is Nothing Then
                                                    ' The same image rule applies here: FieldValue(0)
                                                    ' supplies the MIME type, defaulting to "image/jpg".
                                                    ' That value is read even when it is empty.
                                                    XDPSubForm = XDPSubForm & "<" & fld.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                    XDPSubForm = XDPSubForm & fld.ImageBase64
                                                    XDPSubForm = XDPSubForm & "</" & fld.FieldName & ">"
                                                End If
                                            Else
                                                ' Fields with no values produce no element.
                                                ' Otherwise only the first value is written, either
                                                ' empty or escaped through XDPCheckChar.
                                                If fld.FieldValue.Length > 0 Then
                                                    If String_IsNullOrEmpty(fld.FieldValue(0).ToString) Then
                                                        XDPSubForm = XDPSubForm & "<" & fld.FieldName & ">" & "</" & fld.FieldName & ">"
                                                    Else
                                                        XDPSubForm = XDPSubForm & "<" & fld.FieldName & ">" & XDPCheckChar(fld.FieldValue(0)) & "</" & fld.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                                If Not fld.ImageBase64 Is Nothing AndAlso Not fld.FieldName Is Nothing Then
                                                    XDPSubForm = XDPSubForm & "<" & fld.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                    XDPSubForm = XDPSubForm & fld.ImageBase64
                                                    XDPSubForm = XDPSubForm & "</" & fld.FieldName & ">"
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' The nested subforms for this page's level are placed inside
                                    ' its element before it is closed.
                                    XDPSubForm = XDPSubForm & WriteXDPSubforms(page.FormLevel)
                                Catch ex As Exception
                                    ' The exception is rethrown with its message and the original
                                    ' as inner exception. The outer Catch turns the whole result
                                    ' into "".
                                    Throw New Exception(ex.Message, ex)
                                Finally
                                    XDPSubForm = XDPSubForm & "</" & page.FormName & ">"
                                End Try

                                ' The flag is set only after the element and its nested content
                                ' are complete. Because the Catch rethrows, a failed page is never
                                ' flagged.
                                _FDF(PageIndexCounter).WrittenXDP = True

                            End If
                        End If
                        ' Counts matched pages, which supply numbers for default names.
                        PageIndex += 1
                    End If


                End If
                ' Advanced once per page so the index stays aligned with both FDFDocs and _FDF.
                PageIndexCounter += 1
            Next

            Return XDPSubForm & ""

        Catch ex As Exception
            ' Errors are logged under "FDFApp.WriteTemplates" as an internal error, and "" is
            ' returned.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteTemplates", 1)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Fills a form read from a path, encrypts the output, and returns the PDF bytes.
    ''' EncryptionStrength defaults to 128-bit, and the usage-rights choice comes from the class
    ''' member RemoveUsageRights, since this overload has no such parameter.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False,
                                   Optional ByVal EncryptionStrength As EncryptionStrength = FDFDoc_Class.EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Byte()
        'Description: Merges FDF data with a PDF form and return the PDF form as a byte array
        '             Optionally the resulting field can be flattened. FDF file must contain XFA data
        'Scope: Public
        'Output: Form-filled PDF

        Dim PDFForm As String = PDFFormPath & ""
        Dim mstream As MemoryStream
        Dim reader As PdfReader
        Dim xdpRoot As XmlElement
        Dim stamper As PdfStamper
        Dim fields As AcroFields
        Dim xfa As XfaForm
        Dim byteArray As Byte()

        ' An empty path falls back to FDFGetFile. When both are empty the method returns Nothing
        ' without logging an error.
        If PDFForm = "" Then
            If FDFGetFile = "" Then
                Return Nothing
            Else
                PDFForm = FDFGetFile & ""
            End If
        End If

        ' A non-empty owner password is turned into bytes with DefaultEncoding. The reader is
        ' opened before the Try, so a missing file or a wrong password is raised to the caller and
        ' is not logged.
        If String_IsNullOrEmpty(ownerPassword) Then
            reader = New PdfReader(PDFForm)
        Else
            reader = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If
        mstream = New MemoryStream
        Try
            If Not reader Is Nothing Then
                ' Usage rights are removed from the source before stamping, and only when the
                ' class member asks for it.
                If RemoveUsageRights Then
                    reader.RemoveUsageRights()
                End If
            End If

            ' The data comes from this object itself: it is saved as an XDP string without writing
            ' a file, and getXFADataElement extracts the XFA data element.
            xdpRoot = getXFADataElement(FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False))

            ' Without a data element the method returns Nothing before any stamper is created, and
            ' no error is logged.
            If xdpRoot Is Nothing Then
                Return Nothing
            End If
            ' The stamper writes into the memory stream. The finished document exists only after
            ' Close.
            stamper = New PdfStamper(reader, mstream)
            ' Encryption is configured before the merge and before Close, because the output is
            ' produced when the stamper closes.
            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
            ' A form with AcroForm fields has the XML merged into those fields. A form without any
            ' has its XFA replaced by the serialized data through SetXfa.
            If stamper.AcroFields.Fields.Count <> 0 Then
                fields = stamper.AcroFields
                fields.MergeXfaData(xdpRoot)
            Else
                xfa = New XfaForm(stamper.Reader)
                xfa.Changed = True
                XfaForm.SetXfa(XfaForm.SerializeDoc(xdpRoot), stamper.Reader, stamper.Writer)
            End If
            ' Flattening has to be set before Close, because it is applied while the stamper
            ' writes the output.
            stamper.FormFlattening = Flatten
            ' Keeps mstream open after Close so the finished bytes can still be read from it.
            stamper.Writer.CloseStream = False
            stamper.Close()

            If Not mstream Is Nothing Then
                ' The result is stored in PDFData as well as returned, so both refer to the same
                ' array.
                byteArray = GetUsedBytesOnly(mstream)
                PDFData = byteArray
                Return byteArray
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Every failure inside the Try is logged as a file-system error, whatever its cause,
            ' and Nothing is returned.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Fills a form given as bytes, without encryption, and returns the PDF bytes. Here
    ''' RemoveUsageRights is a parameter that shadows the class member, and it defaults to False.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal PDFForm As Byte(), Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "", Optional ByVal RemoveUsageRights As Boolean = False) As Byte()
        'Description: Merges FDF data with a PDF form and return the PDF form as a byte array
        '             Optionally the resulting field can be flattened. FDF file must contain XFA data
        'Scope: Public
        'Output: Form-filled PDF

        Dim mstream As MemoryStream
        Dim reader As PdfReader
        Dim xdpRoot As XmlElement
        Dim stamper As PdfStamper
        Dim fields As AcroFields
        Dim xfa As XfaForm
        Dim byteArray As Byte()

        ' The reader is built before the Try, so an unreadable byte array or a wrong owner
        ' password raises to the caller.
        If String_IsNullOrEmpty(ownerPassword) Then
            reader = New PdfReader(PDFForm)
        Else
            reader = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If
        mstream = New MemoryStream
        Try
            If Not reader Is Nothing Then
                ' This test reads the parameter, not the class member used by the other overloads.
                If RemoveUsageRights Then
                    reader.RemoveUsageRights()
                End If
            End If

            ' The class contents are saved as XDP, and the XFA data element is extracted from that
            ' XDP string.
            xdpRoot = getXFADataElement(FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False))

            If xdpRoot Is Nothing Then
                Return Nothing
            End If
            stamper = New PdfStamper(reader, mstream)
            ' The choice is the same: merge into existing AcroForm fields, or replace the XFA
            ' packet when there are none.
            If stamper.AcroFields.Fields.Count <> 0 Then
                fields = stamper.AcroFields
                fields.MergeXfaData(xdpRoot)
            Else
                xfa = New XfaForm(stamper.Reader)
                xfa.Changed = True
                XfaForm.SetXfa(XfaForm.SerializeDoc(xdpRoot), stamper.Reader, stamper.Writer)
            End If
            stamper.FormFlattening = Flatten
            ' The stream stays open after Close so its bytes can be collected.
            stamper.Writer.CloseStream = False
            stamper.Close()
            If Not mstream Is Nothing Then
                byteArray = GetUsedBytesOnly(mstream)
                PDFData = byteArray
                Return byteArray
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Any failure in the Try is logged as a file-system error, and Nothing is returned.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills a form read from a path, without encryption, and returns the PDF bytes. Removing usage
    ''' rights depends on the class member.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal PDFForm As String, Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()
        'Description: Merges FDF data with a PDF form and return the PDF form as a byte array
        '             Optionally the resulting field can be flattened. FDF file must contain XFA data
        'Scope: Public
        'Output: Form-filled PDF
        Dim mstream As MemoryStream
        Dim reader As PdfReader
        Dim xdpRoot As XmlElement
        Dim stamper As PdfStamper
        Dim fields As AcroFields
        Dim xfa As XfaForm
        Dim byteArray As Byte()

        ' PDFForm is passed ByVal, so falling back to FDFGetFile does not change the caller's
        ' variable. With no path and no stored file the result is Nothing, and no error is logged.
        If PDFForm = "" Then
            If FDFGetFile = "" Then
                Return Nothing
            Else
                PDFForm = FDFGetFile & ""
            End If
        End If

        ' The reader is opened outside the Try, so file or password errors reach the caller
        ' instead of _FDFErrors.
        If String_IsNullOrEmpty(ownerPassword) Then
            reader = New PdfReader(PDFForm)
        Else
            reader = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If
        mstream = New MemoryStream
        Try
            If Not reader Is Nothing Then
                If RemoveUsageRights Then
                    reader.RemoveUsageRights()
                End If
            End If

            ' With no XFA data element, Nothing is returned before stamping starts.
            xdpRoot = getXFADataElement(FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False))

            If xdpRoot Is Nothing Then
                Return Nothing
            End If
            stamper = New PdfStamper(reader, mstream)
            If stamper.AcroFields.Fields.Count <> 0 Then
                fields = stamper.AcroFields
                fields.MergeXfaData(xdpRoot)
            Else
                xfa = New XfaForm(stamper.Reader)
                xfa.Changed = True
                XfaForm.SetXfa(XfaForm.SerializeDoc(xdpRoot), stamper.Reader, stamper.Writer)
            End If
            ' Flattening and keeping the stream open must both be set before Close, which writes
            ' the document.
            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False
            stamper.Close()
            If Not mstream Is Nothing Then
                byteArray = GetUsedBytesOnly(mstream)
                ' The output bytes also replace PDFData.
                PDFData = byteArray
                Return byteArray
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Failures are logged as file-system errors, and Nothing is returned.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fills a form given as bytes, encrypts the output, and returns the PDF bytes. Every setting
    ''' except the owner password must be supplied. Usage-rights removal follows the class member.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal PDFForm As Byte(), ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, ByVal Flatten As Boolean,
                                    ByVal EncryptionStrength As EncryptionStrength, Optional ByVal ownerPassword As String = "") As Byte()
        'Description: Merges FDF data with a PDF form and return the PDF form as a byte array
        '             Optionally the resulting field can be flattened. FDF file must contain XFA data
        'Scope: Public
        'Output: Form-filled PDF

        Dim mstream As MemoryStream
        Dim reader As PdfReader
        Dim xdpRoot As XmlElement
        Dim stamper As PdfStamper
        Dim fields As AcroFields
        Dim xfa As XfaForm
        Dim byteArray As Byte()

        ' The reader is created outside the Try, so a bad source or password propagates to the
        ' caller.
        If String_IsNullOrEmpty(ownerPassword) Then
            reader = New PdfReader(PDFForm)
        Else
            reader = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If
        mstream = New MemoryStream
        Try
            If Not reader Is Nothing Then
                If RemoveUsageRights Then
                    reader.RemoveUsageRights()
                End If
            End If

            ' The class contents are saved as XDP, and its data element is what gets merged.
            xdpRoot = getXFADataElement(FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False))

            If xdpRoot Is Nothing Then
                Return Nothing
            End If
            stamper = New PdfStamper(reader, mstream)
            ' Encryption is set before merging and before Close, so it applies to the written
            ' output.
            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
            If stamper.AcroFields.Fields.Count <> 0 Then
                fields = stamper.AcroFields
                fields.MergeXfaData(xdpRoot)
            Else
                xfa = New XfaForm(stamper.Reader)
                xfa.Changed = True
                XfaForm.SetXfa(XfaForm.SerializeDoc(xdpRoot), stamper.Reader, stamper.Writer)
            End If
            ' Flattening takes effect when Close writes the document.
            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False
            ' Close writes the finished PDF into mstream, which stays open because CloseStream was
            ' cleared.
            stamper.Close()

            If Not mstream Is Nothing Then
                byteArray = GetUsedBytesOnly(mstream)
                PDFData = byteArray
                Return byteArray
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Failures are logged as file-system errors, and Nothing is returned.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing
        End Try

    End Function
End Class
