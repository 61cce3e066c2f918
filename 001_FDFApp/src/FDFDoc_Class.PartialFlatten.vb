' Produces flattened copies of PDF forms with iTextSharp, selects parsed form and field records
' from the _FDF array, downloads files over HTTP with chosen credentials, and decrypts
' symmetrically encrypted data. Every flatten overload follows the same path. It opens a
' PdfReader, with the owner password when one is given, and strips usage rights if
' RemoveUsageRights is set. It then registers names with PartialFormFlattening, sets
' FormFlattening and closes the stamper into a MemoryStream, and stores the output in PDFData
' before returning it as bytes, a file or a stream. The XDP lookups only read _FDF and grow their
' result arrays one slot at a time with ReDim Preserve. Flatten and lookup errors are logged
' through _FDFErrors and signalled by Nothing, False or a partial array, while the download and
' decrypt methods let exceptions reach the caller.
Imports iTextSharp
Imports System.IO


Partial Public Class FDFDoc_Class
    Implements System.IDisposable

#Region "PDF Functions"

    ''' <summary>
    ''' Flattens the PDF at path PDFForm in memory and returns the resulting bytes, also storing
    ''' them in PDFData; returns Nothing on empty input or on any logged stamping error.
    ''' </summary>
    Public Function PDFFlatten2Buf(ByVal PDFForm As String, ByVal ExcludedFields() As String, Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As Byte()
        'Object Vars
        Dim PDFReaderObject As iTextSharp.text.pdf.PdfReader 'PDF Form Object
        ' Only an empty string returns Nothing here; a Nothing PDFForm raises on .Length before
        ' any logging.
        If PDFForm.Length = 0 Then
            Return Nothing
        End If
        '-- 8/3/09: Added ownerPassword field
        If String_IsNullOrEmpty(ownerPassword) Then
            ' The reader is opened before the Try, so a missing file or a wrong owner password
            ' raises to the caller instead of being logged to _FDFErrors; a given password is
            ' turned into bytes with DefaultEncoding.
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm) 'New PDF Form
        Else
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword)) 'New PDF Form
        End If
        Dim PDFNewPDFStream As MemoryStream = New MemoryStream()
        Try
            If Not (PDFReaderObject Is Nothing) Then
                ' RemoveUsageRights is a class-level flag read on every flatten call, and it acts
                ' on the reader before the stamper copies it.
                If RemoveUsageRights = True Then
                    PDFReaderObject.RemoveUsageRights()
                End If
            End If

            ' The stamper writes the whole output document into the MemoryStream only when Close
            ' is called below, so the stream is empty until then.
            Dim PDFStamperObj As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(PDFReaderObject, PDFNewPDFStream)
            Dim s As String

            ' Each non-empty name is registered with PartialFormFlattening and empty or Nothing
            ' entries are skipped; in iTextSharp, once any name is registered, FormFlattening
            ' flattens only the registered fields instead of every field.
            If Not ExcludedFields Is Nothing Then
                For Each s In ExcludedFields
                    If Not String_IsNullOrEmpty(s) Then
                        PDFStamperObj.PartialFormFlattening(s)
                    End If
                Next
            End If
            ' With Flatten False the registered names have no flattening effect and the form stays
            ' fillable in the output.
            PDFStamperObj.FormFlattening = Flatten


            ' Stops the stamper's Close from closing the MemoryStream, so its bytes stay readable
            ' after the document is finished.
            PDFStamperObj.Writer.CloseStream = False
            PDFStamperObj.Close()

            If Not PDFNewPDFStream Is Nothing Then
                ' The result is kept in the shared PDFData as well as returned, so later calls on
                ' this instance see the last flattened document.
                Dim FDFTemp As Byte() = GetUsedBytesOnly(PDFNewPDFStream)
                PDFData = FDFTemp
                Return FDFTemp
            End If

            Return Nothing
        Catch ex As Exception
            ' Any failure from stamping onward is logged as a file-system error and reported to
            ' the caller only as Nothing.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2Buf", 1)
            Return Nothing
        End Try

    End Function

    'Copies PDF form contents to a new file. Doesn't remove previous form contents
    Public Function PDFFlatten2File(ByVal PDFForm As String, ByVal NewPDFPath As String, ByVal ExcludedFields() As String, Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As Boolean
        ' Same stamping steps as PDFFlatten2Buf, but the output is written to NewPDFPath and
        ' success is reported as True or False.
        Dim PDFReaderObject As iTextSharp.text.pdf.PdfReader
        'Var to Return True or False for File Write
        Dim PDFFlatten As Boolean

        ' Or evaluates both sides, so both arguments must be non-Nothing; either being empty
        ' returns False without touching the disk.
        If PDFForm.Length = 0 Or NewPDFPath.Length = 0 Then
            Return False
        End If

        '-- 8/3/09: Added ownerPassword field
        If String_IsNullOrEmpty(ownerPassword) Then
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm) 'New PDF Form
        Else
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword)) 'New PDF Form
        End If

        Dim PDFNewPDFStream As MemoryStream = New MemoryStream()
        Try
            If Not (PDFReaderObject Is Nothing) Then
                If RemoveUsageRights = True Then
                    PDFReaderObject.RemoveUsageRights()
                End If
            End If
            Dim PDFStamperObj As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(PDFReaderObject, PDFNewPDFStream)
            Dim s As String
            If Not ExcludedFields Is Nothing Then
                For Each s In ExcludedFields
                    If Not String_IsNullOrEmpty(s) Then
                        PDFStamperObj.PartialFormFlattening(s)
                    End If
                Next
            End If

            PDFStamperObj.FormFlattening = Flatten


            PDFStamperObj.Writer.CloseStream = False
            PDFStamperObj.Close()

            If Not PDFNewPDFStream Is Nothing Then
                'open files w/ proper permissions
                Dim fls1 As New FileStream(NewPDFPath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                ' FileMode.Create truncates any existing file at NewPDFPath before writing, so a
                ' failed write leaves it empty or partial; FileShare.None keeps other handles out
                ' until the Finally closes it.
                Try
                    If PDFNewPDFStream.CanSeek Then
                        PDFNewPDFStream.Position = 0
                    End If
                    ' ToArray copies the whole buffer regardless of Position, and the copy also
                    ' becomes the shared PDFData.
                    PDFData = PDFNewPDFStream.ToArray()
                    With fls1
                        .Write(PDFData, 0, PDFData.Length)
                    End With
                Catch ex As Exception
                    ' A write failure is logged here under "FileWrite" and returns False.
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                    Return False
                Finally
                    ' This Finally runs even when the Catch above returns False, so the file
                    ' handle is released on both paths.
                    If Not fls1 Is Nothing Then
                        With fls1
                            .Close()
                            .Dispose()
                        End With
                    End If
                End Try

                ' True means the PDF was stamped and written.
                PDFFlatten = True 'Flatten suceeded
            Else
                PDFFlatten = False 'Flatten failed
            End If
        Catch ex As Exception
            ' Errors from creating the stamper or opening the target file land here and give
            ' False.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2File", 1)
            PDFFlatten = False
        End Try

        Return PDFFlatten
    End Function
    'Flattens contents and write file from a byte array 
    Public Function PDFFlatten2File(ByVal PDFForm As Byte(), ByVal NewPDFPath As String, ByVal ExcludedFields() As String, Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As Boolean
        ' Byte-array twin of the path overload: the source PDF is parsed from memory, and the rest
        ' matches step for step.
        Dim PDFReaderObject As iTextSharp.text.pdf.PdfReader
        'Var to Return True or False for File Write
        Dim PDFFlatten As Boolean

        ' A Nothing PDFForm or NewPDFPath raises here rather than returning False.
        If PDFForm.Length = 0 Or NewPDFPath.Length = 0 Then
            Return False
        End If

        '-- 8/3/09: Added ownerPassword field
        If String_IsNullOrEmpty(ownerPassword) Then
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm) 'New PDF Form
        Else
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword)) 'New PDF Form
        End If

        Dim PDFNewPDFStream As MemoryStream = New MemoryStream()
        Try
            If Not (PDFReaderObject Is Nothing) Then
                If RemoveUsageRights = True Then
                    PDFReaderObject.RemoveUsageRights()
                End If
            End If
            ' The stamper reads from the in-memory reader and writes to a separate MemoryStream,
            ' so the input array is left as it was.
            Dim PDFStamperObj As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(PDFReaderObject, PDFNewPDFStream)
            Dim s As String
            If Not ExcludedFields Is Nothing Then
                For Each s In ExcludedFields
                    If Not String_IsNullOrEmpty(s) Then
                        PDFStamperObj.PartialFormFlattening(s)
                    End If
                Next
            End If

            PDFStamperObj.FormFlattening = Flatten


            PDFStamperObj.Writer.CloseStream = False
            PDFStamperObj.Close()

            If Not PDFNewPDFStream Is Nothing Then
                'open files w/ proper permissions
                Dim fls1 As New FileStream(NewPDFPath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                Try
                    If PDFNewPDFStream.CanSeek Then
                        PDFNewPDFStream.Position = 0
                    End If
                    PDFData = PDFNewPDFStream.ToArray()
                    With fls1
                        .Write(PDFData, 0, PDFData.Length)
                    End With
                Catch ex As Exception
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", 1)
                    Return False
                Finally
                    If Not fls1 Is Nothing Then
                        With fls1
                            .Close()
                            .Dispose()
                        End With
                    End If
                End Try

                ' Reached only after the write finished without an exception.
                PDFFlatten = True 'Flatten suceeded
            Else
                PDFFlatten = False 'Flatten failed
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2File", 1)
            PDFFlatten = False
        End Try

        Return PDFFlatten
    End Function

    ''' <summary>
    ''' Flattens a PDF held in a byte array and returns the MemoryStream itself, rewound to the
    ''' start; the caller owns it and should dispose it.
    ''' </summary>
    Public Function PDFFlatten2Stream(ByVal PDFForm As Byte(), ByVal ExcludedFields() As String, Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As IO.Stream
        Dim PDFReaderObject As iTextSharp.text.pdf.PdfReader

        If PDFForm.Length = 0 Then
            Return Nothing
        End If

        '-- 8/3/09: Added ownerPassword field
        If String_IsNullOrEmpty(ownerPassword) Then
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm) 'New PDF Form
        Else
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword)) 'New PDF Form
        End If

        Dim PDFFlattened2Stream As MemoryStream = New MemoryStream()
        Try
            If Not (PDFReaderObject Is Nothing) Then
                If RemoveUsageRights = True Then
                    PDFReaderObject.RemoveUsageRights()
                End If
            End If
            Dim PDFStamperObj As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(PDFReaderObject, PDFFlattened2Stream)
            Dim s As String
            If Not ExcludedFields Is Nothing Then
                For Each s In ExcludedFields
                    If Not String_IsNullOrEmpty(s) Then
                        PDFStamperObj.PartialFormFlattening(s)
                    End If
                Next
            End If
            PDFStamperObj.FormFlattening = Flatten 'Flatten Fields

            ' Needed here above all, because the stream is handed back open; if the stamper closed
            ' it, setting Position below would throw.
            PDFStamperObj.Writer.CloseStream = False
            PDFStamperObj.Close()

            If Not PDFFlattened2Stream Is Nothing Then
                ' PDFData receives a byte copy, while the stream returned below holds the same
                ' content for reading.
                PDFData = GetUsedBytesOnly(PDFFlattened2Stream)
                ' Rewinding lets the caller read from the first byte without seeking; the stamper
                ' left the position at the end.
                PDFFlattened2Stream.Position = 0
                Return PDFFlattened2Stream
            End If

            Return Nothing
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2Buf", 1)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Path-based twin of the byte-array stream overload; only the reader's source differs.
    ''' </summary>
    Public Function PDFFlatten2Stream(ByVal PDFForm As String, ByVal ExcludedFields() As String, Optional ByVal Flatten As Boolean = True, Optional ByVal ownerPassword As String = "") As IO.Stream
        Dim PDFFlattened2Stream As MemoryStream = New MemoryStream()
        Dim PDFReaderObject As iTextSharp.text.pdf.PdfReader

        If PDFForm.Length = 0 Then
            Return Nothing
        End If

        '-- 8/3/09: Added ownerPassword field
        If String_IsNullOrEmpty(ownerPassword) Then
            ' As in the other overloads, reader failures happen outside the Try and raise to the
            ' caller.
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm) 'New PDF Form
        Else
            PDFReaderObject = New iTextSharp.text.pdf.PdfReader(PDFForm, DefaultEncoding.GetBytes(ownerPassword)) 'New PDF Form
        End If
        Try
            If Not (PDFReaderObject Is Nothing) Then
                If RemoveUsageRights = True Then
                    PDFReaderObject.RemoveUsageRights()
                End If
            End If
            Dim PDFStamperObj As iTextSharp.text.pdf.PdfStamper = New iTextSharp.text.pdf.PdfStamper(PDFReaderObject, PDFFlattened2Stream)
            Dim s As String
            If Not ExcludedFields Is Nothing Then
                For Each s In ExcludedFields
                    If Not String_IsNullOrEmpty(s) Then
                        PDFStamperObj.PartialFormFlattening(s)
                    End If
                Next
            End If
            PDFStamperObj.FormFlattening = Flatten 'Flatten Fields

            PDFStamperObj.Writer.CloseStream = False
            PDFStamperObj.Close()

            If Not PDFFlattened2Stream Is Nothing Then
                PDFData = GetUsedBytesOnly(PDFFlattened2Stream)
                PDFFlattened2Stream.Position = 0
                Return PDFFlattened2Stream
            End If

            Return Nothing
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFFlatten2Stream", 1)
            Return Nothing
        End Try
    End Function

#End Region

#Region "XDP Functions"

    ''' <summary>
    ''' Collects FDFField records from the parsed forms in _FDF, filtered by form name, by a
    ''' semicolon-separated list of field names, or both; fields whose FieldName is Nothing are
    ''' never returned.
    ''' </summary>
    Public Function XDPGetFields(Optional ByVal FormName As String = "", Optional ByVal FieldNames As String = "") As FDFField()
        Dim XDPFieldCount As Integer
        Dim XDPReturnFields() As FDFField
        ' Starting with one slot means a search with no matches returns a one-element array
        ' holding the default FDFField, never an empty array or Nothing.
        ReDim XDPReturnFields(0)
        Try
            ' Concatenating with "" turns a Nothing FieldNames into "", so Nothing and empty both
            ' take the no-name branch.
            If String_IsNullOrEmpty(String.Concat(FieldNames, "")) Then
                'Return all Fields for form (multiple field names)
                If Not String_IsNullOrEmpty(FormName) Then

                    For formcounter As Integer = 0 To _FDF.Length - 1
                        If Not _FDF(formcounter).struc_FDFFields Is Nothing Then
                            For Each Field As FDFField In _FDF(formcounter).struc_FDFFields
                                If Not Field.FieldName Is Nothing Then
                                    ' Form names here are matched case-insensitively: FormName
                                    ' "form1" selects a form stored as "Form1" and returns every
                                    ' named field it holds.
                                    If _FDF(formcounter).FormName.ToLower = FormName.ToLower Then
                                        ReDim Preserve XDPReturnFields(XDPFieldCount)
                                        XDPReturnFields(XDPFieldCount) = Field
                                        XDPFieldCount = XDPFieldCount + 1
                                    End If
                                End If
                            Next
                        End If
                    Next

                    Return XDPReturnFields
                Else 'Return all fields from all forms (all field names, all form names)

                    ' With neither filter, fields from all forms come back in _FDF order, then
                    ' field order within each form.
                    For formcounter As Integer = 0 To _FDF.Length - 1
                        If Not _FDF(formcounter).struc_FDFFields Is Nothing Then
                            For Each Field As FDFField In _FDF(formcounter).struc_FDFFields
                                If Not Field.FieldName Is Nothing Then
                                    ReDim Preserve XDPReturnFields(XDPFieldCount)
                                    XDPReturnFields(XDPFieldCount) = Field
                                    XDPFieldCount = XDPFieldCount + 1
                                End If
                            Next
                        End If
                    Next

                    Return XDPReturnFields
                End If

            Else
                'Return all named fields for form (single or multiple field names)
                Dim j() As String = FieldNames.Split(";"c)
                'Parse fields
                XDPFieldCount = 0
                ' Results follow the order of the names in FieldNames, and a name found in several
                ' forms, or listed twice, adds one entry per match; names aren't trimmed, so "a;
                ' b" looks for " b".
                For Each s As String In j
                    For formcounter As Integer = 0 To _FDF.Length - 1
                        If Not _FDF(formcounter).struc_FDFFields Is Nothing Then
                            For Each Field As FDFField In _FDF(formcounter).struc_FDFFields
                                If Not Field.FieldName Is Nothing Then
                                    ' Field names are compared lowercased, and FormName with =
                                    ' as given. The default "" matches every form, as it does
                                    ' when no field names are given.
                                    If s.ToLower = Field.FieldName.ToLower = True And (FormName = "" Or FormName = _FDF(formcounter).FormName) Then
                                        ReDim Preserve XDPReturnFields(XDPFieldCount)
                                        XDPReturnFields(XDPFieldCount) = Field
                                        XDPFieldCount = XDPFieldCount + 1
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next

                Return XDPReturnFields
            End If
        Catch ex As Exception
            ' The partial result gathered before the error is returned alongside the logged error.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " & ex.Message, "FDFDoc.FDFGetFields", 1)
            Return XDPReturnFields
        End Try
    End Function

    ''' <summary>
    ''' Returns the FDFDocument entries whose FormName matches any of FormNames case-insensitively,
    ''' or every form that has fields when FormNames is Nothing.
    ''' </summary>
    Public Function XDPGetForms(Optional ByVal FormNames() As String = Nothing) As FDFDocument()
        Dim XDPFieldCount As Integer
        Dim XDPReturnForms As FDFDocument()
        ' As with XDPGetFields, no match yields a one-element array holding the default value.
        ReDim XDPReturnForms(0)

        Try
            If FormNames IsNot Nothing Then

                For formcounter As Integer = 0 To _FDF.Length - 1
                    ' Each form is checked against every name, so FormNames {"A", "a"} adds a form
                    ' named "A" twice; results keep _FDF order.
                    For Each form As String In FormNames
                        ' Forms whose struc_FDFFields is Nothing are skipped even when their name
                        ' matches.
                        If _FDF(formcounter).struc_FDFFields IsNot Nothing Then
                            If _FDF(formcounter).FormName.ToLower = form.ToLower Then
                                ReDim Preserve XDPReturnForms(XDPFieldCount)
                                XDPReturnForms(XDPFieldCount) = _FDF(formcounter)
                                XDPFieldCount += 1
                            End If
                        End If
                    Next
                Next

                Return XDPReturnForms

            Else
                'Return all fields from all forms (all field names, all form names)
                For formcounter As Integer = 0 To _FDF.Length - 1
                    If Not _FDF(formcounter).struc_FDFFields Is Nothing Then
                        ReDim Preserve XDPReturnForms(XDPFieldCount)
                        XDPReturnForms(XDPFieldCount) = _FDF(formcounter)
                        XDPFieldCount += 1
                    End If
                Next

                Return XDPReturnForms
            End If

        Catch ex As Exception
            ' A Nothing entry in FormNames raises on ToLower and lands here, returning the forms
            ' matched so far.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " & ex.Message, "FDFDoc.XDPGetForms", 1)
            Return XDPReturnForms

        End Try

    End Function

    ''' <summary>
    ''' Selects forms by their FormLevel path, matched case-insensitively; an exact match is always
    ''' returned, and deeper levels only when Include_Subforms is True.
    ''' </summary>
    Public Function XDPGetForm(ByVal FormXMLPath As String, Optional ByVal Include_Subforms As Boolean = False) As FDFDocument()
        Dim XDPFieldCount As Integer
        ' Seeded with a single Nothing, so a search with no matches returns {Nothing}.
        Dim XDPReturnForms As FDFDocument() = {Nothing}

        Try
            If Not String_IsNullOrEmpty(FormXMLPath) Then

                For Each FDFForm As FDFDocument In _FDF
                    If FDFForm.struc_FDFFields IsNot Nothing Then
                        ' Containment is a plain substring test: with path "form1.page1", both
                        ' "form1.page1.sub" and "xform1.page1" pass it and count as subforms.
                        If FDFForm.FormLevel.ToLower.Contains(FormXMLPath.ToLower) Then
                            If FDFForm.FormLevel.ToLower = FormXMLPath.ToLower Then
                                ReDim Preserve XDPReturnForms(XDPFieldCount)
                                XDPReturnForms(XDPFieldCount) = FDFForm
                                XDPFieldCount += 1
                            ElseIf Include_Subforms Then
                                ReDim Preserve XDPReturnForms(XDPFieldCount)
                                XDPReturnForms(XDPFieldCount) = FDFForm
                                XDPFieldCount += 1
                            End If
                        End If
                    End If
                Next

                Return XDPReturnForms

            Else
                'Return all fields from all forms (all field names, all form names)
                For formcounter As Integer = 0 To _FDF.Length - 1
                    ' An empty or Nothing path returns every form that has fields, as XDPGetForms
                    ' does with no names.
                    If Not _FDF(formcounter).struc_FDFFields Is Nothing Then
                        ReDim Preserve XDPReturnForms(XDPFieldCount)
                        XDPReturnForms(XDPFieldCount) = _FDF(formcounter)
                        XDPFieldCount += 1
                    End If
                Next

                Return XDPReturnForms
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " & ex.Message, "FDFDoc.XDPGetForms", 1)
            Return XDPReturnForms

        End Try

    End Function

