' Fills a series of form templates with data from FDFDoc_Class instances and joins the filled
' PDFs, in array order, into one output, either a file on disk or a byte array. Each entry is
' filled into bytes by PDFMergeFDF2Buf or PDFMergeXDP2Buf, wrapped in a PdfReader and appended to
' one iTextSharp PdfCopyFields writer; entries whose template source is missing or empty are
' skipped. After the loop the writer is closed, and the finished bytes are stored in PDFData as
' well as returned or reported by a Boolean. The file bytes are read back from the file, and the
' in-memory bytes are taken from the stream by GetUsedBytesOnly. Errors raised after the writer is
' created are caught and logged through _FDFErrors, so callers must check for a False or Nothing
' result and read the error list.
Imports System
Imports System.IO
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports System.Xml.XPath
Imports System.Drawing
Imports System.Web
Imports System.Security.Cryptography


Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Private Member Variables"
#End Region

#Region "PDF Merge Functions"

    ''' <summary>
    ''' Joins filled forms whose template is each document's own FDFGetFile, filling through
    ''' PDFMergeXDP2Buf, and writes the result to newPDFFile. Returns True once the finished file
    ''' has been read back into PDFData. Any exception in the loop closes the file and returns
    ''' False.
    ''' </summary>
    Public Function PDFMergeXDPConcatenateForms2File(ByVal FDFDocs As FDFDoc_Class(), ByVal newPDFFile As String, Optional ByVal Flatten As Boolean = False) As Boolean
        ' FileMode.Create truncates an existing file. This constructor sits outside the Try, so a
        ' bad path or a locked file throws to the caller instead of being logged.
        Dim fs As New FileStream(newPDFFile, FileMode.Create, FileAccess.Write, FileShare.Write)
        Dim writer As New PdfCopyFields(fs)
        Dim reader As PdfReader
        Try
            Dim docCount As Integer = 0
            For Each FDFDoc In FDFDocs
                ' The loop variable is used only for this test, and docCount indexes the same
                ' element below. A Nothing element throws here, which lands in the Catch and ends
                ' the whole run with False.
                If Not FDFDoc.FDFGetFile Is Nothing Then
                    If FDFDocs(docCount).FDFGetFile.Length > 0 Then
                        Dim msXDP As New MemoryStream
                        'Fill the form data into the PDF street
                        Dim tmp() As Byte = PDFMergeXDP2Buf(FDFDocs(docCount), FDFDocs(docCount).FDFGetFile, Flatten, "")
                        msXDP.Write(tmp, 0, tmp.Length)
                        ' The filled bytes are copied out with ToArray, so the stream's position
                        ' after Write does not matter to the reader.
                        reader = New PdfReader(msXDP.ToArray)
                        ' AddDocument appends the filled PDF's pages and form fields after those
                        ' already added, so the output order follows the FDFDocs order.
                        writer.AddDocument(reader)
                    End If
                End If
                ' docCount advances on every pass, skipped or not, so it stays equal to the loop
                ' element's index.
                docCount += 1
            Next
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 1)
            fs.Close()
            Return False
        End Try

        Try
            ' Closing the writer finishes the PDF on fs. CloseStream is still at its default here,
            ' so this also closes fs. A failure is only logged, so the read-back below still runs.
            writer.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try

        Try
            If Not fs Is Nothing Then
                fs.Close()

                ' The file is reopened after fs is closed, so the bytes read back are what reached
                ' the disk. The buffer is sized to the file length, for example indexes 0 to 4095
                ' for a 4096-byte file, and is filled by one Read call.
                Dim sr As New StreamReader(newPDFFile)
                Dim b(sr.BaseStream.Length - 1) As Byte
                Dim k As Integer = 0
                sr.BaseStream.Read(b, 0, sr.BaseStream.Length)
                'Close the final PDF Streamreader 
                sr.Close()
                ' The joined PDF is kept in PDFData on this instance, in addition to the file on
                ' disk.
                Me.PDFData = b
                fs.Close()

                PDFMergeXDPConcatenateForms2File = True
            Else
                PDFMergeXDPConcatenateForms2File = False
            End If
            writer.Writer.CloseStream = False
        Catch ex As Exception
            writer.Writer.CloseStream = False
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 2)
            fs.Close()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Joins filled forms where PDFFileNames(i) names the template for FDFDocs(i), merging the FDF
    ''' data through PDFMergeFDF2Buf. The output goes to newPDFFile and is also loaded into PDFData.
    ''' The loop runs over FDFDocs, so PDFFileNames needs at least as many entries; a shorter array
    ''' raises an index error that is logged and returns False.
    ''' </summary>
    Public Function PDFMergeFDFConcatenateForms2File(ByVal PDFFileNames() As String, ByVal FDFDocs As FDFDoc_Class(), ByVal newPDFFile As String, Optional ByVal Flatten As Boolean = False) As Boolean
        Dim fs As New FileStream(newPDFFile, FileMode.Create, FileAccess.Write, FileShare.Write)
        Dim writer As New PdfCopyFields(fs)
        Dim reader As PdfReader
        Try
            Dim docCount As Integer = 0
            For Each FDFDoc In FDFDocs
                ' A Nothing name skips the entry entirely, while an empty name falls through to
                ' the ElseIf, which uses the document's own FDFGetFile as the template. For
                ' example, names {"a.pdf", "", Nothing} give three candidates. The first is filled
                ' into a.pdf. The second uses FDFDocs(1).FDFGetFile if that is non-empty. The
                ' third is dropped.
                If Not PDFFileNames(docCount) Is Nothing Then
                    ' And does not short-circuit, but the outer test has already excluded Nothing,
                    ' so the Length call cannot fail here.
                    If Not PDFFileNames(docCount) Is Nothing And PDFFileNames(docCount).Length > 0 Then
                        Dim msPDF As New MemoryStream
                        'Fill the form data into the PDF street
                        Dim tmp() As Byte = PDFMergeFDF2Buf(FDFDocs(docCount), PDFFileNames(docCount), Flatten, "")
                        msPDF.Write(tmp, 0, tmp.Length)
                        ' The reader is given the stream itself, so it must be rewound to the
                        ' start after Write, or it would begin reading at the end.
                        If msPDF.CanSeek Then
                            msPDF.Position = 0
                        End If
                        reader = New PdfReader(msPDF)
                        writer.AddDocument(reader)
                    ElseIf Not FDFDocs(docCount) Is Nothing AndAlso Not FDFDocs(docCount).FDFGetFile Is Nothing Then
                        If FDFDocs(docCount).FDFGetFile.Length > 0 Then
                            Dim msPDF As New MemoryStream
                            'Fill the form data into the PDF street
                            Dim tmp() As Byte = PDFMergeFDF2Buf(FDFDocs(docCount), FDFDocs(docCount).FDFGetFile, Flatten, "")
                            msPDF.Write(tmp, 0, tmp.Length)
                            If msPDF.CanSeek Then
                                msPDF.Position = 0
                            End If
                            reader = New PdfReader(msPDF)
                            writer.AddDocument(reader)
                        End If
                    End If
                End If
                docCount += 1
            Next
            ' With CloseStream set to False, writer.Close below finishes the PDF without closing
            ' fs. The method then closes fs itself before reading the file back.
            writer.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 1)
            fs.Close()
            Return False
        End Try


        Try
            ' A close failure is only logged. The method still reads the file back and can return
            ' True with whatever was written.
            writer.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try

        Try
            If Not fs Is Nothing Then
                fs.Close()

                ' The closed output file is read back whole into PDFData, as in the overload
                ' above.
                Dim sr As New StreamReader(newPDFFile)
                Dim b(sr.BaseStream.Length - 1) As Byte
                Dim k As Integer = 0
                sr.BaseStream.Read(b, 0, sr.BaseStream.Length)
                'Close the final PDF Streamreader 
                sr.Close()
                Me.PDFData = b
                fs.Close()

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 2)
            fs.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the FDF overload with file names, except that each entry is filled through
    ''' PDFMergeXDP2Buf. A non-empty name is the template, an empty name falls back to
    ''' FDFDocs(i).FDFGetFile, and a Nothing name skips the entry.
    ''' </summary>
    Public Function PDFMergeXDPConcatenateForms2File(ByVal PDFFileNames() As String, ByVal FDFDocs As FDFDoc_Class(), ByVal newPDFFile As String, Optional ByVal Flatten As Boolean = False) As Boolean
        Dim fs As New FileStream(newPDFFile, FileMode.Create, FileAccess.Write, FileShare.Write)
        Dim writer As New PdfCopyFields(fs)

        Dim reader As PdfReader
        Try
            Dim docCount As Integer = 0
            For Each FDFDoc In FDFDocs
                If Not PDFFileNames(docCount) Is Nothing Then
                    If Not PDFFileNames(docCount) Is Nothing And PDFFileNames(docCount).Length > 0 Then
                        Dim msPDF As New MemoryStream
                        'Fill the form data into the PDF street
                        Dim tmp() As Byte = PDFMergeXDP2Buf(FDFDocs(docCount), PDFFileNames(docCount), Flatten, "")
                        msPDF.Write(tmp, 0, tmp.Length)
                        If msPDF.CanSeek Then
                            msPDF.Position = 0
                        End If
                        reader = New PdfReader(msPDF)
                        writer.AddDocument(reader)
                    ElseIf Not FDFDocs(docCount) Is Nothing AndAlso Not FDFDocs(docCount).FDFGetFile Is Nothing Then
                        If FDFDocs(docCount).FDFGetFile.Length > 0 Then
                            Dim msXDP As New MemoryStream
                            'Fill the form data into the PDF street
                            Dim tmp() As Byte = PDFMergeXDP2Buf(FDFDocs(docCount), FDFDocs(docCount).FDFGetFile, Flatten, "")
                            msXDP.Write(tmp, 0, tmp.Length)
                            If msXDP.CanSeek Then
                                msXDP.Position = 0
                            End If
                            reader = New PdfReader(msXDP.ToArray)
                            writer.AddDocument(reader)
                        End If
                    End If
                End If
                docCount += 1
            Next
            ' Keeps fs open through writer.Close so the explicit Close and read-back below control
            ' the file handle.
            writer.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 1)
            fs.Close()
            Return False
        End Try


        Try
            writer.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try

        Try
            If Not fs Is Nothing Then
                fs.Close()

                ' Reads the finished file back into PDFData once fs has released it.
                Dim sr As New StreamReader(newPDFFile)
                Dim b(sr.BaseStream.Length - 1) As Byte
                Dim k As Integer = 0
                sr.BaseStream.Read(b, 0, sr.BaseStream.Length)
                'Close the final PDF Streamreader 
                sr.Close()
                Me.PDFData = b
                fs.Close()

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 2)
            fs.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' In-memory counterpart of the file-based join. Each non-Nothing document with a non-empty
    ''' FDFGetFile is filled into that template through PDFMergeFDF2Buf, and the joined PDF is
    ''' returned and stored in PDFData.
    ''' </summary>
    Public Function PDFMergeFDFConcatenateForms2Buf(ByVal FDFDocs As FDFDoc_Class(), Optional ByVal Flatten As Boolean = False) As Byte()
        ' The output lives only in memory, so no file is created and nothing is left on disk on
        ' failure.
        Dim fsPDF As New MemoryStream
        Dim writer As New PdfCopyFields(fsPDF)
        Dim reader As PdfReader
        Try
            Dim docCount As Integer = 0
            For Each FDFDoc In FDFDocs
                ' AndAlso short-circuits, so a Nothing entry is skipped before FDFGetFile is
                ' touched.
                If Not FDFDocs(docCount) Is Nothing AndAlso FDFDocs(docCount).FDFGetFile.Length > 0 Then
                    Dim msPDF As New MemoryStream
                    'Fill the form data into the PDF street
                    Dim tmp() As Byte = PDFMergeFDF2Buf(FDFDocs(docCount), FDFDocs(docCount).FDFGetFile, Flatten, "")
                    msPDF.Write(tmp, 0, tmp.Length)
                    reader = New PdfReader(msPDF.ToArray)
                    'Merge the not filled PDF (FDFDoc.FDFReplaceFileREf=PDF file from template) to the filled PDF streeam
                    writer.AddDocument(reader)
                End If
                docCount += 1
            Next
            ' Keeping the stream open on close is what lets GetUsedBytesOnly still read fsPDF
            ' after writer.Close.
            writer.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 1)
            ' On a loop failure no partial output is returned, and PDFData keeps its previous
            ' value.
            Return Nothing
        End Try
        Try
            ' A close failure is only logged, so the bytes gathered so far are still extracted and
            ' returned.
            writer.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try
        Try
            If Not fsPDF Is Nothing Then
                ' The same array is both stored in PDFData and returned, so the caller and this
                ' instance share one buffer.
                Dim pdfbuf() As Byte = GetUsedBytesOnly(fsPDF)
                Me.PDFData = pdfbuf
                Return pdfbuf
            End If
            Return Nothing
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2Buf", 2)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the FDF in-memory version, but each document is filled through PDFMergeXDP2Buf, with
    ''' its own FDFGetFile as the template.
    ''' </summary>
    Public Function PDFMergeXDPConcatenateForms2Buf(ByVal FDFDocs As FDFDoc_Class(), Optional ByVal Flatten As Boolean = False) As Byte()
        Dim fsPDF As New MemoryStream
        Dim writer As New PdfCopyFields(fsPDF)
        Dim reader As PdfReader
        Try
            Dim docCount As Integer = 0
            For Each FDFDoc In FDFDocs
                If Not FDFDocs(docCount) Is Nothing AndAlso FDFDocs(docCount).FDFGetFile.Length > 0 Then
                    Dim msXDP As New MemoryStream
                    'Fill the form data into the PDF street
                    Dim tmp() As Byte = PDFMergeXDP2Buf(FDFDocs(docCount), FDFDocs(docCount).FDFGetFile, Flatten, "")
                    msXDP.Write(tmp, 0, tmp.Length)
                    reader = New PdfReader(msXDP.ToArray)
                    'Merge the not filled PDF (FDFDoc.FDFReplaceFileREf=PDF file from template) to the filled PDF streeam
                    writer.AddDocument(reader)
                End If
                docCount += 1
            Next
            ' Leaves fsPDF open after writer.Close so GetUsedBytesOnly can read it below.
            writer.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 1)
            Return Nothing
        End Try
        Try
            writer.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try
        Try
            If Not fsPDF Is Nothing Then
                ' The extracted bytes become both PDFData and the return value.
                Dim pdfbuf() As Byte = GetUsedBytesOnly(fsPDF)
                Me.PDFData = pdfbuf
                Return pdfbuf
            End If
            Return Nothing
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2Buf", 2)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loops over PDFFileNames rather than FDFDocs, so FDFDocs needs at least as many entries as
    ''' there are names. Unlike the file-writing overload, a Nothing name is not skipped: both
    ''' Nothing and empty names fall back to FDFDocs(i).FDFGetFile. The entry is dropped only when
    ''' that document is Nothing or its template is empty.
    ''' </summary>
    Public Function PDFMergeFDFConcatenateForms2Buf(ByVal PDFFileNames() As String, ByVal FDFDocs As FDFDoc_Class(), Optional ByVal Flatten As Boolean = False) As Byte()
        Dim fsPDF As New MemoryStream
        Dim writer As New PdfCopyFields(fsPDF)
        Dim reader As PdfReader
        Try
            Dim docCount As Integer = 0
            For Each xPDFFileName In PDFFileNames
                ' For example, with names {"x.pdf", Nothing} and two documents, entry 0 is filled
                ' into x.pdf. Entry 1 is filled into FDFDocs(1).FDFGetFile if that is non-empty.
                If Not (xPDFFileName Is Nothing) AndAlso xPDFFileName.Length > 0 Then
                    Dim msPDF As New MemoryStream
                    'Fill the form data into the PDF street
                    Dim tmp() As Byte = PDFMergeFDF2Buf(FDFDocs(docCount), xPDFFileName, Flatten, "")
                    msPDF.Write(tmp, 0, tmp.Length)
                    reader = New PdfReader(msPDF.ToArray)
                    'Merge the not filled PDF ( (FDFDoc.FDFGetFile must have content) to the filled PDF streeam
                    writer.AddDocument(reader)
                ElseIf Not FDFDocs(docCount) Is Nothing AndAlso FDFDocs(docCount).FDFGetFile.Length > 0 Then
                    Dim msPDF As New MemoryStream
                    'Fill the form data into the PDF street
                    Dim tmp() As Byte = PDFMergeFDF2Buf(FDFDocs(docCount), FDFDocs(docCount).FDFGetFile, Flatten, "")
                    msPDF.Write(tmp, 0, tmp.Length)
                    reader = New PdfReader(msPDF.ToArray)
                    'Merge the not filled PDF (FDFDoc.FDFReplaceFileREf=PDF file from template) to the filled PDF streeam
                    writer.AddDocument(reader)
                End If
                ' docCount advances even when an entry is skipped, which keeps each name paired
                ' with its document.
                docCount += 1
            Next
            ' Prevents writer.Close from closing fsPDF, which must still be readable for
            ' GetUsedBytesOnly.
            writer.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 1)
            Return Nothing
        End Try
        Try
            writer.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try
        Try
            If Not fsPDF Is Nothing Then
                ' The joined bytes are stored on this instance and returned as the same array.
                Dim pdfbuf() As Byte = GetUsedBytesOnly(fsPDF)
                Me.PDFData = pdfbuf
                Return pdfbuf
            End If
            Return Nothing
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2Buf", 2)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' XDP counterpart of the overload above: it loops over PDFFileNames and fills through
    ''' PDFMergeXDP2Buf. Nothing and empty names fall back to the document's own FDFGetFile, and
    ''' FDFDocs must have at least as many entries as there are names.
    ''' </summary>
    Public Function PDFMergeXDPConcatenateForms2Buf(ByVal PDFFileNames() As String, ByVal FDFDocs As FDFDoc_Class(), Optional ByVal Flatten As Boolean = False) As Byte()
        Dim fsPDF As New MemoryStream
        Dim writer As New PdfCopyFields(fsPDF)
        Dim reader As PdfReader
        Try
            Dim docCount As Integer = 0
            For Each xPDFFileName In PDFFileNames
                If Not (xPDFFileName Is Nothing) AndAlso xPDFFileName.Length > 0 Then
                    Dim msPDF As New MemoryStream
                    'Fill the form data into the PDF street
                    Dim tmp() As Byte = PDFMergeXDP2Buf(FDFDocs(docCount), xPDFFileName, Flatten, "")
                    msPDF.Write(tmp, 0, tmp.Length)
                    reader = New PdfReader(msPDF.ToArray)
                    'Merge the not filled PDF ( (FDFDoc.FDFGetFile must have content) to the filled PDF streeam
                    writer.AddDocument(reader)
                ElseIf Not FDFDocs(docCount) Is Nothing AndAlso FDFDocs(docCount).FDFGetFile.Length > 0 Then
                    Dim msXDP As New MemoryStream
                    'Fill the form data into the PDF street
                    Dim tmp() As Byte = PDFMergeXDP2Buf(FDFDocs(docCount), FDFDocs(docCount).FDFGetFile, Flatten, "")
                    msXDP.Write(tmp, 0, tmp.Length)
                    reader = New PdfReader(msXDP.ToArray)
                    'Merge the not filled PDF (FDFDoc.FDFReplaceFileREf=PDF file from template) to the filled PDF streeam
                    writer.AddDocument(reader)
                End If
                ' docCount is the shared index into both arrays, so it advances on every pass.
                docCount += 1
            Next
            ' Keeps fsPDF open through writer.Close for the extraction below.
            writer.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 1)
            Return Nothing
        End Try
        Try
            writer.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2File", 1)
        End Try
        Try
            If Not fsPDF Is Nothing Then
                ' GetUsedBytesOnly supplies the result, which is kept in PDFData and returned to
                ' the caller.
                Dim pdfbuf() As Byte = GetUsedBytesOnly(fsPDF)
                Me.PDFData = pdfbuf
                Return pdfbuf
            End If
            Return Nothing
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " + ex.Message, "FDFDoc.PDFConcatenateForms2Buf", 2)
            Return Nothing
        End Try
    End Function

#End Region

End Class
