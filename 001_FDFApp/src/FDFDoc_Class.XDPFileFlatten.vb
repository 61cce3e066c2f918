' Fills PDF forms with XDP (XFA) data, or flattens PDFs, using iTextSharp, and returns the result
' as a stream, a byte array or a written file. Every method follows the same path: open a
' PdfReader, optionally strip usage rights, wrap the reader in a PdfStamper that writes to a
' MemoryStream, apply the merge, encryption and flattening settings, then close the stamper with
' CloseStream off so the buffer stays readable. Each successful call also stores the produced
' bytes in the instance's PDFData field. The reader is built before the Try block, so a bad path
' or wrong owner password throws to the caller instead of being logged through _FDFErrors.
Imports iTextSharp.text.pdf

Partial Public Class FDFDoc_Class : Implements IDisposable

    ''' <summary>
    ''' Merges the caller's XDP string into a form and returns the filled PDF as a MemoryStream
    ''' rewound to position 0. The form path comes from PDFFormPath or, if that is empty, from
    ''' FDFDocument.FDFGetFile. On any caught failure, it logs the error and returns Nothing.
    ''' </summary>
    Public Function PDFMergeXDP2Stream(ByVal XDPData As String, ByVal FDFDocument As FDFDoc_Class, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As IO.Stream

        'Merge the XDP data into the PDF form and return the result as a stream
        Dim pdfForm As String
        ' Appending "" turns a Nothing argument into an empty string, so the fallback check below
        ' treats Nothing and "" the same way.
        pdfForm = PDFFormPath & ""
        If pdfForm = "" Then
            ' With no explicit path and no file recorded in the passed document, nothing can be
            ' opened, so the method returns before any reader exists.
            If FDFDocument.FDFGetFile = "" Then
                Return Nothing
            End If
            pdfForm = FDFDocument.FDFGetFile & ""
        End If

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader
        ' An empty ownerPassword opens the PDF plainly. Otherwise the password is encoded with the
        ' class's DefaultEncoding and passed as the owner password bytes.
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(pdfForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(pdfForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                ' RemoveUsageRights is an instance setting read on every call. When it is set, the
                ' reader drops the form's usage-rights data before stamping.
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            ' If the XDP text yields no XFA data element, the method returns Nothing before a
            ' stamper is created, so no output is produced.
            Dim xfaElement = getXFADataElement(XDPData)
            If xfaElement Is Nothing Then
                Return Nothing
            End If

            ' The stamper takes the reader and writes the whole modified document into the
            ' in-memory buffer only when Close is called below.
            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)


            ' A form that has AcroForm fields gets the XFA data merged field by field. A form
            ' without any AcroFields instead has its XFA packet replaced by the serialized element
            ' in the else branch.
            If pdfFormWrite.AcroFields.Fields.Count <> 0 Then
                With pdfFormWrite.AcroFields
                    .MergeXfaData(xfaElement)
                End With

            Else
                Dim xfa = New XfaForm(pdfFormWrite.Reader)
                xfa.Changed = True
                ' SerializeDoc turns the data element into bytes, and SetXfa writes them through
                ' the stamper's writer into the document's XFA entry.
                XfaForm.SetXfa(XfaForm.SerializeDoc(xfaElement), pdfFormWrite.Reader, pdfFormWrite.Writer)
            End If

            ' Flatten defaults to False in the merge methods, so the fields stay editable unless
            ' the caller asks for flattening. Flattening is carried out during Close.
            pdfFormWrite.FormFlattening = Flatten

            ' A stamper closes its output stream on Close by default. Turning that off keeps the
            ' MemoryStream open so it can be read and returned afterwards.
            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()

            If outputStream IsNot Nothing Then
                ' PDFData receives the produced bytes as a side effect. The position is then reset
                ' so the caller reads the returned stream from its first byte.
                PDFData = Me.GetUsedBytesOnly(outputStream)
                outputStream.Position = 0
                Return outputStream
            End If

            Return Nothing

        Catch ex As Exception
            ' Exceptions raised after the reader is opened are logged with the file-system error
            ' code and the method name, and the caller only sees Nothing.
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2Stream", 1)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Merges the document's own field data, saved as XDP, into the form, encrypts the result and
    ''' writes it to newPDFFile. It returns True only after the file write succeeds. OpenPassword,
    ''' ModificationPassword, Permissions and EncryptionStrength are passed unchanged to the
    ''' stamper's SetEncryption.
    ''' </summary>
    Public Function PDFMergeXDP2File(ByVal newPDFFile As String, ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Boolean


        'Merge and Flatten form from internal Document
        Dim pdfForm As String
        pdfForm = PDFFormPath
        If pdfForm = "" Then
            ' Without an explicit form path, the form recorded in this instance through FDFGetFile
            ' is used. If none is recorded, the method returns False.
            If FDFGetFile = "" Then
                Return False
            End If
            pdfForm = FDFGetFile & ""
        End If

        Dim pdfFile As String
        pdfFile = newPDFFile

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(pdfForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(pdfForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            ' The XDP text is produced from this instance's current data by FDFSavetoStr, so field
            ' values must be set before this call.
            Dim xfaElement = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))
            If xfaElement Is Nothing Then
                Return False
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)

            ' Encryption is configured before the merge and is applied when the stamper closes, so
            ' the written file is both filled and encrypted.
            pdfFormWrite.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            If pdfFormWrite.AcroFields.Fields.Count <> 0 Then
                With pdfFormWrite.AcroFields
                    .MergeXfaData(xfaElement)
                End With
            Else
                Dim xfa = New XfaForm(pdfFormWrite.Reader)
                xfa.Changed = True
                XfaForm.SetXfa(XfaForm.SerializeDoc(xfaElement), pdfFormWrite.Reader, pdfFormWrite.Writer)
            End If

            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()
            pdfFormWrite = Nothing

            If outputStream IsNot Nothing Then
                Dim fileStream As IO.FileStream
                ' FileMode.Create overwrites an existing file at newPDFFile, and FileShare.None
                ' keeps other handles out until the file is closed in Finally.
                fileStream = New IO.FileStream(newPDFFile, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)

                Try
                    If outputStream.CanSeek Then
                        outputStream.Position = 0
                    End If

                    ' ToArray copies the entire buffer whatever its position. The same array is
                    ' stored in PDFData and then written to disk in one call.
                    Me.PDFData = outputStream.ToArray
                    With fileStream
                        .Write(PDFData, 0, PDFData.Length)
                    End With

                Catch ex As Exception
                    ' A write failure is logged under "FileWrite" rather than the method name, and
                    ' the method returns False. The Finally block still closes the file.
                    Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                    Return False
                Finally
                    ' Closing here runs on both the success and the failure path, so the file
                    ' handle is released before True or False reaches the caller.
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                        fileStream.Dispose()
                        fileStream = Nothing
                    End If
                End Try

                Return True
            End If

            Return False

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2File", 1)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Works like the overload above, but merges the caller's XDPData string instead of the
    ''' instance's own data. It then encrypts the result and writes it to newPDFFile. The return
    ''' values follow the same rules: False for a missing form, unusable XDP or any logged error,
    ''' and True after a completed write.
    ''' </summary>
    Public Function PDFMergeXDP2File(ByVal XDPData As String, ByVal newPDFFile As String, ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Boolean


        'Merge and Flatten form from the given XDP data
        Dim pdfForm As String
        pdfForm = PDFFormPath
        If pdfForm = "" Then
            If FDFGetFile = "" Then
                Return False
            End If
            pdfForm = FDFGetFile & ""
        End If

        Dim pdfFile As String
        pdfFile = newPDFFile

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(pdfForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(pdfForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            ' An XDPData string with no usable XFA data element ends the call with False before
            ' any output file is created.
            Dim xfaElement = getXFADataElement(XDPData)
            If xfaElement Is Nothing Then
                Return False
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)

            ' Encryption settings apply to the file written below. The merge and flattening steps
            ' that follow are unaffected by them.
            pdfFormWrite.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            If pdfFormWrite.AcroFields.Fields.Count <> 0 Then
                With pdfFormWrite.AcroFields
                    .MergeXfaData(xfaElement)
                End With
            Else
                Dim xfa = New XfaForm(pdfFormWrite.Reader)
                xfa.Changed = True
                XfaForm.SetXfa(XfaForm.SerializeDoc(xfaElement), pdfFormWrite.Reader, pdfFormWrite.Writer)
            End If

            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()
            pdfFormWrite = Nothing

            If outputStream IsNot Nothing Then
                Dim fileStream As IO.FileStream
                fileStream = New IO.FileStream(newPDFFile, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)

                Try
                    If outputStream.CanSeek Then outputStream.Position = 0
                    Me.PDFData = outputStream.ToArray
                    With fileStream
                        .Write(PDFData, 0, PDFData.Length)
                    End With

                Catch ex As Exception
                    Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                    Return False
                Finally
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                        fileStream.Dispose()
                        fileStream = Nothing
                    End If
                End Try

                Return True
            End If

            Return False

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2File", 1)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Merges this instance's own XDP data into the original form and writes the result unencrypted
    ''' to newPDFFile. OriginalSourcePDFFormPath overrides the recorded form path when it is
    ''' non-empty.
    ''' </summary>
    Public Function PDFMergeXDP2File(ByVal newPDFFile As String, Optional ByVal OriginalSourcePDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Boolean

        'Merge and flatten the xdp fill in internal file with original pdf form after both are provided
        Dim pdfForm As String
        pdfForm = OriginalSourcePDFFormPath
        If pdfForm = "" Then
            If FDFGetFile = "" Then
                Return False
            End If
            pdfForm = FDFGetFile & ""
        End If

        Dim pdfFile As String
        pdfFile = newPDFFile

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(pdfForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(pdfForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            ' As in the encrypted overload, the data comes from FDFSavetoStr in XDP format. A
            ' Nothing element means nothing is written and False is returned.
            Dim xfaElement = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))
            If xfaElement Is Nothing Then
                Return False
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)


            If pdfFormWrite.AcroFields.Fields.Count <> 0 Then
                With pdfFormWrite.AcroFields
                    .MergeXfaData(xfaElement)
                End With
            Else
                Dim xfa = New XfaForm(pdfFormWrite.Reader)
                xfa.Changed = True
                XfaForm.SetXfa(XfaForm.SerializeDoc(xfaElement), pdfFormWrite.Reader, pdfFormWrite.Writer)
            End If

            ' Flatten is False unless requested. With False, the written file keeps its fields
            ' editable while still holding the merged values.
            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()
            pdfFormWrite = Nothing

            If outputStream IsNot Nothing Then
                Dim fileStream As IO.FileStream
                fileStream = New IO.FileStream(newPDFFile, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)

                Try
                    If outputStream.CanSeek Then outputStream.Position = 0
                    Me.PDFData = outputStream.ToArray
                    With fileStream
                        .Write(PDFData, 0, PDFData.Length)
                    End With

                Catch ex As Exception
                    Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                    Return False
                Finally
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                        fileStream.Dispose()
                        fileStream = Nothing
                    End If
                End Try

                Return True
            End If

            Return False

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeXDP2File", 1)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Re-saves a PDF held in memory, by default with its form flattened, and returns the new
    ''' bytes, which are also stored in PDFData. Nothing is returned for an empty input or for any
    ''' error caught after the reader opens.
    ''' </summary>
    Public Function PDFFlatten2Buf(ByVal PDFForm As [Byte](), Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As [Byte]() ' FDF_BOOL PDFflatten2Buf(FDF_UBINT *pSourcePDFLen, FDF_BYTE **pSourcePDFDataBuf, FDF_BOOL Flatten)

        'Flatten pdf in a memory block
        If PDFForm.Length = 0 Then
            ' A zero-length array returns Nothing before a reader is built.
            Return Nothing
        End If

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader

        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            ' The owner password unlocks a protected input. Without it, the PdfReader constructor
            ' may throw, and this throw happens outside the Try block.
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)
            ' Flatten defaults to True here. Passing False still runs the PDF through the stamper,
            ' with usage rights removed if that instance setting is on, but leaves the fields
            ' fillable.
            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()

            If outputStream IsNot Nothing Then
                ' The returned array is the same object stored in PDFData, so a caller changing it
                ' also changes PDFData.
                PDFData = Me.GetUsedBytesOnly(outputStream)
                Return PDFData
            End If

            Return Nothing

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2Buf", 1)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same as the byte-array overload, but PDFForm is a path that the PdfReader opens itself. An
    ''' empty path returns Nothing.
    ''' </summary>
    Public Function PDFFlatten2Buf(ByVal PDFForm As String, Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As [Byte]() ' FDF_BOOL PDFflatten2Buf(FDF_UBINT *pSourcePDFLen, FDF_BYTE **pSourcePDFDataBuf, FDF_BOOL Flatten)
        If PDFForm.Length = 0 Then
            Return Nothing
        End If

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)
            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()

            If outputStream IsNot Nothing Then
                PDFData = Me.GetUsedBytesOnly(outputStream)
                Return PDFData
            End If

            Return Nothing

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2Buf", 1)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Flattens the PDF at PDFForm and writes it to NewPDFPath. It returns True after a completed
    ''' write and False for empty arguments or a logged error. The written bytes are also kept in
    ''' PDFData.
    ''' </summary>
    Public Function PDFFlatten2File(ByVal PDFForm As String, ByVal NewPDFPath As String, Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As Boolean
        ' Or is not short-circuiting, so both lengths are evaluated and each argument must be
        ' non-Nothing to reach the check.
        If PDFForm.Length = 0 Or NewPDFPath.Length = 0 Then
            Return False
        End If

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)
            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()

            If outputStream IsNot Nothing Then
                ' The output file is created only after the stamper has finished, so a failure
                ' while stamping leaves any existing file at NewPDFPath untouched.
                Dim fileStream As IO.FileStream = New IO.FileStream(NewPDFPath, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)

                Try
                    If outputStream.CanSeek Then
                        outputStream.Position = 0
                    End If

                    Me.PDFData = outputStream.ToArray
                    With fileStream
                        .Write(PDFData, 0, PDFData.Length)
                    End With

                Catch ex As Exception
                    Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                    Return False
                Finally
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                        fileStream.Dispose()
                        fileStream = Nothing
                    End If
                End Try

                Return True
            End If

            Return False

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2File", 1)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Byte-array form of the method above. The PDF is read from memory, flattened unless Flatten
    ''' is False, and written to NewPDFPath with the same True or False results.
    ''' </summary>
    Public Function PDFFlatten2File(ByVal PDFForm As [Byte](), ByVal NewPDFPath As String, Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As Boolean
        If PDFForm.Length = 0 Or NewPDFPath.Length = 0 Then
            Return False
        End If

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)
            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()

            If outputStream IsNot Nothing Then
                Dim fileStream As IO.FileStream
                fileStream = New IO.FileStream(NewPDFPath, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)

                Try
                    If outputStream.CanSeek Then
                        outputStream.Position = 0
                    End If

                    ' The whole buffer is copied out, so the file receives exactly the bytes the
                    ' stamper wrote, and PDFData holds the same array.
                    Me.PDFData = outputStream.ToArray
                    With fileStream
                        .Write(PDFData, 0, PDFData.Length)
                    End With

                Catch ex As Exception
                    Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                    Return False
                Finally
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                        fileStream.Dispose()
                        fileStream = Nothing
                    End If
                End Try

                Return True
            End If

            Return False

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2File", 1)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Flattens an in-memory PDF and returns the MemoryStream the stamper wrote into, rewound to
    ''' the start. The bytes are also stored in PDFData. Empty input or a logged error gives
    ''' Nothing.
    ''' </summary>
    Public Function PDFFlatten2Stream(ByVal PDFForm As [Byte](), Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As IO.Stream

        If PDFForm.Length = 0 Then
            Return Nothing
        End If

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)
            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()

            If outputStream IsNot Nothing Then
                PDFData = GetUsedBytesOnly(outputStream)
                ' GetUsedBytesOnly reads the buffer first, so the rewind must follow it. A caller
                ' can then read the returned stream from the beginning without seeking.
                outputStream.Position = 0
                Return outputStream
            End If

            Return Nothing

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2Buf", 1)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Path-based version of the stream method. The file at PDFForm is opened by the reader, and
    ''' the result is returned as a rewound MemoryStream.
    ''' </summary>
    Public Function PDFFlatten2Stream(ByVal PDFForm As String, Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As IO.Stream

        If PDFForm.Length = 0 Then
            Return Nothing
        End If

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)
            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()

            If outputStream IsNot Nothing Then
                PDFData = GetUsedBytesOnly(outputStream)
                outputStream.Position = 0
                Return outputStream
            End If

            Return Nothing

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2Stream", 1)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Produces a flattened copy of an in-memory PDF, with each non-empty name in ExcludedFields
    ''' first passed to the stamper's PartialFormFlattening. The result bytes are returned and
    ''' stored in PDFData. A Nothing array skips the per-field step.
    ''' </summary>
    Public Function PDFFlatten2Buf(ByVal PDFForm As [Byte](), ByVal ExcludedFields As [String](), Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As [Byte]()

        If PDFForm.Length = 0 Then
            Return Nothing
        End If

        Dim pdfFormRead As iTextSharp.text.pdf.PdfReader

        If String_IsNullOrEmpty(ownerPassword) Then
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            pdfFormRead = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Dim outputStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            If pdfFormRead IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfFormRead.RemoveUsageRights()
                End If
            End If

            Dim pdfFormWrite As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfFormRead, outputStream)

            ' iTextSharp's PartialFormFlattening lists fields by their full name. When at least
            ' one listed name matches and FormFlattening is on, only the listed fields are
            ' flattened on Close.
            If ExcludedFields IsNot Nothing Then
                For Each field As String In ExcludedFields
                    ' Empty or Nothing entries are skipped, so an array such as {"", Nothing}
                    ' registers no names and behaves like passing Nothing.
                    If Not String_IsNullOrEmpty(field) Then
                        pdfFormWrite.PartialFormFlattening(field)
                    End If
                Next
            End If

            ' Flattening still depends on this flag. With Flatten False, names registered above
            ' have no effect on the output.
            pdfFormWrite.FormFlattening = Flatten

            pdfFormWrite.Writer.CloseStream = False
            pdfFormWrite.Close()

            If outputStream IsNot Nothing Then
                ' The bytes are held in a local so that the same array is both assigned to PDFData
                ' and returned.
                Dim usedBytes As Byte() = Me.GetUsedBytesOnly(outputStream)
                PDFData = usedBytes
                Return usedBytes
            End If

            Return Nothing

        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2Buf", 1)
            Return Nothing
        End Try
    End Function

End Class