#End Region

#Region "Encryption/Decryption"

    ''' <summary>
    ''' Downloads the resource at PDF_URL with the current process's default network credentials and
    ''' returns it as a MemoryStream rewound to the start.
    ''' </summary>
    Public Function Download_RestrictedFile(ByVal PDF_URL As String) As IO.Stream
        'Authentication - Anonymous Access Prohibited
        Dim myCredentialCache As System.Net.CredentialCache = New System.Net.CredentialCache

        Dim memstream = New MemoryStream
        Try
            Dim client As System.Net.WebClient = New System.Net.WebClient()
            ' Setting UseDefaultCredentials to True afterwards replaces Credentials with the
            ' default credentials again, so both lines give the same result.
            client.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
            client.UseDefaultCredentials = True
            ' DownloadData holds the whole response in memory before it is copied into the stream,
            ' so very large files need that much memory twice.
            Dim buffer As Byte() = client.DownloadData(PDF_URL)
            memstream.Write(buffer, 0, buffer.Length)
            memstream.Position = 0
            Return memstream

        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception with the same message and the original
            ' as InnerException, so callers can't catch WebException directly.
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Same download, authenticated with an explicit user name and password instead of the process
    ''' identity.
    ''' </summary>
    Public Function Download_RestrictedFile(ByVal PDF_URL As String, ByVal Username As String, ByVal Password As String) As IO.Stream
        'Authentication - Anonymous Access Prohibited
        Dim myCredentialCache As System.Net.CredentialCache = New System.Net.CredentialCache

        Dim memstream = New MemoryStream
        Try
            Dim client As System.Net.WebClient = New System.Net.WebClient()
            Dim nc As New System.Net.NetworkCredential(Username, Password)
            ' UseDefaultCredentials replaces Credentials, so it is set first.
            client.UseDefaultCredentials = False
            client.Credentials = nc

            Dim buffer As Byte() = client.DownloadData(PDF_URL)
            memstream.Write(buffer, 0, buffer.Length)

            memstream.Position = 0
            Return memstream

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Same as the user name and password overload, adding a domain for the NetworkCredential.
    ''' </summary>
    Public Function Download_RestrictedFile(ByVal PDF_URL As String, ByVal Username As String, ByVal Password As String, ByVal Domain As String) As IO.Stream
        'Authentication - Anonymous Access Prohibited
        Dim myCredentialCache As System.Net.CredentialCache = New System.Net.CredentialCache

        Dim memstream = New MemoryStream
        Try
            Dim client As System.Net.WebClient = New System.Net.WebClient()
            Dim nc As New System.Net.NetworkCredential(Username, Password, Domain)
            client.UseDefaultCredentials = False
            client.Credentials = nc
            Dim buffer As Byte() = client.DownloadData(PDF_URL)
            memstream.Write(buffer, 0, buffer.Length)

            memstream.Position = 0
            Return memstream

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Read in encrypted file data from a file
    ''' </summary>
    ''' <param name="EncryptedFilePath">Filepath of encrypted file</param>
    ''' <param name="EncryptionKey">Key used to decrypt the data (should be the same as used for encrypting)</param>
    ''' <returns>String of Decrypted Data</returns>
    Public Function FDFDecryptData2String(ByVal EncryptedFilePath As String, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As String
        ' Decrypts the whole file at EncryptedFilePath with a key built from EncryptionKey and
        ' returns the result via Encryption.Data.ToString; Rijndael is the default provider.
        Dim symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        Dim flsreader As System.IO.StreamReader = Nothing
        Dim RawDecryptedData As Encryption.Data

        Try
            ' Setting the key before Decrypt is required: the same string and provider used for
            ' encryption must be given here.
            symmetric.Key = New Encryption.Data(EncryptionKey) 'New symmetric key

            ' The StreamReader only opens the file; Decrypt reads its BaseStream directly, not
            ' through the reader.
            flsreader = New System.IO.StreamReader(EncryptedFilePath)
            RawDecryptedData = symmetric.Decrypt(flsreader.BaseStream)

        Finally
            ' There is no Catch, so a wrong key, bad data or missing file raises to the caller
            ' after the file is closed.
            If flsreader IsNot Nothing Then flsreader.Close()

        End Try

        Return RawDecryptedData.ToString

    End Function

    ''' <summary>
    ''' In-memory variant: the encrypted bytes are wrapped in a MemoryStream, which is closed once
    ''' decryption ends.
    ''' </summary>
    Public Function FDFDecryptData2String(ByVal EncryptedFile As Byte(), ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As String
        Dim symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        Dim fls As System.IO.MemoryStream = Nothing
        Dim RawDecryptedData As Encryption.Data

        Try
            symmetric.Key = New Encryption.Data(EncryptionKey) 'New symmetric key
            fls = New MemoryStream(EncryptedFile)
            RawDecryptedData = symmetric.Decrypt(fls)

        Finally
            If fls IsNot Nothing Then fls.Close()

        End Try

        Return RawDecryptedData.ToString

    End Function

    ''' <summary>
    ''' Closing the StreamReader in Finally also closes the caller's EncryptedFile stream, so it
    ''' can't be reused after this call.
    ''' </summary>
    Public Function FDFDecryptData2String(ByVal EncryptedFile As System.IO.Stream, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As String
        Dim symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        Dim fls As System.IO.StreamReader = Nothing
        Dim RawDecryptedData As Encryption.Data

        Try
            symmetric.Key = New Encryption.Data(EncryptionKey) 'New symmetric key

            fls = New System.IO.StreamReader(EncryptedFile)


            RawDecryptedData = symmetric.Decrypt(fls.BaseStream)

        Finally
            If fls IsNot Nothing Then fls.Close()

        End Try

        Return RawDecryptedData.ToString

    End Function

    ''' <summary>
    ''' Same as the path-based FDFDecryptData2String, but it returns the decrypted bytes without
    ''' converting them to text.
    ''' </summary>
    Public Function FDFDecryptData2Bytes(ByVal EncryptedFilePath As String, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Byte()
        Dim symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        Dim flsreader As System.IO.StreamReader = Nothing
        Dim RawDecryptedData As Encryption.Data

        Try
            symmetric.Key = New Encryption.Data(EncryptionKey) 'New symmetric key

            flsreader = New System.IO.StreamReader(EncryptedFilePath)
            RawDecryptedData = symmetric.Decrypt(flsreader.BaseStream)

        Finally
            If flsreader IsNot Nothing Then flsreader.Close()

        End Try

        Return RawDecryptedData.Bytes

    End Function

    ''' <summary>
    ''' Byte-array variant returning raw decrypted bytes; errors propagate after the MemoryStream is
    ''' closed.
    ''' </summary>
    Public Function FDFDecryptData2Bytes(ByVal EncryptedFile As Byte(), ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Byte()
        Dim symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        Dim fls As System.IO.MemoryStream = Nothing
        Dim RawDecryptedData As Encryption.Data

        Try
            symmetric.Key = New Encryption.Data(EncryptionKey) 'New symmetric key
            fls = New MemoryStream(EncryptedFile)
            RawDecryptedData = symmetric.Decrypt(fls)

        Finally
            If fls IsNot Nothing Then fls.Close()

        End Try

        Return RawDecryptedData.Bytes

    End Function

    ''' <summary>
    ''' Decrypts EncryptedFile and writes the plaintext to FilePath; as with the other Stream
    ''' overload, the input stream is closed afterwards.
    ''' </summary>
    Public Function FDFDecryptData2File(ByVal FilePath As String, ByVal EncryptedFile As System.IO.Stream, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Boolean
        Dim symmetric As New Encryption.Symmetric(EncryptionProvider, True)

        Dim fls As System.IO.StreamReader = Nothing
        Dim RawDecryptedData As Encryption.Data

        Try
            symmetric.Key = New Encryption.Data(EncryptionKey) 'New symmetric key

            ' Decryption happens before the output file is created, so a decryption failure raises
            ' without touching FilePath.
            fls = New System.IO.StreamReader(EncryptedFile)
            RawDecryptedData = symmetric.Decrypt(fls.BaseStream)

        Finally
            If fls IsNot Nothing Then fls.Close()

        End Try

        ' FileMode.Create overwrites an existing file, and opening it is outside the Try, so an
        ' open failure raises instead of returning False.
        Dim fsW As System.IO.FileStream = New System.IO.FileStream(FilePath, IO.FileMode.Create)
        Try
            fsW.Write(RawDecryptedData.Bytes, 0, RawDecryptedData.Bytes.Length)
        Catch ex As Exception
            ' A write failure returns False; closing again in Finally does no harm, since a second
            ' Close on a FileStream does nothing.
            fsW.Close()
            Return False
        Finally
            fsW.Close()
        End Try

        Return True

    End Function

#End Region

End Class
