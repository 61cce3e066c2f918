' Fills a PDF form with XDP data through iTextSharp and returns the result either as a byte array
' or as a MemoryStream rewound to the start. Each public overload opens a PdfReader from a path or
' stream, using an owner password when one is given, and may strip usage rights. It then asks
' getXFADataElement for the data element of some XDP text and stamps that element into the
' AcroForm fields or the XFA packet. Encryption and flattening are optional; the stamper is closed
' without closing the output stream, and the finished bytes are kept in PDFData. Errors raised
' inside the Try are logged to _FDFErrors and give Nothing, and two private helpers work on an
' already open stamper to rewrite submit URLs or add a closeDoc script.
Option Explicit On
#if USE_ITEXT_NET then
imports iTextSharp.text.pdf
imports iTextSharp.text.xml
imports iTextSharp.text
imports iTextSharp
#End If
Imports System.Xml
Imports System.Web
Imports Microsoft.VisualBasic


Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region " Local variables and classes"

    ' _FDF, _CurFDFDoc and _FDFErrors are declared in FDFDoc_Class.CoreTypes.vb.
    ' _CurFDFDoc must be a valid index into _FDF when submit URLs are set, since the action list
    ' is read from that entry.

#End Region
    '''''''''''''''''''''''''''
    '''' Use iText
    '''''''''''''''''''''''''''

#If USE_ITEXT_NET Then

    ''' <summary>
    ''' Path overload that also encrypts the output. The PdfReader is created before the Try, so a
    ''' missing or unreadable file or a wrong password throws to the caller instead of being logged
    ''' and returning Nothing.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal PDFForm As String, ByVal OpenPassword As String, _
                                    ByVal ModificationPassword As String, _
                           Optional ByVal Permissions As Integer = 0, _
                           Optional ByVal Flatten As Boolean = False, _
                           Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, _
                           Optional ByVal ownerPassword As String = "") As Byte()

        Dim Reader As PdfReader
        ' A null or empty owner password opens the file plainly; otherwise the password is turned
        ' into bytes with DefaultEncoding before being given to PdfReader.
        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PdfReader(PDFForm)
        Else
            Reader = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If
        ' Receives the stamped PDF. It stays usable after stamper.Close only because CloseStream
        ' is set to False further down.
        Dim outputStream As New IO.MemoryStream
        Dim stamper As PdfStamper


        Try
            If (Not Reader Is Nothing) Then
                ' With RemoveUsageRights set on this instance, usage-rights signatures are taken
                ' out of the source before stamping, since filling the form changes the document.
                If (Me.RemoveUsageRights) Then
                    Reader.RemoveUsageRights()
                End If
            End If

            Dim XDPElm As System.Xml.XmlElement
            ' Serializes this document's own field data as XDP text and extracts the element to
            ' merge. When no element comes back, the method returns Nothing before any stamper
            ' exists, and nothing is logged.
            XDPElm = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))

            If XDPElm Is Nothing Then Return Nothing

            stamper = New PdfStamper(Reader, outputStream)
            ' Encryption is set on the stamper before anything is written, so it applies to the
            ' file produced by Close. Permissions is the iText bit mask, and the default of 0 sets
            ' no permission bits.
            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            ' A form with AcroForm fields has the XFA data merged into those fields. A form
            ' without them is treated as pure XFA, and the serialized element is written straight
            ' into the reader's XFA packet through the stamper's writer.
            If (stamper.AcroFields.Fields.Count () <> 0) Then : Dim acroFields = stamper.AcroFields
                acroFields.MergeXfaData(XDPElm)
            Else
                Dim xfa = New XfaForm(stamper.Reader)
                xfa.Changed = (True)
                XfaForm.SetXfa(XfaForm.SerializeDoc(XDPElm), stamper.Reader, stamper.Writer)
            End If

            ' When Flatten is True the filled fields are turned into static page content, so the
            ' result can no longer be edited as a form.
            stamper.FormFlattening = Flatten

            ' Close writes the finished PDF. With CloseStream False the MemoryStream is left open,
            ' so its bytes can still be read below.
            stamper.Writer().CloseStream = False : stamper.Close()

            If (Not outputStream Is Nothing) Then
                ' The same bytes are stored in PDFData and returned, so this instance also keeps
                ' the last merged PDF.
                Dim pdfBytes As Byte() = GetUsedBytesOnly(outputStream)
                Me.PDFData = pdfBytes
                Return pdfBytes
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Any failure inside the Try, including a malformed form or XDP, is recorded as
            ' FDFErcFileSysErr under this method's name. Callers must test for Nothing and look at
            ' the error list.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Stream overload with no encryption. The form comes from a caller-owned stream, and the
    ''' output keeps whatever protection PdfStamper gives it by default.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal PDFForm As System.IO.Stream, _
                           Optional ByVal Flatten As Boolean = False, _
                           Optional ByVal ownerPassword As String = "") As Byte()

        ' Seekable streams are rewound, so a stream that was just written or read is taken from
        ' its start. A non-seekable stream is read from its current position.
        If PDFForm.CanSeek Then PDFForm.Position = 0

        Dim Reader As PdfReader

        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PdfReader(PDFForm)
        Else
            Reader = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If


        Dim outputStream As New IO.MemoryStream
        Dim stamper As PdfStamper

        Try
            If (Not Reader Is Nothing) Then
                If (Me.RemoveUsageRights) Then
                    Reader.RemoveUsageRights()
                End If
            End If


            Dim XDPElm As System.Xml.XmlElement
            ' Merges this instance's own data, serialized as XDP, just as the path overload does.
            XDPElm = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))

            If XDPElm Is Nothing Then Return Nothing


            stamper = New PdfStamper(Reader, outputStream)

            ' Chooses between the AcroForm merge and the direct XFA replacement in the same way as
            ' the path overload.
            If (stamper.AcroFields.Fields.Count() <> 0) Then : Dim acroFields = stamper.AcroFields
                acroFields.MergeXfaData(XDPElm)
            Else
                Dim xfa = New XfaForm(stamper.Reader)
                xfa.Changed = (True)
                XfaForm.SetXfa(XfaForm.SerializeDoc(XDPElm), stamper.Reader, stamper.Writer)
            End If

            stamper.FormFlattening = Flatten

            ' Close leaves the output MemoryStream open so GetUsedBytesOnly can still read it.
            stamper.Writer().CloseStream = False : stamper.Close()
            If (Not outputStream Is Nothing) Then
                Dim pdfBytes As Byte() = GetUsedBytesOnly(outputStream)
                Me.PDFData = pdfBytes
                Return pdfBytes
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing

        End Try
    End Function



    ''' <summary>
    ''' Stream overload with encryption. Permissions has no default here, unlike the path overload.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal PDFForm As System.IO.Stream, _
                           ByVal OpenPassword As String, _
                           ByVal ModificationPassword As String, _
                           ByVal Permissions As Integer, _
                           Optional ByVal Flatten As Boolean = False, _
                           Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, _
                           Optional ByVal ownerPassword As String = "") As Byte()

        ' Rewinds the input when it can, so earlier reads of the same stream don't cut off the
        ' start of the PDF.
        If PDFForm.CanSeek Then PDFForm.Position = 0

        Dim Reader As PdfReader

        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PdfReader(PDFForm)
        Else
            Reader = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As New IO.MemoryStream
        Dim stamper As PdfStamper

        Try
            If (Not Reader Is Nothing) Then
                If (Me.RemoveUsageRights) Then
                    Reader.RemoveUsageRights()
                End If
            End If

            Dim XDPElm = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))

            If XDPElm Is Nothing Then Return Nothing

            stamper = New PdfStamper(Reader, outputStream)
            ' Encryption must come before the merge and before Close, so the saved file is written
            ' encrypted.
            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            If (stamper.AcroFields.Fields.Count () <> 0) Then : Dim acroFields = stamper.AcroFields
                acroFields.MergeXfaData(XDPElm)
            Else
                Dim xfa = New XfaForm(stamper.Reader)
                xfa.Changed = (True)
                XfaForm.SetXfa(XfaForm.SerializeDoc(XDPElm), stamper.Reader, stamper.Writer)
            End If

            stamper.FormFlattening = Flatten

            stamper.Writer().CloseStream = False : stamper.Close()
            If (Not outputStream Is Nothing) Then
                Dim pdfBytes As Byte() = GetUsedBytesOnly(outputStream)
                Me.PDFData = pdfBytes
                Return pdfBytes
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Same work as the overload above, but it takes the passwords and permissions before the
    ''' stream. This gives callers a second signature with its own parameter order.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal OpenPassword As String, _
                           ByVal ModificationPassword As String, _
                           ByVal Permissions As Integer, _
                           ByVal PDFForm As System.IO.Stream, _
                           Optional ByVal Flatten As Boolean = False, _
                           Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, _
                           Optional ByVal ownerPassword As String = "") As Byte()


        ' Rewinds seekable input so the whole PDF is read.
        If PDFForm.CanSeek Then PDFForm.Position = 0

        Dim Reader As PdfReader

        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PdfReader(PDFForm)
        Else
            Reader = New PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As New IO.MemoryStream
        Dim stamper As PdfStamper

        Try
            If (Not Reader Is Nothing) Then
                If (Me.RemoveUsageRights) Then
                    Reader.RemoveUsageRights()
                End If
            End If

            Dim XDPElm = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))

            If XDPElm Is Nothing Then Return Nothing

            stamper = New PdfStamper(Reader, outputStream)
            ' The caller's passwords and permissions are applied to the output; the owner password
            ' further up only opens the source.
            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            If (stamper.AcroFields.Fields.Count () <> 0) Then : Dim acroFields = stamper.AcroFields
                acroFields.MergeXfaData(XDPElm)
            Else
                Dim xfa = New XfaForm(stamper.Reader)
                xfa.Changed = (True)
                XfaForm.SetXfa(XfaForm.SerializeDoc(XDPElm), stamper.Reader, stamper.Writer)
            End If

            stamper.FormFlattening = Flatten

            stamper.Writer().CloseStream = False : stamper.Close()
            If (Not outputStream Is Nothing) Then
                Dim pdfBytes As Byte() = GetUsedBytesOnly(outputStream)
                Me.PDFData = pdfBytes
                Return pdfBytes
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Merges the data of another FDFDoc_Class instance into a form. If no path is given, the path
    ''' comes from that document's FDFGetFile, and when both are empty the method returns Nothing
    ''' before any file is opened.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal FDFDocument As FDFDoc_Class, _
                          Optional ByVal PDFFormPath As String = "", _
                          Optional ByVal Flatten As Boolean = False, _
                           Optional ByVal ownerPassword As String = "") As Byte()
        Dim myPDFFormPath As String = ""
        ' Concatenating an empty string turns a Nothing argument into "", so the empty check and
        ' PdfReader always receive a real string.
        myPDFFormPath = PDFFormPath & ""
        If myPDFFormPath = "" Then
            If FDFDocument.FDFGetFile() = "" Then
                Return Nothing
            Else
                myPDFFormPath = FDFDocument.FDFGetFile() & ""
            End If
        End If

        Dim Reader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PdfReader(myPDFFormPath)
        Else
            Reader = New PdfReader(myPDFFormPath, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As New IO.MemoryStream
        Dim stamper As PdfStamper

        Try
            If (Not Reader Is Nothing) Then
                If (Me.RemoveUsageRights) Then
                    Reader.RemoveUsageRights()
                End If
            End If


            Dim XDPElm As System.Xml.XmlElement
            ' The other document's XDP text is also kept in this instance's FDFData. The next line
            ' serializes it a second time to get the element to merge.
            Me.FDFData = FDFDocument.FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False)
            XDPElm = getXFADataElement(FDFDocument.FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False))

            If XDPElm Is Nothing Then Return Nothing


            stamper = New PdfStamper(Reader, outputStream)

            ' Chooses between the AcroForm merge and the direct XFA replacement in the same way as
            ' the other overloads.
            If (stamper.AcroFields.Fields.Count () <> 0) Then : Dim acroFields = stamper.AcroFields
                acroFields.MergeXfaData(XDPElm)
            Else
                Dim xfa = New XfaForm(stamper.Reader)
                xfa.Changed = (True)
                XfaForm.SetXfa(XfaForm.SerializeDoc(XDPElm), stamper.Reader, stamper.Writer)
            End If

            stamper.FormFlattening = Flatten


            ' Close leaves the output MemoryStream open so its bytes can still be read.
            stamper.Writer().CloseStream = False : stamper.Close()
            If (Not outputStream Is Nothing) Then
                Dim pdfBytes As Byte() = GetUsedBytesOnly(outputStream)
                Me.PDFData = pdfBytes
                Return pdfBytes
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Uses the action list of the current FDF entry (_FDF(_CurFDFDoc)) to point each Submit
    ''' action's button at its JavaScript_URL. It finds the named field's first widget and reads
    ''' that widget's dictionary from the reader. If the widget has no A action, it builds a
    ''' SubmitForm action and replaces the pushbutton; otherwise it writes the URL into the existing
    ''' action. A failure on one action is logged with code 1 and the loop goes on to the next
    ''' action; a failure outside the loop is logged with code 2.
    ''' </summary>
    Private Sub PDF_iTextSharp_SetSubmitButtonURLs(ByRef myPDFStamper As PdfStamper, _
                                                  ByRef myPDFReader As PdfReader)
        Dim i As Integer
        Dim kvps As IDictionary(Of String, AcroFields.Item)
        Try

            With Me
                ' A Nothing action list ends the method quietly, with no error logged.
                If Not ._FDF(._CurFDFDoc).struc_FDFActions Is Nothing Then
                    i = 0
                    For Each mystruc_FDFAction As FDFActions In ._FDF(._CurFDFDoc).struc_FDFActions
                        ' Only actions whose ActionType is Submit are handled; every other action
                        ' type is skipped.
                        If mystruc_FDFAction.ActionType = ActionTypes.Submit Then
                            'Allow SubmitForm to have a dynamic URL
                            Try
                                Dim mPRAStream As Pdf.PdfDictionary
                                Dim mPRIndirectReference As iTextSharp.text.pdf.PRIndirectReference
                                Dim mAcroFields As iTextSharp.text.pdf.AcroFields = myPDFStamper.AcroFields
                                kvps = mAcroFields.Fields
                                ' GetFieldItem gives Nothing for an unknown field name. The next
                                ' line then throws, the inner Catch logs the error, and the
                                ' remaining actions are still processed.
                                Dim mACFI As iTextSharp.text.pdf.AcroFields.Item = mAcroFields.GetFieldItem(mystruc_FDFAction.FieldName & "")
                                ' Only the first widget of the field is changed, so any other
                                ' widgets keep their old action.
                                mPRIndirectReference = mACFI.widget_refs(0)
                                Dim mPRDictionary As Pdf.PdfDictionary = myPDFReader.GetPdfObject(mPRIndirectReference.Number)
                                mPRAStream = mPRDictionary.GetAsDict(PdfName.A)
                                ' A widget without an A entry gets a new pushbutton built from the
                                ' field. That button carries a SubmitForm action to the URL,
                                ' passes no field list and uses the flag value as written, and
                                ' then replaces the original field.
                                If mPRAStream Is Nothing Then
                                    Dim myPushbuttonField As iTextSharp.text.pdf.PushbuttonField = mAcroFields.GetNewPushbuttonFromField(mystruc_FDFAction.FieldName)
                                    mPRAStream = PdfAction.CreateSubmitForm(mystruc_FDFAction.JavaScript_URL, Nothing, 2)
                                    Dim mPdfFormField As Pdf.PdfFormField = myPushbuttonField.Field
                                    mPdfFormField.Action = mPRAStream
                                    mAcroFields.ReplacePushbuttonField(mystruc_FDFAction.FieldName & "", mPdfFormField)
                                Else
                                    ' The existing action's F entry is cast to a dictionary, and
                                    ' the URL is stored as a PdfString under F inside it. If F is
                                    ' missing or is not a dictionary, the cast or the Put throws
                                    ' and the inner Catch logs it.
                                    Dim myPdfDictionary As Pdf.PdfDictionary = CType(mPRAStream.Get(PdfName.F), Pdf.PdfDictionary)
                                    myPdfDictionary.Put(Pdf.PdfName.F, New Pdf.PdfString(mystruc_FDFAction.JavaScript_URL & ""))
                                End If
                            Catch ex As Exception
                                With Me
                                    ._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr _
                                                         , "Error: " & ex.Message, "FDFDoc.PDF_iTextSharp_SetSubmitURLs", 1)
                                End With
                            End Try

                        End If
                        i = i + 1
                    Next
                Else
                    Return
                End If
            End With

        Catch ex As Exception
            With Me
                ._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr _
                                    , "Error: " & ex.Message, "FDFDoc.PDF_iTextSharp_SetSubmitURLs", 2)
                Return
            End With

        End Try


    End Sub

    ''' <summary>
    ''' Creates a document-level JavaScript action that runs this.closeDoc(true) and registers it
    ''' with the writer. It then appends the same action to the widgets list of the named button.
    ''' There is no Try here, so an unknown buttonName, which gives a Nothing field item, throws to
    ''' the caller.
    ''' </summary>
    Private Sub PDF_iTextSharp_AddCloseDocActionToButton(ByRef myPDFStamper As PdfStamper, _
                                                  ByRef myPDFReader As PdfReader, ByVal buttonName As String)
        Dim ja = iTextSharp.text.pdf.PdfAction.JavaScript("this.closeDoc(true);" & vbCr, myPDFStamper.Writer)
        myPDFStamper.Writer.AddJavaScript(ja)

        Dim mAcroFields = myPDFStamper.AcroFields
        Dim kvps As IDictionary(Of String, AcroFields.Item)
        kvps = mAcroFields.Fields
        Dim acroFieldItem = mAcroFields.GetFieldItem(buttonName)
        acroFieldItem.widgets.Add(ja)
    End Sub

    ''' <summary>
    ''' Merges caller-supplied XDP text instead of serializing a document. FDFDocument is only used
    ''' to find the form path when PDFFormPath is empty, and FDFData is left as it was.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(ByVal XDPData As String, ByVal FDFDocument As FDFDoc_Class, _
                          Optional ByVal PDFFormPath As String = "", _
                          Optional ByVal Flatten As Boolean = False, _
                          Optional ByVal ownerPassword As String = "") As Byte()

        Dim myPDFFormPath As String = ""
        myPDFFormPath = PDFFormPath & ""
        If myPDFFormPath = "" Then
            If FDFDocument.FDFGetFile() = "" Then
                Return Nothing
            Else
                myPDFFormPath = FDFDocument.FDFGetFile() & ""
            End If
        End If

        Dim Reader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PdfReader(myPDFFormPath)
        Else
            Reader = New PdfReader(myPDFFormPath, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As New IO.MemoryStream
        Dim stamper As PdfStamper

        Try
            If (Not Reader Is Nothing) Then
                If (Me.RemoveUsageRights) Then
                    Reader.RemoveUsageRights()
                End If
            End If


            Dim XDPElm As System.Xml.XmlElement
            ' If the text holds no element that getXFADataElement can extract, the method returns
            ' Nothing without logging anything.
            XDPElm = getXFADataElement(XDPData)

            If XDPElm Is Nothing Then Return Nothing


            stamper = New PdfStamper(Reader, outputStream)

            ' Chooses between the AcroForm merge and the direct XFA replacement in the same way as
            ' the other overloads.
            If (stamper.AcroFields.Fields.Count () <> 0) Then : Dim acroFields = stamper.AcroFields
                acroFields.MergeXfaData(XDPElm)
            Else
                Dim xfa = New XfaForm(stamper.Reader)
                xfa.Changed = (True)
                XfaForm.SetXfa(XfaForm.SerializeDoc(XDPElm), stamper.Reader, stamper.Writer)
            End If

            stamper.FormFlattening = Flatten


            ' Close leaves the output MemoryStream open so its bytes can still be read.
            stamper.Writer().CloseStream = False : stamper.Close()
            If (Not outputStream Is Nothing) Then
                Dim pdfBytes As Byte() = GetUsedBytesOnly(outputStream)
                Me.PDFData = pdfBytes
                Return pdfBytes
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Encrypted merge of this instance's own data that returns a stream instead of bytes. When
    ''' PDFFormPath is empty, the path comes from this instance's FDFGetFile, and Nothing is
    ''' returned when both are empty.
    ''' </summary>
    Public Function PDFMergeXDP2Stream(ByVal OpenPassword As String, ByVal ModificationPassword As String, _
                  ByVal Permissions As Integer, _
                  Optional ByVal PDFFormPath As String = "", _
                  Optional ByVal Flatten As Boolean = False, _
                  Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, _
                  Optional ByVal ownerPassword As String = "") As System.IO.Stream

        Dim myPDFFormPath As String = ""
        myPDFFormPath = PDFFormPath & ""
        If myPDFFormPath = "" Then
            If FDFGetFile() = "" Then
                Return Nothing
            Else
                myPDFFormPath = FDFGetFile() & ""
            End If
        End If

        Dim Reader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PdfReader(myPDFFormPath)
        Else
            Reader = New PdfReader(myPDFFormPath, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As New IO.MemoryStream
        Dim stamper As PdfStamper

        Try
            If (Not Reader Is Nothing) Then
                If (Me.RemoveUsageRights) Then
                    Reader.RemoveUsageRights()
                End If
            End If

            Dim XDPElm = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))

            If XDPElm Is Nothing Then Return Nothing

            stamper = New PdfStamper(Reader, outputStream)
            ' Applies the caller's encryption settings before the data is merged and the file is
            ' written.
            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            If (stamper.AcroFields.Fields.Count () <> 0) Then : Dim acroFields = stamper.AcroFields
                acroFields.MergeXfaData(XDPElm)
            Else
                Dim xfa = New XfaForm(stamper.Reader)
                xfa.Changed = (True)
                XfaForm.SetXfa(XfaForm.SerializeDoc(XDPElm), stamper.Reader, stamper.Writer)
            End If

            stamper.FormFlattening = Flatten

            stamper.Writer().CloseStream = False : stamper.Close()

            If (Not outputStream Is Nothing) Then
                ' A byte copy is kept in PDFData, and the MemoryStream itself is returned. The
                ' caller then owns the stream and must dispose it.
                Me.PDFData = GetUsedBytesOnly(outputStream)
                ' Close left the stream's position at its end, so it is rewound here; otherwise
                ' the caller would read zero bytes.
                outputStream.Position = 0
                Return outputStream
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Same as the stream overload above, but it merges caller-supplied XDP text instead of this
    ''' instance's serialized data.
    ''' </summary>
    Public Function PDFMergeXDP2Stream(ByVal XDPData As String, ByVal OpenPassword As String, ByVal ModificationPassword As String, _
                      ByVal Permissions As Integer, _
                      Optional ByVal PDFFormPath As String = "", _
                      Optional ByVal Flatten As Boolean = False, _
                      Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, _
                      Optional ByVal ownerPassword As String = "") As System.IO.Stream

        Dim myPDFFormPath As String = ""
        myPDFFormPath = PDFFormPath & ""
        If myPDFFormPath = "" Then
            If FDFGetFile() = "" Then
                Return Nothing
            Else
                myPDFFormPath = FDFGetFile() & ""
            End If
        End If

        Dim Reader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PdfReader(myPDFFormPath)
        Else
            Reader = New PdfReader(myPDFFormPath, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As New IO.MemoryStream
        Dim stamper As PdfStamper

        Try
            If (Not Reader Is Nothing) Then
                If (Me.RemoveUsageRights) Then
                    Reader.RemoveUsageRights()
                End If
            End If

            ' Extracts the element from the given text. Nothing leads to a silent Nothing result.
            Dim XDPElm = getXFADataElement(XDPData)

            If XDPElm Is Nothing Then Return Nothing

            stamper = New PdfStamper(Reader, outputStream)
            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            If (stamper.AcroFields.Fields.Count () <> 0) Then : Dim acroFields = stamper.AcroFields
                acroFields.MergeXfaData(XDPElm)
            Else
                Dim xfa = New XfaForm(stamper.Reader)
                xfa.Changed = (True)
                XfaForm.SetXfa(XfaForm.SerializeDoc(XDPElm), stamper.Reader, stamper.Writer)
            End If

            stamper.FormFlattening = Flatten

            stamper.Writer().CloseStream = False : stamper.Close()

            If (Not outputStream Is Nothing) Then
                Me.PDFData = GetUsedBytesOnly(outputStream)
                ' Rewinds the returned stream so the caller reads the PDF from its first byte.
                outputStream.Position = 0
                Return outputStream
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Buf", 1)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Stream-returning merge of another document's data, with no encryption. The path falls back
    ''' to that document's FDFGetFile, and the instance's FDFData is not changed.
    ''' </summary>
    Public Function PDFMergeXDP2Stream(ByVal FDFDocument As FDFDoc_Class, _
                         Optional ByVal PDFFormPath As String = "", _
                         Optional ByVal Flatten As Boolean = False, _
                          Optional ByVal ownerPassword As String = "") As System.IO.Stream

        Dim myPDFFormPath As String = ""
        myPDFFormPath = PDFFormPath & ""
        If myPDFFormPath = "" Then
            If FDFDocument.FDFGetFile() = "" Then
                Return Nothing
            Else
                myPDFFormPath = FDFDocument.FDFGetFile() & ""
            End If
        End If

        Dim Reader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PdfReader(myPDFFormPath)
        Else
            Reader = New PdfReader(myPDFFormPath, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As New IO.MemoryStream
        Dim stamper As PdfStamper

        Try
            If (Not Reader Is Nothing) Then
                If (Me.RemoveUsageRights) Then
                    Reader.RemoveUsageRights()
                End If
            End If

            Dim XDPElm As System.Xml.XmlElement
            ' Serializes the other document, not this one, as XDP for the merge.
            XDPElm = getXFADataElement(FDFDocument.FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False))

            If XDPElm Is Nothing Then Return Nothing

            stamper = New PdfStamper(Reader, outputStream)

            If (stamper.AcroFields.Fields.Count () <> 0) Then : Dim acroFields = stamper.AcroFields
                acroFields.MergeXfaData(XDPElm)
            Else
                Dim xfa = New XfaForm(stamper.Reader)
                xfa.Changed = (True)
                XfaForm.SetXfa(XfaForm.SerializeDoc(XDPElm), stamper.Reader, stamper.Writer)
            End If

            stamper.FormFlattening = Flatten

            stamper.Writer().CloseStream = False : stamper.Close()

            If (Not outputStream Is Nothing) Then
                Me.PDFData = GetUsedBytesOnly(outputStream)
                ' Rewinds the stream before returning it, for the same reason as the other stream
                ' overloads, and PDFData keeps a byte copy.
                outputStream.Position = 0
                Return outputStream
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Errors are logged with code 1 under the method name given here, and the caller
            ' receives Nothing.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Stream", 1)
            Return Nothing

        End Try
    End Function


#End If

End Class
