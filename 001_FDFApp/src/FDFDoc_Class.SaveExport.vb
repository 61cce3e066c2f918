' Turns the loaded form data into saved output, and works out what kind of document a path, URL,
' string, byte array or stream holds. The FDF, XFDF and XML exports join WriteHead, WriteFields
' and WriteEnd in that order. The PDF exports hand back the stored PDFData bytes in one of several
' shapes. Determine_Type tests the leading text for known signatures and uses iText's PdfReader
' and XfaForm to tell XPDF from PDF. Most save methods run Determine_Type on FDFData first, so
' loaded PDF or XPDF content is saved as PDFData whatever format was requested; FDFSavetoFile goes
' by the requested format alone. Most failures are logged in _FDFErrors and come back as False or
' Nothing.
#Region "Imports"
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Net
Imports System.Xml
Imports System.IO
Imports System.Text
#End Region

Partial Public Class FDFDoc_Class
    Implements IDisposable

    '-----------------------------------------------------
    ' XFDFExportString
    '-----------------------------------------------------
    Private Function XFDFExportString() As String

        Dim sTEMP As String
        Dim ms As MemoryStream
        Dim wr As XmlTextWriter
        Dim sr As StreamReader
        Dim sXML As String

        ' Head, fields and end are joined in this order for the xFDF type. Every XFDF and XML
        ' export in this file passes False as the second argument of WriteHead and WriteEnd.
        sTEMP = WriteHead(FDFType.xFDF, False)   ' Get the XFDF from the FDF Class
        sTEMP += WriteFields(FDFType.xFDF)   ' Get the XFDF from the FDF Class
        sTEMP += WriteEnd(FDFType.xFDF, False)   ' Get the XFDF from the FDF Class

        ms = New MemoryStream(StrToByteArray(sTEMP))
        wr = New XmlTextWriter(ms, System.Text.Encoding.UTF8)

        ' The reader decodes the stream from its start, using UTF-8 unless a byte-order mark names
        ' another encoding, so the returned string is the decoded form of the bytes made above.
        sr = New StreamReader(ms)
        sXML = sr.ReadToEnd

        Return sXML

    End Function

    '-----------------------------------------------------
    ' XFDFExportBuffer
    '-----------------------------------------------------
    Private Function XFDFExportBuffer() As Char()

        Dim sTEMP As String

        ' Builds the same XFDF text as XFDFExportString but leaves the conversion to a char array
        ' to ExportBuffer.
        sTEMP = WriteHead(FDFType.xFDF, False)   ' Get the XFDF from the FDF Class
        sTEMP += WriteFields(FDFType.xFDF)   ' Get the XFDF from the FDF Class
        sTEMP += WriteEnd(FDFType.xFDF, False)   ' Get the XFDF from the FDF Class

        Return ExportBuffer(sTEMP)
    End Function

    '-----------------------------------------------------
    ' PDFExportString
    '-----------------------------------------------------
    Private Function PDFExportString() As String

        ' Decodes the stored PDF bytes with _defaultEncoding through ByteArray2String. If decoding
        ' throws, the error is logged there and Nothing comes back. FDFSave and FDFSavetoFile then
        ' treat that as an empty export, since VB compares Nothing equal to "".
        Return ByteArray2String(PDFData)

    End Function

    '-----------------------------------------------------
    ' PDFExportBuffer
    '-----------------------------------------------------
    Private Function PDFExportBuffer(Optional ByVal AppendSaves As Boolean = True) As Char()

        ' Goes through ByteArray2CharArray with its default omitReturn of True. Every byte 10 in
        ' PDFData is dropped, and each remaining byte becomes one char via Chr.
        Return ByteArray2CharArray(PDFData)

    End Function
    Private Function getEncodedString(ByVal str As String) As String
        ' Each char is narrowed to one byte, which throws for any char above 255. The bytes are
        ' then read back as ISO-8859-1, where byte n maps to code point n. The True flag still
        ' lets a leading byte-order mark override that choice.
        Dim stringStream As System.IO.MemoryStream = New System.IO.MemoryStream(StringCharToByteArray(str))
        Dim _encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("iso-8859-1")
        Dim sr As System.IO.StreamReader = Nothing
        Try
            sr = New System.IO.StreamReader(stringStream, _encoding, True)
        Catch ex As Exception
        Finally
            getEncodedString = sr.ReadToEnd()
            sr.Close()
        End Try
        Return getEncodedString
    End Function

    '-----------------------------------------------------
    ' PDFExportStream
    '-----------------------------------------------------
    Private Function PDFExportStream() As Stream

        ' Copies PDFData into a new MemoryStream through ByteArray2Stream; see there for where the
        ' stream's position ends up.
        Return ByteArray2Stream(PDFData)

    End Function


    '-----------------------------------------------------
    ' PDFExportByte
    '-----------------------------------------------------
    Private Function PDFExportByte() As Byte()

        ' Returns PDFData with no decoding and no line-feed removal, unlike PDFExportString and
        ' PDFExportBuffer.
        Return PDFData

    End Function

    '-----------------------------------------------------
    ' ReadStream
    '-----------------------------------------------------
    Private Function ReadStream(ByVal InStream As System.IO.Stream, Optional ByVal omitReturn As Boolean = True) As String

        Dim lngCount As Long
        Dim lngBytesRead As Integer
        Dim strTemp As String
        Dim lngLength As Long
        Dim strEndofString As String
        Dim strReturn As String
        Dim strRetString As String
        Dim inBytes() As Byte

        strTemp = ""
        ' ReDim takes an upper bound, not a count, so the array has Length + 1 elements and only
        ' the first Length are filled.
        lngLength = CInt(InStream.Length)

        ReDim inBytes(lngLength)

        Try

            ' read data from the stream into the byte array
            lngBytesRead = InStream.Read(inBytes, 0, lngLength)

            ' The caller's stream is closed once read, so it can't be used again after this call.
            InStream.Close()

            ' Each byte becomes one char through Chr; when omitReturn is True, the default, bytes
            ' equal to 10 are skipped. For bytes 65, 13, 10, 66 the result is A, a carriage
            ' return, then B, since only byte 10 is dropped.
            For lngCount = 0 To lngLength - 1

                ' convert each byte to a char
                If inBytes(lngCount) = 10 And omitReturn Then
                Else
                    'This line is taking a long time to execute
                    'revised to use + for string concatenation
                    strTemp += Chr(inBytes(lngCount))
                End If

            Next

            ReadStream = strTemp

        Catch ex As Exception

            ' On any failure the error is logged and Nothing is returned, not a partial string.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.ReadStream", 1)
            ReadStream = Nothing

        End Try

    End Function
    '-----------------------------------------------------
    ' ByteArray2String
    '-----------------------------------------------------
    Private Function ByteArray2String(ByVal bytearray As Byte(), Optional ByVal omitReturn As Boolean = True) As String
        ' Decodes the whole array in one call with _defaultEncoding, so line feeds are kept,
        ' unlike ByteArray2CharArray. A Nothing array makes GetString throw, which is logged and
        ' turned into Nothing.
        Try

            ' DefaultEncoding added as a property so the user can change the default values if needed.
            Return _defaultEncoding.GetString(bytearray)

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.ByteArray2String", 1)
            ByteArray2String = Nothing
        End Try
    End Function
    '-----------------------------------------------------
    ' ByteArray2CharArray
    '-----------------------------------------------------
    Private Function ByteArray2CharArray(ByVal bytearray As Byte(), Optional ByVal omitReturn As Boolean = True) As Char()
        Try
            Dim cCount As Long, iCount As Long
            Dim strTemp As String
            Dim strEncodeString As String, strReturnString As String
            cCount = 0
            iCount = 0
            strTemp = ""
            ' A Nothing array fails here; the Catch logs the exception and returns Nothing.
            iCount = bytearray.Length

            ' Same per-byte loop as ReadStream: line feeds are skipped when omitReturn is True and
            ' every other byte maps to one char through Chr, so the result can be shorter than the
            ' input.
            For cCount = 0 To iCount - 1

                ' convert each byte to a char
                If bytearray(cCount) = 10 And omitReturn Then
                Else
                    'This line is taking a long time to execute
                    'revised to use + for string concatenation
                    strTemp += Chr(bytearray(cCount))
                End If

            Next

            Return strTemp.ToCharArray()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.ByteArray2CharArray", 1)
            Return Nothing
        End Try
    End Function
    '-----------------------------------------------------
    ' ByteArray2Stream
    '-----------------------------------------------------
    Private Function ByteArray2Stream(ByVal Bytes As Byte()) As Stream

        Dim inBytes() As Byte
        Dim lngCount As Long, lngLength As Long
        Dim strTemp As String
        Dim ms As MemoryStream, wr As BinaryWriter

        ms = New MemoryStream

        strTemp = ""

        lngLength = Bytes.Length

        ReDim inBytes(lngLength)

        Try

            ' Write leaves Position at the end of the data (for example 10 after writing 10
            ' bytes), so a caller must set Position to 0 before reading the returned stream.
            ms.Write(Bytes, 0, lngLength)

            Return (ms)

        Catch ex As Exception

            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.WriteBytes", 1)
            Return Nothing

        End Try

    End Function
    '-----------------------------------------------------
    ' WriteStream
    '-----------------------------------------------------
    Private Function WriteStream(ByVal InStream As System.IO.Stream) As Byte()

        Dim lngCount As Long
        Dim lngBytesRead As Long
        Dim strTemp As String
        Dim lngLength As Long
        Dim strEndofString As String
        Dim strReturn As String
        Dim strRetString As String
        Dim inBytes() As Byte

        lngBytesRead = 0
        lngLength = 0
        strTemp = ""
        lngLength = CInt(InStream.Length)

        ' With the length used as upper bound, the array is one byte longer than the stream, and
        ' its last element stays 0 after the read.
        ReDim inBytes(lngLength)

        Try

            lngBytesRead = InStream.Read(inBytes, 0, lngLength)

            ' The input stream is closed after the read whether or not the caller still needs it.
            InStream.Close()

            Return (inBytes)

        Catch ex As Exception

            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.WriteBytes", 1)
            WriteStream = Nothing

        End Try

    End Function

    '-----------------------------------------------------
    ' StringCharToByteArray
    '-----------------------------------------------------
    Private Function StringCharToByteArray(ByVal str As String) As Byte()

        Dim chararray As Char() = str.ToCharArray
        Dim ret As Byte() = New Byte(chararray.Length - 1) {}
        For i As Integer = 0 To chararray.Length - 1
            ' Convert.ToByte takes each char's code, so "A" gives 65 and "é" gives 233. It throws
            ' OverflowException for any char above 255 rather than encoding it in several bytes.
            ret(i) = Convert.ToByte(chararray(i))
        Next
        Return ret
    End Function

    '-----------------------------------------------------
    ' StringToByteArray
    '-----------------------------------------------------
    Private Function StringToByteArray(ByVal str As String) As Byte()
        ' Parses text such as "65 66 67" into the bytes 65, 66, 67. Every token must be a decimal
        ' number from 0 to 255. An empty string, a double space or a trailing space produces an
        ' empty token, and Convert.ToByte throws on it.
        Dim cArray() As String = str.Split(" ") ' <- space-delimited
        Dim bArray(cArray.Length - 1) As Byte
        For i As Integer = 0 To cArray.Length - 1
            bArray(i) = Convert.ToByte(cArray(i))
        Next
        Return bArray

    End Function

    Private Function ByteArrayToString(ByVal b As Byte()) As String
        ' Uses _defaultEncoding like ByteArray2String but has no error handling, so any exception
        ' reaches the caller.
        Return _defaultEncoding.GetString(b)
    End Function
    Private Function ByteArrayToASCII(ByVal b As Byte()) As String
        Dim i As Integer
        Dim bld As New StringBuilder
        ' This is a dumb ASCII building routine just for illustration.
        ' Add space char to end if not final byte.
        For i = 0 To b.Length - 1
            ' Every byte but the last is followed by a space, and the last byte is dropped when it
            ' is 10. Bytes 72, 105, 10 give "H i ", and an empty array gives an empty string.
            If i <> b.Length - 1 Then
                bld.Append(Chr(b(i)) & " ")
            Else
                If b(i) <> 10 Then
                    bld.Append(Chr(b(i)))
                End If
            End If
        Next
        Return bld.ToString
    End Function

    '-----------------------------------------------------
    ' XMLExportByte
    '-----------------------------------------------------
    Private Function XMLExportByte() As Byte()

        Dim sTEMP As String

        ' XML export joins head, fields and end in the same order as XFDF but with FDFType.XML,
        ' and ExportByte converts the text.
        sTEMP = WriteHead(FDFType.XML, False)   ' Get the XML from the FDF Class
        sTEMP += WriteFields(FDFType.XML)   ' Get the XML from the FDF Class
        sTEMP += WriteEnd(FDFType.XML, False)   ' Get the XML from the FDF Class

        Return (ExportByte(sTEMP))
    End Function

    '-----------------------------------------------------
    ' XFDFExportStream
    '-----------------------------------------------------
    Private Function XFDFExportStream() As Stream

        Dim sTEMP As String

        ' Same XFDF text as the other XFDF exports, passed to ExportStream instead.
        sTEMP = WriteHead(FDFType.xFDF, False)   ' Get the XFDF from the FDF Class
        sTEMP += WriteFields(FDFType.xFDF)   ' Get the XFDF from the FDF Class
        sTEMP += WriteEnd(FDFType.xFDF, False)   ' Get the XFDF from the FDF Class

        Return (ExportStream(sTEMP))

    End Function

    '-----------------------------------------------------
    ' XFDFExportByte
    '-----------------------------------------------------
    Private Function XFDFExportByte() As Byte()

        Dim sTEMP As String

        sTEMP = WriteHead(FDFType.xFDF, False)   ' Get the XFDF from the FDF Class
        sTEMP += WriteFields(FDFType.xFDF)   ' Get the XFDF from the FDF Class
        sTEMP += WriteEnd(FDFType.xFDF, False)   ' Get the XFDF from the FDF Class

        Return (ExportByte(sTEMP))

    End Function
    ''---------------------------------------------------------------------
    ''' <summary>
    '''  Determine the type of input (FDF,PDF,XFDF etc.)
    ''' </summary>
    ''' <param name="PDFData">Either A String (File Path, Url), Array of Bytes or a Stream</param>
    ''' <returns>The Determined Type</returns>
    ''' <remarks></remarks>
    '''----------------------------------------------------------------------
    Public Function Determine_Type(ByVal PDFData As String) As FDFType
        ' The original argument is kept so that, if fetching or reading fails, the string itself
        ' is classified as content.
        Dim _OldPDF As String = PDFData
        Dim _RealPDFPath As String = ""
        Dim pdfstream As Byte() = Nothing
        Try

            ' The argument is tried first as a URL, then as a file path; if it is neither, it is
            ' treated as document text. For a URL or file, _RealPDFPath records the location so
            ' iText can reopen a PDF from there rather than from decoded text.
            If IsValidUrl(PDFData) Then
                Dim web As WebClient = New WebClient()


                ' OpenRead fetches the resource, and StreamReader decodes it as UTF-8 unless a
                ' byte-order mark says otherwise. Only the decoded text is used for the signature
                ' tests below.
                Dim strmReader As StreamReader = New StreamReader(web.OpenRead(PDFData))

                _RealPDFPath = PDFData

                PDFData = strmReader.ReadToEnd()
                strmReader.Close()

                pdfstream = Encoding.UTF8.GetBytes(PDFData)

            ElseIf File.Exists(PDFData) Then
                _RealPDFPath = PDFData

                Dim fs As FileStream = New FileStream(PDFData, FileMode.Open, FileAccess.Read, FileShare.Read)

                ' The file is read as text with the same default decoding; the signature tests
                ' below look only at its opening characters or search its text.
                Dim sr As StreamReader = New StreamReader(fs)

                PDFData = sr.ReadToEnd()

                pdfstream = Encoding.Unicode.GetBytes(PDFData)

                fs.Close()
            End If

        Catch ex As Exception
            ' Any failure falls back to the original string, which then ends in the unknown-type
            ' branch unless it starts with one of the signatures.
            PDFData = _OldPDF
        End Try

        ' Checks run in a fixed order: %FDF, %PDF, the XDP root element anywhere in the text, and
        ' last an XML declaration at the start. An XDP document that opens with <?xml
        ' version="1.0" is therefore reported as XDP, because the XDP test comes first.
        If PDFData.StartsWith("%FDF") = True Then
            Return FDFType.FDF

        ElseIf PDFData.StartsWith("%PDF") = True Then

            Dim reader As PdfReader
            ' With a known path or URL, iText reads the original bytes from there; otherwise the
            ' string itself goes to the PdfReader constructor.
            If (Not String_IsNullOrEmpty(_RealPDFPath)) Then

                reader = New PdfReader(_RealPDFPath)

            Else
                reader = New PdfReader(PDFData)
            End If

            ' XfaPresent chooses between XPDF and PDF; the reader is closed before either result
            ' is returned.
            Dim xfa As XfaForm = New XfaForm(reader)

            Dim xfaExists As Boolean
            xfaExists = False

            xfaExists = xfa.XfaPresent
            reader.Close()
            reader = Nothing
            xfa = Nothing
            If (xfaExists) Then

                Return FDFType.XPDF
            Else
                Return FDFType.PDF
            End If


        ElseIf InStr(PDFData, "<xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/""") <> 0 Then

            Return FDFType.XDP

        ElseIf PDFData.StartsWith("<?xml version=""1.0""") Then
            ' Among XML documents, any occurrence of "<xfdf", compared case-insensitively through
            ' CompareMethod.Text, makes the type xFDF. Anything else with the declaration is plain
            ' XML.
            If (InStrRev(PDFData, "<xfdf", , CompareMethod.Text) > 0) Then
                Return FDFType.xFDF
            Else
                Return FDFType.XML
            End If
        Else
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcBadFDF, "Error: Bad FDF/PDF or Unknown Data Type", "FDFApp.FDFType", 1)
            ' Unlike the Byte() and Stream overloads, which fall back to FDF, this one returns
            ' Nothing, which for the FDFType enum is its zero value.
            Return Nothing
        End If
    End Function

    ''' <summary>
    '''  Determine the type of input (FDF,PDF,XFDF etc.)
    ''' </summary>
    ''' <param name="PDFData">Either A String (File Path, Url), Array of Bytes or a Stream</param>
    ''' <returns>The Determined Type</returns>
    ''' <remarks></remarks>
    Public Function Determine_Type(ByVal PDFData As Byte()) As FDFType
        Dim TmpStr As String
        ' The bytes are decoded with DefaultEncoding only for the signature tests; PdfReader below
        ' gets the raw array, so this decoding never reaches iText.
        TmpStr = DefaultEncoding.GetString(PDFData)
        If TmpStr.ToString.StartsWith("%FDF") = True Then
            Return FDFType.FDF
        ElseIf TmpStr.ToString.StartsWith("%PDF") = True Then

            Dim reader As PdfReader
            reader = New PdfReader(PDFData)
            Dim xfa As XfaForm = New XfaForm(reader)

            Dim xfaExists As Boolean
            xfaExists = False

            xfaExists = xfa.XfaPresent
            reader.Close()
            reader = Nothing
            xfa = Nothing
            If (xfaExists) Then

                Return FDFType.XPDF
            Else
                Return FDFType.PDF
            End If

        ElseIf InStr(TmpStr.ToString, "<xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/""") <> 0 Then
            Return FDFType.XDP
        ElseIf TmpStr.ToString.StartsWith("<?xml version=""1.0""") Then
            If (InStrRev(TmpStr.ToString, "<xfdf", , CompareMethod.Text) > 0) Then
                Return FDFType.xFDF
            Else
                Return FDFType.XML
            End If
        Else
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcBadFDF, "Error: Bad FDF/PDF or Unknown Data Type", "FDFApp.FDFType", 1)
            ' Unknown data is logged as a bad FDF but still reported as FDFType.FDF. Callers that
            ' compare against PDF or XPDF therefore take their non-PDF path.
            Return FDFType.FDF
        End If
    End Function
    ''' <summary>
    '''  Determine the type of input (FDF,PDF,XFDF etc.)
    ''' </summary>
    ''' <param name="PDFData">Either A String (File Path, Url), Array of Bytes or a Stream</param>
    ''' <returns>The Determined Type</returns>
    ''' <remarks></remarks>
    Public Function Determine_Type(ByVal PDFData As Stream) As FDFType
        Dim TmpStr As String
        Dim pdfBytes As Byte()
        ' The whole stream is buffered so the same bytes can feed both the text tests and
        ' PdfReader. The caller's stream is then closed and can't be read again.
        Using ms As New MemoryStream()
            PDFData.CopyTo(ms)
            pdfBytes = ms.ToArray()
        End Using
        PDFData.Close()
        ' A fresh MemoryStream over the buffered bytes is decoded by ReadStream_New, which closes
        ' it, leaving pdfBytes intact for PdfReader.
        TmpStr = ReadStream_New(New MemoryStream(pdfBytes), False)

        If TmpStr.StartsWith("%FDF") = True Then
            Return FDFType.FDF
        ElseIf TmpStr.StartsWith("%PDF") = True Then

            Dim reader As PdfReader
            reader = New PdfReader(pdfBytes)
            Dim xfa As XfaForm = New XfaForm(reader)

            Dim xfaExists As Boolean
            xfaExists = False

            xfaExists = xfa.XfaPresent
            reader.Close()
            reader = Nothing
            xfa = Nothing
            If (xfaExists) Then
                Return FDFType.XPDF
            Else
                Return FDFType.PDF
            End If

        ElseIf InStr(TmpStr, "<xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/""") <> 0 Then

            Return FDFType.XDP

        ElseIf TmpStr.StartsWith("<?xml version=""1.0""") Then
            If (InStrRev(TmpStr, "<xfdf", , CompareMethod.Text) > 0) Then
                Return FDFType.xFDF
            Else
                Return FDFType.XML
            End If
        Else

            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcBadFDF, "Error: Bad FDF/PDF or Unknown Data Type", "FDFApp.FDFType", 1)
            ' default to FDF
            Return FDFType.FDF
        End If
    End Function


    Private Function ReadStream_New(ByVal InStream As System.IO.Stream, Optional ByVal omitReturn As Boolean = True) As String
        Dim lngCount As Long
        Dim strTemp As String
        Dim strEndofString As String
        Dim strReturn As String
        Dim strRetString As String

        Dim reader As StreamReader
        Dim lngLength As Long
        lngLength = 0
        ' StreamReader detects UTF-8, UTF-16 or UTF-32 from a byte-order mark and otherwise
        ' decodes as UTF-8. The read happens before the Try, so a decoding or I/O failure reaches
        ' the caller unlogged.
        reader = New StreamReader(InStream, True)
        strTemp = reader.ReadToEnd
        Try
            ' Closing the reader and the underlying stream means the caller's stream is finished
            ' after this call.
            reader.Close()
            InStream.Close()
            reader = Nothing
            InStream = Nothing
            Return strTemp

        Catch ex As Exception

            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.ReadStream", 1)
            Return strTemp
        End Try

    End Function

    Private Function ReadBytes(ByVal byteArray As Byte(), Optional ByVal omitReturn As Boolean = True) As String

        Dim lngCount As Long
        Dim strTemp As String
        Dim s As MemoryStream
        Dim sr As StreamReader
        Dim lngLength As Long

        lngLength = 0
        ' Same decoding as ReadStream_New, applied to a byte array wrapped in a MemoryStream.
        s = New MemoryStream(byteArray)

        sr = New StreamReader(s, True)
        strTemp = sr.ReadToEnd

        Try
            sr.Close()
            s.Close()
            s = Nothing
            sr = Nothing
            Return strTemp

        Catch ex As Exception

            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.ReadBytes_New", 1)
            Return strTemp

        End Try

    End Function

    '-----------------------------------------------------
    ' FDFSave
    ' Save the FDF file out to HD
    '-----------------------------------------------------
    Public Function FDFSave(ByVal FileName As String, Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Boolean
        Dim sFDF As String
        Dim ret As Boolean

        sFDF = ""

        Try
            ' If FDFData is classified as PDF or XPDF, the stored PDF bytes are saved as text
            ' regardless of eFDFType. When the first result is not PDF, Determine_Type runs a
            ' second time, so the input is examined twice.
            If Determine_Type(FDFData) = FDFType.PDF Then
                sFDF = PDFExportString()
            ElseIf Determine_Type(FDFData) = FDFType.XPDF Then
                sFDF = PDFExportString()
            Else
                ' For non-PDF data the format comes from eFDFType. PDF or XPDF requested here
                ' matches no case, so sFDF stays empty and the method returns False without
                ' logging.
                Select Case eFDFType
                    Case FDFType.FDF
                        sFDF = FDFExportString(AppendSaves)
                    Case FDFType.xFDF
                        sFDF = XFDFExportString()
                    Case FDFType.XML
                        sFDF = XMLExportString()
                    Case FDFType.XDP
                        sFDF = XDPExportString()
                End Select
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.FDFSave", 1)
            ' Exit Function returns the default value, False.
            Exit Function
        End Try


        ret = False
        Try
            ' An empty or Nothing export counts as failure, since VB compares Nothing equal to "".
            If sFDF <> "" Then
                Try
                    ' The file is overwritten with the text in _defaultEncoding, as FDFSavetoFile
                    ' writes it, so PDF data decoded with that encoding is saved byte for byte.
                    File.WriteAllBytes(FileName, _defaultEncoding.GetBytes(sFDF))

                    ret = True
                    Return ret
                Catch ex As Exception
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex.Message, "FDFApp.FDFSave", 1)
                    Return False
                End Try

            Else
                Return False
            End If

        Catch ex As Exception
            ' This Catch is followed by no Return, so the function ends with its default False.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.FDFSave", 1)
        End Try

    End Function


    '-----------------------------------------------------
    ' FDFSavetoFile
    ' Save the FDF file out to HD
    '-----------------------------------------------------
    Public Function FDFSavetoFile(ByVal FileName As String, Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Boolean
        Dim sFDF As String
        Dim ret As Boolean

        sFDF = ""

        Try
            ' Unlike FDFSave, the format comes only from eFDFType and FDFData is not inspected, so
            ' asking for PDF or XPDF exports PDFData whatever FDFData holds.
            Select Case eFDFType
                Case FDFType.PDF
                    sFDF = PDFExportString()
                Case FDFType.XPDF
                    sFDF = PDFExportString()
                Case FDFType.FDF
                    sFDF = FDFExportString(AppendSaves)
                Case FDFType.xFDF
                    sFDF = XFDFExportString()
                Case FDFType.XML
                    sFDF = XMLExportString()
                Case FDFType.XDP
                    sFDF = XDPExportString()
                Case Else
                    ' Any other FDFType value returns False without logging.
                    Return False
            End Select

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.FDFSaveatoFile", 1)
            Exit Function
        End Try

        ret = False
        Try
            If sFDF <> "" Then

                Try

                    Dim fs As FileStream
                    ' FileMode.Create truncates an existing file, and FileShare.None keeps other
                    ' handles off it until the Finally block closes the stream.
                    fs = New FileStream(FileName, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                    Try
                        ' The encoded export is written as it is; PDFData keeps what was loaded.
                        Dim fileBytes As Byte() = _defaultEncoding.GetBytes(sFDF)
                        With fs
                            .Write(fileBytes, 0, fileBytes.Length)
                        End With
                    Catch ex As Exception
                        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                        ' Return inside the Try still runs the Finally, so the stream is closed on
                        ' a write error too.
                        Return False
                    Finally
                        If (Not fs Is Nothing) Then
                            With fs
                                .Close()
                                .Dispose()
                            End With
                        End If
                    End Try

                    ret = True
                    Return ret
                Catch ex As Exception
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.FDFSavetoFile", 1)
                    Return False
                End Try

            Else
                ' An empty export is logged as a file-system error. No file is created or
                ' truncated, since the FileStream is opened only in the other branch.
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: File Path Error", "FDFApp.FDFSavetoFile", 1)
                Return False
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.FDFSavetoFile", 1)
        End Try

    End Function

    '-----------------------------------------------------
    ' FDFSavetoBuf
    ' Save the FDF file to a Byte Array
    '-----------------------------------------------------
    Public Function FDFSavetoBuf(Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Byte()
        Dim sFDF As String
        Dim tempByte As Byte()
        tempByte = Nothing
        sFDF = ""
        Try
            ' With FDFData present, PDF or XPDF input is exported as decoded PDF text and
            ' re-encoded below with the same _defaultEncoding; otherwise eFDFType alone picks the
            ' writer.
            If Not FDFData Is Nothing Then
                If Determine_Type(FDFData) = FDFType.PDF Then
                    sFDF = PDFExportString()
                ElseIf Determine_Type(FDFData) = FDFType.XPDF Then
                    sFDF = PDFExportString()
                Else
                    Select Case eFDFType
                        Case FDFType.FDF
                            sFDF = FDFExportString(AppendSaves)
                        Case FDFType.xFDF
                            sFDF = XFDFExportString()
                        Case FDFType.XML
                            sFDF = XMLExportString()
                        Case FDFType.XDP
                            sFDF = XDPExportString()
                    End Select
                End If
            Else
                ' temp resolution on pdfdata problem
                Select Case eFDFType
                    Case FDFType.FDF
                        sFDF = FDFExportString(AppendSaves)
                    Case FDFType.xFDF
                        sFDF = XFDFExportString()
                    Case FDFType.XML
                        sFDF = XMLExportString()
                    Case FDFType.XDP
                        sFDF = XDPExportString()
                End Select

            End If

            ' If eFDFType matches no case, sFDF stays empty and a zero-length array is returned
            ' rather than Nothing. Nothing comes back only when an exception is caught, which
            ' includes GetBytes rejecting a Nothing export.
            tempByte = _defaultEncoding.GetBytes(sFDF)

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.FDFSavetoBuf", 1)
            Return Nothing
        End Try
        Return tempByte
    End Function


    '-----------------------------------------------------
    ' FDFSavetoStream
    ' Save the FDF file to a Stream
    '-----------------------------------------------------
    Public Function FDFSavetoStream(Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Stream
        Dim sFDF As String
        sFDF = ""
        Try
            If Not FDFData Is Nothing Then
                If Determine_Type(FDFData) = FDFType.PDF Then
                    ' PDF and XPDF data come back as a stream over PDFExportByte's bytes with no
                    ' decoding step. FDFSavetoBuf, by contrast, round-trips them through
                    ' PDFExportString and _defaultEncoding.
                    Return New System.IO.MemoryStream(PDFExportByte())

                ElseIf Determine_Type(FDFData) = FDFType.XPDF Then
                    Return New System.IO.MemoryStream(PDFExportByte())
                Else
                    Select Case eFDFType
                        Case FDFType.FDF
                            sFDF = FDFExportString(AppendSaves)
                        Case FDFType.xFDF
                            sFDF = XFDFExportString()
                        Case FDFType.XML
                            sFDF = XMLExportString()
                        Case FDFType.XDP
                            sFDF = XDPExportString()
                    End Select
                End If
            Else
                ' temp resolution on pdfdata problem
                Select Case eFDFType
                    Case FDFType.FDF
                        sFDF = FDFExportString(AppendSaves)
                    Case FDFType.xFDF
                        sFDF = XFDFExportString()
                    Case FDFType.XML
                        sFDF = XMLExportString()
                    Case FDFType.XDP
                        sFDF = XDPExportString()
                End Select
            End If
            ' The text is encoded with _defaultEncoding and wrapped in a MemoryStream at position
            ' 0, ready to read. An empty export gives an empty stream, and a Nothing export makes
            ' GetBytes throw, so Nothing is returned.
            Return New System.IO.MemoryStream(_defaultEncoding.GetBytes(sFDF))

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.FDFSavetoBuf", 1)
            Return Nothing
        End Try
    End Function
    '''<summary>
    ''' Export the PDF to a Byte Array
    '''</summary>
    '''<returns>Byte Array containing PDF/XFA data</returns>
    Public Function PDFSavetoBuf(Optional ByVal eFDFType As FDFType = FDFType.PDF, Optional ByVal AppendSaves As Boolean = True) As Byte()

        Try
            ' Only PDF or XPDF data yields bytes; any other type reaches the final Return Nothing
            ' without logging.
            If Determine_Type(FDFData) = FDFType.PDF Then
                Return PDFExportByte()
            ElseIf Determine_Type(FDFData) = FDFType.XPDF Then
                Return PDFExportByte()
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.FDFSavetoBuf", 1)
            Return Nothing
        End Try
        Return Nothing
    End Function
    '''<summary>
    ''' Export the PDF to a Stream Type
    '''</summary>
    '''<returns>Stream Containing PDF/XFA data</returns>

    Public Function PDFSavetoStream(Optional ByVal eFDFType As FDFType = FDFType.PDF, Optional ByVal AppendSaves As Boolean = True) As Stream

        Try

            ' Same type test as PDFSavetoBuf, returning the bytes in a MemoryStream starting at
            ' position 0; other types give Nothing.
            If Determine_Type(FDFData) = FDFType.PDF Then
                Return New System.IO.MemoryStream(PDFExportByte())
            ElseIf Determine_Type(FDFData) = FDFType.XPDF Then
                Return New System.IO.MemoryStream(PDFExportByte())
            End If


        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.FDFSavetoBuf", 1)
            Return Nothing
        End Try
        Return Nothing
    End Function

End Class
