Option Strict On
Imports System.IO

Imports iTextSharp.text.pdf

Imports FDFApp.FDFErrors

Partial Public Class FDFDoc_Class
    Implements System.IDisposable

#Region "FDFDoc block"

    ''' <summary>
    ''' Merges the FDF data into a PDF form and returns the resulting PDF as a byte array.
    ''' The optional argument PDFFormPath specifies the path to the template PDF file, 
    ''' if PDFFormPath is "" or omitted the name of the file in the FDFGetFile() key 
    ''' of the FDF is assumed.
    ''' </summary>
    ''' <param name="FDFDocument">the data object of the FDF document</param>
    ''' <param name="PDFFormPath">the path to the PDF file</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PDFMergeFDF2Buf(ByVal FDFDocument As FDFDoc_Class, _
                            ByVal OpenPassword As String, _
                            ByVal ModificationPassword As String, ByVal Permissions As _
                            Integer, Optional ByVal PDFFormPath As String = "", _
                            Optional ByVal Flatten As Boolean = False, _
                            Optional ByVal EncryptionStrength As FDFDoc_Class.EncryptionStrength = FDFDoc_Class.EncryptionStrength.STRENGTH128BITS, _
                            Optional ByVal ownerPassword As String = "") As Byte()

        Dim iPdfReader As iTextSharp.text.pdf.PdfReader
        Dim msPDF As New System.IO.MemoryStream
        Dim PDFstamp As iTextSharp.text.pdf.PdfStamper
        Dim msByteArray() As Byte
        Dim pdfPath As String = PDFFormPath
        Dim ex As Exception

        'Check Path
        If pdfPath = "" Then
            ' An empty FDFGetFile with no PDFFormPath returns Nothing without logging an
            ' error, so callers must check for Nothing.
            If FDFDocument.FDFGetFile = "" Then
                Return Nothing
            Else
                ' pdfPath is "" at this point, so this assigns the FDF's file value as the
                ' whole path.
                pdfPath &= FDFDocument.FDFGetFile
            End If
        End If
        If String_IsNullOrEmpty(ownerPassword) Then
            ' The reader is built outside the Try, so a missing template file or a wrong owner
            ' password throws to the caller instead of being logged in _FDFErrors.
            iPdfReader = New iTextSharp.text.pdf.PdfReader(pdfPath)
        Else 'owner password provided
            ' The owner password is turned into bytes with DefaultEncoding, so the template's
            ' password must be representable in that encoding.
            iPdfReader = New iTextSharp.text.pdf.PdfReader(pdfPath, DefaultEncoding.GetBytes(ownerPassword))
        End If

        Try

            If iPdfReader IsNot Nothing Then
                If Me.RemoveUsageRights Then
                    ' RemoveUsageRights drops the usage rights signature. Changing the fields
                    ' would otherwise break that signature, and viewers would report the
                    ' document as altered.
                    iPdfReader.RemoveUsageRights()  ' IMPORTANT!!!!
                End If
            End If
            PDFstamp = New iTextSharp.text.pdf.PdfStamper(iPdfReader, msPDF)
            ' The order is create the stamper, set encryption, merge fields, set flattening,
            ' then Close. Encryption and flattening only take effect when Close writes the
            ' output.
            PDFstamp.SetEncryption(CInt(EncryptionStrength), OpenPassword, ModificationPassword, Permissions)

            FDFDocument.Set_PDF_Fields_Merge(iPdfReader, PDFstamp)

            PDFstamp.FormFlattening = Flatten
            ' With CloseStream False, PDFstamp.Close() finishes the PDF without closing msPDF,
            ' so msPDF can still be read afterwards.
            PDFstamp.Writer.CloseStream = False 'avoids exception thrown when PDFstamp.Close() is called.
            PDFstamp.Close()

            If Not msPDF Is Nothing Then
                msByteArray = GetUsedBytesOnly(msPDF)
                ' PDFData keeps a copy of the last result on the instance, replacing any
                ' earlier value.
                PDFData = msByteArray
                Return msByteArray
            Else
                Return Nothing
            End If

        Catch ex
            ' Errors are recorded in _FDFErrors rather than rethrown. Nothing is the only sign
            ' of failure to the caller.
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Buf", 1)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Merges the FDF data into a PDF form and writes the resulting PDF to a file.
    ''' </summary>
    ''' <param name="newPDFFile">the file name of the new PDF file</param>
    ''' <param name="OpenPassword"></param>
    ''' <param name="ModificationPassword"></param>
    ''' <param name="oldModificationPassword"></param>
    ''' <param name="Permissions"></param>
    ''' <param name="PDFFormPath">the path for the pdf form file</param>
    ''' <param name="Flatten"></param>
    ''' <param name="EncryptionStrength"></param>
    ''' <param name="ownerPassword"></param>
    ''' <returns></returns>
    Private Function PDFMergeFDF2File_PwProtected( _
        ByVal newPDFFile As String, _
        ByVal OpenPassword As String, _
        ByVal ModificationPassword As String, _
        ByVal oldModificationPassword As String, _
        ByVal Permissions As Integer, _
        Optional ByVal PDFFormPath As String = "", _
        Optional ByVal Flatten As Boolean = False, _
        Optional ByVal EncryptionStrength As FDFDoc_Class.EncryptionStrength = FDFDoc_Class.EncryptionStrength.STRENGTH128BITS, _
        Optional ByVal ownerPassword As String = "") As Boolean

        Dim pdfPath As String = PDFFormPath

        'Check Path
        If pdfPath = "" Then
            ' With no PDFFormPath given, the template path comes from the first FDF document's
            ' FileName. An empty name returns False before any file is touched.
            If _FDF(0).FileName = "" Then
                Return False
                'FDF doc must have a valid file name
            Else
                pdfPath &= _FDF(0).FileName
            End If
        End If

        Dim _pdfform As String = newPDFFile

        Dim iPdfReader As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            iPdfReader = New iTextSharp.text.pdf.PdfReader(pdfPath)
        Else 'owner password provided
            iPdfReader = New iTextSharp.text.pdf.PdfReader(pdfPath, DefaultEncoding.GetBytes(ownerPassword))
        End If
        Dim msPDF As New System.IO.MemoryStream

        Dim PDFstamp As iTextSharp.text.pdf.PdfStamper
        Try

            If Not iPdfReader Is Nothing Then
                If Me.RemoveUsageRights Then
                    iPdfReader.RemoveUsageRights()  ' IMPORTANT!!!!
                End If
            End If

            PDFstamp = New iTextSharp.text.pdf.PdfStamper(iPdfReader, msPDF)
            PDFstamp.SetEncryption(CInt(EncryptionStrength), OpenPassword, ModificationPassword, Permissions)
            Set_PDF_Fields_Merge(iPdfReader, PDFstamp)

            PDFstamp.FormFlattening = Flatten
            PDFstamp.Writer.CloseStream = False 'avoids exception thrown when PDFstamp.Close() is called.
            PDFstamp.Close()
            PDFstamp = Nothing

            If Not msPDF Is Nothing Then
                'Create file stream for the PDF file you are going to write
                'to disk

                Dim fs As New FileStream(newPDFFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                Try
                    'before writing to the fileStream
                    'Reset the MemeoryStream 
                    If msPDF.CanSeek Then msPDF.Position = 0

                    ' PDFData is set from the written bytes before the file write, so it is
                    ' updated even if the write then fails.
                    PDFData = GetUsedBytesOnly(msPDF)

                    'Write the file data
                    With fs
                        .Write(PDFData, 0, PDFData.Length)
                    End With
                Catch ex As Exception
                    _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                    Return False
                Finally
                    ' The file stream is closed in Finally so that a failed write does not
                    ' leave newPDFFile locked.
                    If Not fs Is Nothing Then
                        With fs
                            .Close()
                            .Dispose()
                        End With
                    End If
                End Try
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any failure from stamping onward is logged under "FDFDoc.PDFMergeFDF2File" and
            ' returns False. Exceptions from building the reader are not caught here.
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2File", 1)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Merges the FDF data into a PDF form and writes the resulting PDF to a file.
    ''' </summary>
    ''' <param name="newPDFFile">the file name of the new PDF file</param>
    ''' <param name="OpenPassword"></param>
    ''' <param name="ModificationPassword"></param>
    ''' <param name="Permissions"></param>
    ''' <param name="PDFFormPath">the path for the pdf form file</param>
    ''' <param name="Flatten">When the form is flattened then fields and/or form controls are no longer active</param>
    ''' <param name="EncryptionStrength">the strength of the encryption</param>
    ''' <param name="ownerPassword">the owner password of the pdf form file</param>
    ''' <returns>True if successful</returns>
    Public Function PDFMergeFDF2File(ByVal newPDFFile As String, _
                            ByVal OpenPassword As String, _
                            ByVal ModificationPassword As String, ByVal Permissions As _
                            Integer, Optional ByVal PDFFormPath As String = "", _
                            Optional ByVal Flatten As Boolean = False, _
                            Optional ByVal EncryptionStrength As FDFDoc_Class.EncryptionStrength = FDFDoc_Class.EncryptionStrength.STRENGTH128BITS, _
                            Optional ByVal ownerPassword As String = "") As Boolean
        Dim pdfPath As String = PDFFormPath
        'Check Path
        If pdfPath = "" Then
            ' With no PDFFormPath given, the template path comes from the first FDF document's
            ' FileName. An empty name returns False before any file is touched.
            If _FDF(0).FileName = "" Then
                Return False
                'FDF doc must have a valid file name
            Else
                pdfPath &= _FDF(0).FileName
            End If
        End If

        Dim _pdfform As String = newPDFFile

        Dim iPdfReader As iTextSharp.text.pdf.PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            iPdfReader = New iTextSharp.text.pdf.PdfReader(pdfPath)
        Else 'owner password provided
            iPdfReader = New iTextSharp.text.pdf.PdfReader(pdfPath, DefaultEncoding.GetBytes(ownerPassword))
        End If
        Dim msPDF As New System.IO.MemoryStream
        Dim PDFstamp As iTextSharp.text.pdf.PdfStamper
        Try

            If iPdfReader IsNot Nothing Then
                If Me.RemoveUsageRights Then
                    iPdfReader.RemoveUsageRights()  ' IMPORTANT!!!!
                End If
            End If

            PDFstamp = New iTextSharp.text.pdf.PdfStamper(iPdfReader, msPDF)
            PDFstamp.SetEncryption(CInt(EncryptionStrength), OpenPassword, ModificationPassword, Permissions)
            Set_PDF_Fields_Merge(iPdfReader, PDFstamp)

            PDFstamp.FormFlattening = Flatten
            PDFstamp.Writer.CloseStream = False 'avoids exception thrown when PDFstamp.Close() is called.
            PDFstamp.Close()
            PDFstamp = Nothing

            If Not msPDF Is Nothing Then
                'Create file stream for the PDF file you are going to write
                'to disk

                Dim fs As New FileStream(newPDFFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                Try
                    'before writing to the fileStream
                    'Reset the MemeoryStream 
                    If msPDF.CanSeek Then msPDF.Position = 0

                    PDFData = GetUsedBytesOnly(msPDF)

                    'Write the file data
                    With fs
                        .Write(PDFData, 0, PDFData.Length)
                    End With
                Catch ex As Exception
                    _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                    Return False
                Finally
                    If Not fs Is Nothing Then
                        With fs
                            .Close()
                            .Dispose()
                        End With
                    End If
                End Try
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any failure from stamping onward is logged and returns False. Exceptions from
            ' building the reader are not caught here.
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2File", 1)
            Return False
        End Try
    End Function
#End Region


    ''' <summary>
    ''' PDF form files are entered in a string array and are 
    ''' concatenated into one resulting PDF form File. when filling
    ''' the resulting PDF the PDF fields correspond to those of the master
    ''' PDF.
    ''' </summary>
    ''' <param name="FileNames">An array of file names of PDF forms to be concatenated into one PDF form.</param>
    ''' <param name="newPDFFile">The file name of the new Concatenated PDF File</param>
    ''' <param name="OpenPassword">A string that is required to open the file</param>
    ''' <param name="ModificationPassword">A string that is required to modify the file</param>
    ''' <param name="Permissions">An Integer representing the permissions specified in PDFReference13.pdf -- 
    ''' top 20 bits must be 1 and Bit 1 and 2 must be set to 0 to block high security encryption and to use only 40 bit encryption universally.</param>
    ''' <param name="Flatten">When the form is flattened then fields and/or form controls are no longer active</param>
    ''' <param name="EncryptionStrength">the strength of the encryption</param>
    Public Function PDFConcatenateForms2File( _
                     ByVal FileNames() As String, _
                     ByVal newPDFFile As String, _
                     ByVal OpenPassword As String, _
                     ByVal ModificationPassword As String, _
                     ByVal Permissions As Integer, _
                     Optional ByVal Flatten As Boolean = False, _
                     Optional ByVal EncryptionStrength As FDFDoc_Class.EncryptionStrength = FDFDoc_Class.EncryptionStrength.STRENGTH128BITS) As Boolean
        Dim fileName As String = newPDFFile
        ' The forms are first copied into newPDFFile & ".tmp". That file is then reopened with
        ' a PdfStamper so that encryption and flattening can be applied to the combined
        ' document.
        Dim Document As New iTextSharp.text.pdf.PdfCopyFields(New FileStream(newPDFFile & ".tmp", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite))
        Dim _pdfform As String
        Try
            ' Null or empty entries in FileNames are skipped without error, so the output
            ' holds only the forms that were actually read.
            For Each _pdfform In FileNames
                If Not _pdfform Is Nothing Then
                    If _pdfform.Length > 0 Then
                        Dim iPdfReader As New iTextSharp.text.pdf.PdfReader(_pdfform)
                        If iPdfReader IsNot Nothing Then
                            If Me.RemoveUsageRights Then
                                iPdfReader.RemoveUsageRights()  ' IMPORTANT!!!!
                            End If
                        End If

                        ' Documents are appended in array order. The first one added is the
                        ' master whose fields the combined form follows.
                        If Not iPdfReader Is Nothing Then Document.AddDocument(iPdfReader)
                    End If
                End If
            Next
            ' Document.Close() does not close the .tmp FileStream here.
            Document.Writer.CloseStream = False  'avoids exception thrown when PDFstamp.Clos() called.
            Document.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File(1)", 1)
        End Try
        ' FileMode.Create truncates any existing newPDFFile before the stamped output is
        ' written into it.
        Dim msPDF As New FileStream(newPDFFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        ' The .tmp file is reread as the source for the encrypted and possibly flattened copy.
        Dim pdfR As New iTextSharp.text.pdf.PdfReader(newPDFFile & ".tmp")
        Dim pdfstamp As New iTextSharp.text.pdf.PdfStamper(pdfR, msPDF)
        'Set the Encryption on the writer.
        Try
            pdfstamp.SetEncryption(CInt(EncryptionStrength), OpenPassword, ModificationPassword, Permissions)
            pdfstamp.FormFlattening = Flatten
            pdfstamp.Close()
        Catch ex As Exception
            ' The .tmp file is deleted on both failure paths and on the success path. When
            ' FileNames is empty it is left in place.
            File.Delete(newPDFFile & ".tmp")
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File(2)", 2)
            Return False
        End Try

        Try
            ' An empty FileNames returns False, yet newPDFFile and the .tmp file have already
            ' been created by this point.
            If FileNames.Length > 0 Then
                Dim _sr As New StreamReader(newPDFFile)
                Dim _ByteArray() As Byte = New [Byte](CInt(_sr.BaseStream.Length - 1)) {}
                Dim _b As Integer = 0
                _sr.BaseStream.Read(_ByteArray, 0, CInt(_sr.BaseStream.Length))
                _sr.Close()
                PDFData = _ByteArray

                File.Delete(newPDFFile & ".tmp")
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            File.Delete(newPDFFile & ".tmp")
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File(3)", 3)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' PDF form files are entered in a string array and are 
    ''' concatenated into one resulting PDF form. when filling
    ''' the resulting PDF the PDF fields correspond to those of the master
    ''' PDF.
    ''' </summary>
    ''' <param name="FileNames">An array of file names of PDF forms to be concatenated into one PDF form.</param>
    ''' <param name="OpenPassword">A string that is required to open the file</param>
    ''' <param name="ModificationPassword">A string that is required to modify the file</param>
    ''' <param name="Permissions">An Integer representing the permissions specified in PDFReference13.pdf -- top 20 bits must be 1 and Bit 1 and 2 must be set to 0 to block high security encryption and to use only 40 bit encryption universally.</param>
    ''' <param name="Flatten">When the form is flattened then fields and/or form controls are no longer active</param>
    ''' <param name="EncryptionStrength">the strength of the encryption</param>
    Public Function PDFConcatenateForms2Buf( _
                     ByVal FileNames() As String, _
                     ByVal OpenPassword As String, _
                     ByVal ModificationPassword As String, _
                     ByVal Permissions As Integer, _
                     Optional ByVal Flatten As Boolean = False, _
                     Optional ByVal EncryptionStrength As FDFDoc_Class.EncryptionStrength = FDFDoc_Class.EncryptionStrength.STRENGTH128BITS) As Byte()

        Dim msPDF As System.IO.MemoryStream
        Dim pr As iTextSharp.text.pdf.PdfReader
        msPDF = New System.IO.MemoryStream
        Dim Document As New iTextSharp.text.pdf.PdfCopyFields(msPDF)
        Dim _pdfform As String
        Try
            ' Null or empty entries are skipped. An error while reading any one file ends the
            ' whole call with Nothing.
            For Each _pdfform In FileNames
                If Not _pdfform Is Nothing Then
                    If _pdfform.Length > 0 Then
                        Dim iPdfReader As New iTextSharp.text.pdf.PdfReader(_pdfform)
                        If iPdfReader IsNot Nothing Then
                            If Me.RemoveUsageRights Then
                                iPdfReader.RemoveUsageRights()  ' IMPORTANT!!!!
                            End If
                        End If

                        ' Documents are appended in array order, so the first readable form is
                        ' the master.
                        If Not iPdfReader Is Nothing Then Document.AddDocument(iPdfReader)
                    End If
                End If
            Next
            ' CloseStream False keeps msPDF open after Document.Close(), so the PdfReader
            ' below can read the concatenated PDF from it.
            Document.Writer.CloseStream = False  'avoids exception thrown when PDFstamp.Clos() called.
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
            Return Nothing
        End Try

        Try
            Document.Close()
        Catch ex As Exception
            ' A failure in Document.Close() is logged but not returned. Processing goes on and
            ' tries to read whatever msPDF holds.
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try

        'needs set position 0 to ensure PDF data in MS is read from beginning 
        If msPDF.CanSeek Then
            msPDF.Position = 0
        End If

        ' Position must be 0 before this reader is created. Otherwise the reader starts at the
        ' end of the data PdfCopyFields just wrote.
        pr = New iTextSharp.text.pdf.PdfReader(msPDF)
        ' pr holds the concatenated PDF, so the stamper writes its output into a new stream.
        msPDF = New System.IO.MemoryStream
        Dim pdfstamp As New iTextSharp.text.pdf.PdfStamper(pr, msPDF)

        'Set the Encryption on the writer.
        Try
            pdfstamp.SetEncryption(CInt(EncryptionStrength), OpenPassword, ModificationPassword, Permissions)
            pdfstamp.FormFlattening = Flatten
            pdfstamp.Writer.CloseStream = False  'avoids exception thrown when PDFstamp.Clos() called.
            pdfstamp.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2Buf", 1)
            Return Nothing
        End Try

        Try
            If Not msPDF Is Nothing Then
                Dim msByteArray() As Byte
                msByteArray = GetUsedBytesOnly(msPDF)
                PDFData = msByteArray
                Return msByteArray
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2Buf", 2)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' PDF form files are entered in a string array and are 
    ''' concatenated into one resulting PDF form File. when filling
    ''' the resulting PDF the PDF fields correspond to those of the master
    ''' PDF.
    ''' </summary>
    ''' <param name="FileNames">An array of file names of PDF forms to be concatenated into one PDF form.</param>
    ''' <param name="newPDFFile">The file name of the new Concatenated PDF File</param>
    Public Function PDFConcatenateForms2File( _
                     ByVal FileNames() As String, _
                     ByVal newPDFFile As String _
                        ) As Boolean
        Dim _pdfform As String = newPDFFile
        Dim pr As iTextSharp.text.pdf.PdfReader
        Try
            ' FileMode.Create truncates newPDFFile, so an earlier file of that name is lost
            ' even if the concatenation later fails.
            Dim fs As New System.IO.FileStream(newPDFFile, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
            Dim Document As New iTextSharp.text.pdf.PdfCopyFields(fs)

            For Each _pdfform In FileNames
                If Not _pdfform Is Nothing Then
                    If _pdfform.Length > 0 Then
                        pr = New iTextSharp.text.pdf.PdfReader(_pdfform)
                        If Not pr Is Nothing Then
                            If RemoveUsageRights Then
                                pr.RemoveUsageRights()  ' IMPORTANT!!!!
                            End If
                        End If
                        ' Forms are appended in array order. Null or empty names are skipped
                        ' silently.
                        If Not pr Is Nothing Then Document.AddDocument(pr)
                    End If
                End If
            Next

            ' With CloseStream False, fs stays open after Document.Close(). It must be closed
            ' below before newPDFFile is reopened for reading.
            Document.Writer.CloseStream = False
            Document.Close()
            If Not fs Is Nothing Then
                fs.Close()
                ' The finished file is read back so that PDFData holds the same content that
                ' was written to disk.
                Dim _sr As New StreamReader(newPDFFile)
                Dim _ByteArray() As Byte = New [Byte](CInt(_sr.BaseStream.Length - 1)) {}
                Dim _b As Integer = 0
                _sr.BaseStream.Read(_ByteArray, 0, CInt(_sr.BaseStream.Length))
                PDFData = _ByteArray

                _sr.Close()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' PDF form files are entered in Byte array and are 
    ''' concatenated into one resulting PDF form File. when filling
    ''' the resulting PDF the PDF fields correspond to those of the master
    ''' PDF.
    ''' </summary>
    ''' <param name="PDFFiles">An array of byte arrays of PDF forms to be concatenated into one PDF form.</param>
    ''' <param name="newPDFFile">The file name of the new Concatenated PDF File</param>
    Public Function PDFConcatenateForms2File( _
                     ByVal PDFFiles As Byte()(), _
                     ByVal newPDFFile As String _
                        ) As Boolean
        Dim _pdfform As String = newPDFFile
        Dim pr As iTextSharp.text.pdf.PdfReader
        Try
            ' FileMode.Create truncates newPDFFile before any input is parsed.
            Dim fs As New System.IO.FileStream(newPDFFile, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
            Dim Document As New iTextSharp.text.pdf.PdfCopyFields(fs)

            ' Null or zero-length byte arrays are skipped. Each remaining array must hold a
            ' complete PDF for PdfReader to parse it.
            For Each pdfFile As Byte() In PDFFiles
                If Not pdfFile Is Nothing Then
                    If pdfFile.Length > 0 Then

                        pr = New iTextSharp.text.pdf.PdfReader(pdfFile)
                        If Not pr Is Nothing Then
                            If Me.RemoveUsageRights Then
                                pr.RemoveUsageRights()  ' IMPORTANT!!!!
                            End If
                        End If
                        If Not pr Is Nothing Then Document.AddDocument(pr)
                    End If
                End If
            Next

            ' With CloseStream False, fs stays open after Document.Close(). It must be closed
            ' below before newPDFFile is reopened for reading.
            Document.Writer.CloseStream = False
            Document.Close()
            If Not fs Is Nothing Then
                fs.Close()
                Dim _sr As New StreamReader(newPDFFile)
                Dim _ByteArray() As Byte = New [Byte](CInt(_sr.BaseStream.Length - 1)) {}
                Dim _b As Integer = 0
                _sr.BaseStream.Read(_ByteArray, 0, CInt(_sr.BaseStream.Length))
                PDFData = _ByteArray

                _sr.Close()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' PDF form files are entered in a string array and are 
    ''' concatenated into one resulting PDF form. when filling
    ''' the resulting PDF the PDF fields correspond to those of the master
    ''' PDF.
    ''' </summary>
    ''' <param name="FileNames">An array of file names of PDF forms to be concatenated into one PDF form.</param>
    Public Function PDFConcatenateForms2Buf( _
                     ByVal FileNames() As String _
                    ) As Byte()

        Dim msPDF As New System.IO.MemoryStream
        Dim pr As iTextSharp.text.pdf.PdfReader
        Dim Document As New iTextSharp.text.pdf.PdfCopyFields(msPDF)
        Dim _pdfform As String
        Try
            ' Null or empty names are skipped. A read error on any file ends the call with
            ' Nothing.
            For Each _pdfform In FileNames
                If Not _pdfform Is Nothing Then
                    If _pdfform.Length > 0 Then
                        pr = New iTextSharp.text.pdf.PdfReader(_pdfform)
                        If Not pr Is Nothing Then
                            If Me.RemoveUsageRights Then
                                pr.RemoveUsageRights()  ' IMPORTANT!!!!
                            End If
                        End If
                        If Not pr Is Nothing Then Document.AddDocument(pr)
                    End If
                End If
            Next
            ' CloseStream False keeps msPDF open after Document.Close(), so its buffer can
            ' still be read below.
            Document.Writer.CloseStream = False  'avoids exception thrown when PDFstamp.Clos() called.
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
            Return Nothing
        End Try

        Try
            ' A failure in Close is logged but not returned. The bytes gathered so far are
            ' still returned.
            Document.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try

        Try
            If Not msPDF Is Nothing Then
                Dim msByteArray() As Byte
                msByteArray = GetUsedBytesOnly(msPDF)
                PDFData = msByteArray
                Return msByteArray
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2Buf", 2)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' PDF form files are entered in byte array and are 
    ''' concatenated into one resulting PDF form. when filling
    ''' the resulting PDF the PDF fields correspond to those of the master
    ''' PDF.
    ''' </summary>
    ''' <param name="PDFFiles">An array byte arrays to be concatenated into one PDF form.</param>
    Public Function PDFConcatenateForms2Buf( _
                     ByVal PDFFiles As Byte()()) As Byte()

        Dim msPDF As New System.IO.MemoryStream
        Dim pr As iTextSharp.text.pdf.PdfReader
        Dim Document As New iTextSharp.text.pdf.PdfCopyFields(msPDF)
        Dim _pdfform As Byte()
        Try
            ' Null or zero-length arrays are skipped. Each remaining array must hold a
            ' complete PDF.
            For Each _pdfform In PDFFiles
                If Not _pdfform Is Nothing Then
                    If _pdfform.Length > 0 Then
                        pr = New iTextSharp.text.pdf.PdfReader(_pdfform)
                        If Not pr Is Nothing Then
                            If Me.RemoveUsageRights Then
                                pr.RemoveUsageRights()  ' IMPORTANT!!!!
                            End If
                        End If
                        If Not pr Is Nothing Then Document.AddDocument(pr)
                    End If
                End If
            Next
            ' CloseStream False keeps msPDF open after Document.Close(), so its buffer can
            ' still be read below.
            Document.Writer.CloseStream = False  'avoids exception thrown when PDFstamp.Clos() called.
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
            Return Nothing
        End Try

        Try
            ' A failure in Close is logged but not returned. The bytes gathered so far are
            ' still returned.
            Document.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try

        Try
            If Not msPDF Is Nothing Then
                Dim msByteArray() As Byte
                msByteArray = GetUsedBytesOnly(msPDF)
                PDFData = msByteArray
                Return msByteArray
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFConcatenateForms2Buf", 2)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' MemoryStream.GetBuffer returns the whole internal buffer, including unused capacity past
    ''' Length. This scan walks back from the end to the last nonzero byte, and the result ends
    ''' with that byte. For example, in a 256-byte buffer whose last nonzero byte sits at index
    ''' 199, the result holds 200 bytes.
    ''' </summary>
    Private Function GetUsedBytesOnly(ByVal m As MemoryStream) As Byte()
        'Create a byte array to contain the data.
        Dim streamData() As Byte = m.GetBuffer
        Dim used As Integer = 0

        'Find the last byte of the buffer that is not zero
        For used = streamData.Length - 1 To 1 Step -1
            If streamData(used) <> 0 Then Exit For
        Next

        Dim tmp(used) As Byte
        Array.Copy(streamData, tmp, used + 1)
        Return tmp
    End Function
    ''' <summary>
    ''' Each FDF document is first merged into its own template in memory. The resulting PDFs
    ''' are then appended in array order into newPDFFile.
    ''' </summary>
    Public Function PDFMergeFDFConcatenateForms2File( _
            ByVal FDFDocs() As FDFDoc_Class, ByVal newPDFFile As String, Optional ByVal Flatten _
            As Boolean = False) As Boolean

        ' FileMode.Create truncates newPDFFile at once. On a later failure the file is left
        ' with partial or no content.
        Dim fs As New FileStream(newPDFFile, FileMode.Create, FileAccess.Write, FileShare.Write)
        Dim Document As New PdfCopyFields(fs)

        Dim pr As PdfReader

        Try
            ' ix advances in step with the For Each, so FDFDocs(ix) is always the same object
            ' as FDFDoc.
            Dim ix As Integer = 0
            For Each FDFDoc As FDFDoc_Class In FDFDocs
                ' Documents whose FDFGetFile is Nothing or empty are skipped and add no pages.
                If Not FDFDoc.FDFGetFile Is Nothing Then
                    If FDFDocs(ix).FDFGetFile.Length > 0 Then
                        Dim tmpMS As New System.IO.MemoryStream
                        Dim pdfByteArray() As Byte
                        pdfByteArray = PDFMergeFDF2Buf(FDFDocs(ix), FDFDocs(ix).FDFGetFile, Flatten, "")
                        tmpMS.Write(pdfByteArray, 0, pdfByteArray.Length)

                        ' A new PdfReader is built over the merged bytes for each document, so
                        ' every FDF's output is added as a separate document.
                        pr = New PdfReader(tmpMS.ToArray)
                        Document.AddDocument(pr)
                    End If
                End If
                ix += 1
            Next
            ' With CloseStream False, Document.Close() leaves fs open. It is closed explicitly
            ' below before the file is read back.
            Document.Writer.CloseStream = False
            Document.Close()

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 1)
            ' On failure fs is closed so that newPDFFile is not left locked, and False is
            ' returned.
            fs.Close()
            Return False
        End Try

        Try
            If Not fs Is Nothing Then
                fs.Close()
                ' The finished file is read back from disk to fill PDFData.
                Dim _sr As New StreamReader(newPDFFile)
                Dim _ByteArray() As Byte = New [Byte](CInt(_sr.BaseStream.Length - 1)) {}
                Dim _b As Integer = 0
                _sr.BaseStream.Read(_ByteArray, 0, CInt(_sr.BaseStream.Length))
                _sr.Close()
                PDFData = _ByteArray
                fs.Close()

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 2)
            fs.Close()
            Return False
        End Try
    End Function
End Class
