' Reads and writes image fields in the XDP form data held in the _FDF document array. The
' XDP_GetImageMime overloads find a field by name, and in one overload also by FieldNum. They
' search either the current document or a form fetched through XDPForm by name or number. They
' turn the MIME string kept in FieldValue(0) into an ImageFieldMime through XDP_IMAGE_MIME_TYPES,
' and fall back to JPG on any miss or error. The XDP_Add_ImageField overloads strip a trailing
' "[n]" index from the name, then either overwrite the first field whose name matches ignoring
' case or append a new LiveCycle image field holding the MIME string in FieldValue(0) and the
' image as Base64 in ImageBase64. Failures are recorded in _FDFErrors instead of being thrown.
Partial Public Class FDFDoc_Class

    Implements IDisposable

    ''' <summary>
    ''' Scans the current document (_CurFDFDoc) for the first field with a non-empty name equal to
    ''' FieldName, compared exactly when CaseSensitive is True and through LCase otherwise.
    ''' Appending "" turns a Nothing value into an empty string before the MIME lookup.
    ''' </summary>
    Public Function XDP_GetImageMime(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As ImageFieldMime
        Try
            ' With no field array, or when no name matches, control falls to the JPG return below
            ' and no not-found entry is logged, unlike the form-based overloads.
            If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                For Each fld As FDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        If Not String_IsNullOrEmpty(fld.FieldName) Then
                            If fld.FieldName & "" = FieldName Then
                                ' Only FieldValue(0) is read; a field whose FieldValue is Nothing
                                ' or empty throws here, and the Catch also returns JPG.
                                Return XDP_IMAGE_MIME_TYPES(fld.FieldValue(0) & "")
                            End If
                        End If
                    Else
                        If Not String_IsNullOrEmpty(fld.FieldName) Then
                            If LCase(fld.FieldName) & "" = LCase(FieldName) Then
                                Return XDP_IMAGE_MIME_TYPES(fld.FieldValue(0) & "")
                            End If
                        End If
                    End If
                Next
            End If
            Return ImageFieldMime.JPG
        Catch ex As Exception
            ' Any exception is logged as an internal error with its message and the caller still
            ' gets JPG, so a JPG result alone does not show whether the lookup succeeded.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return ImageFieldMime.JPG
        End Try
    End Function

    ''' <summary>
    ''' Runs the same search over the form returned by XDPForm(xdpFormName). An empty or missing
    ''' field array returns JPG at once without a not-found entry.
    ''' </summary>
    Public Function XDP_GetImageMime(ByVal FieldName As String, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As ImageFieldMime
        Dim objForm As FDFDocument = Nothing
        ' XDPForm is called outside the Try, so an exception raised inside it reaches the caller;
        ' if it returns Nothing, the member access below throws and is caught as an internal
        ' error.
        objForm = XDPForm(xdpFormName)
        Try
            If Not objForm.struc_FDFFields Is Nothing Then
                If objForm.struc_FDFFields.Length > 0 Then
                    For Each fld As FDFField In objForm.struc_FDFFields
                        If Not String_IsNullOrEmpty(fld.FieldName) Then
                            If CaseSensitive Then
                                If fld.FieldName & "" = FieldName Then
                                    Return XDP_IMAGE_MIME_TYPES(fld.FieldValue(0) & "")
                                End If
                            Else
                                If LCase(fld.FieldName) & "" = LCase(FieldName) Then
                                    Return XDP_IMAGE_MIME_TYPES(fld.FieldValue(0) & "")
                                End If
                            End If
                        End If
                    Next
                Else
                    Return ImageFieldMime.JPG
                End If
            Else
                Return ImageFieldMime.JPG
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return ImageFieldMime.JPG
        End Try
        ' Reached only when the loop ends without a match, so a FDFErcFieldNotFound entry is
        ' logged before JPG is returned.
        _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return ImageFieldMime.JPG
    End Function

    ''' <summary>
    ''' A field must match by name and also have FieldNum equal to FieldNumber. A name match with
    ''' another number is skipped and the scan goes on, so with two "Photo" fields numbered 0 and 1,
    ''' passing 1 returns the second one's MIME.
    ''' </summary>
    Public Function XDP_GetImageMime(ByVal FieldName As String, ByVal FieldNumber As Integer, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As ImageFieldMime
        Dim objForm As FDFDocument = Nothing
        objForm = XDPForm(xdpFormName)
        Try
            If Not objForm.struc_FDFFields Is Nothing Then
                If objForm.struc_FDFFields.Length > 0 Then
                    For Each fld As FDFField In objForm.struc_FDFFields
                        If Not String_IsNullOrEmpty(fld.FieldName) Then
                            If CaseSensitive Then
                                If fld.FieldName & "" = FieldName Then
                                    If fld.FieldNum = FieldNumber Then
                                        Return XDP_IMAGE_MIME_TYPES(fld.FieldValue(0) & "")
                                    End If
                                End If
                            Else
                                If LCase(fld.FieldName) & "" = LCase(FieldName) Then
                                    If fld.FieldNum = FieldNumber Then
                                        Return XDP_IMAGE_MIME_TYPES(fld.FieldValue(0) & "")
                                    End If
                                End If
                            End If
                        End If
                    Next
                Else
                    Return ImageFieldMime.JPG
                End If
            Else
                Return ImageFieldMime.JPG
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return ImageFieldMime.JPG
        End Try
        _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return ImageFieldMime.JPG
    End Function

    ''' <summary>
    ''' Follows the name-and-form overload, except the form is fetched by its number through
    ''' XDPForm(xdpFormNumber).
    ''' </summary>
    Public Function XDP_GetImageMime(ByVal FieldName As String, ByVal xdpFormNumber As Integer, Optional ByVal CaseSensitive As Boolean = False) As ImageFieldMime
        Dim objForm As FDFDocument = Nothing
        objForm = XDPForm(xdpFormNumber)
        Try
            If Not objForm.struc_FDFFields Is Nothing Then
                If objForm.struc_FDFFields.Length > 0 Then
                    For Each fld As FDFField In objForm.struc_FDFFields
                        If Not String_IsNullOrEmpty(fld.FieldName) Then
                            If CaseSensitive Then
                                If fld.FieldName & "" = FieldName Then
                                    Return XDP_IMAGE_MIME_TYPES(fld.FieldValue(0) & "")
                                End If
                            Else
                                If LCase(fld.FieldName) & "" = LCase(FieldName) Then
                                    Return XDP_IMAGE_MIME_TYPES(fld.FieldValue(0) & "")
                                End If
                            End If
                        End If
                    Next
                Else
                    Return ImageFieldMime.JPG
                End If
            Else
                Return ImageFieldMime.JPG
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return ImageFieldMime.JPG
        End Try
        _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return ImageFieldMime.JPG
    End Function

    ''' <summary>
    ''' Adds or replaces an image field from raw bytes, which ConvertToBase64String encodes before
    ''' storage. It always works on _FDF(0), the first document, while the Base64-string overload
    ''' uses _CurFDFDoc.
    ''' </summary>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal ImageMIME As ImageFieldMime, ByVal ImageFieldBytes As Byte(), Optional ByVal ReplaceField As Boolean = False)
        Dim intFieldNum As Integer = 0
        Dim intDoc As Integer
        Dim strOrigName As String
        Dim intTemp, intStart As Integer
        Dim intStart2 As Integer
        Dim blnFound As Boolean
        Try
            intTemp = 0
            intDoc = 0
            strOrigName = FieldName
            Try
                ' For "Photo[2]", LastIndexOf("[") is 5 and intStart is 6. LastIndexOf("]") is 7,
                ' so Substring(6, 1) gives "2" and intFieldNum is 2. A "[" at position 0 is
                ' ignored, and a missing "]" or a non-numeric index throws, leaving intFieldNum at
                ' 0.
                If FieldName.LastIndexOf("[") > 0 Then
                    intStart = FieldName.LastIndexOf("[") + 1
                    intFieldNum = CInt(FieldName.Substring(intStart, FieldName.LastIndexOf("]") - intStart))
                End If
            Catch ex As Exception
                intFieldNum = 0
            End Try
            Try
                ' The name is cut at the last "[", so "Photo[2]" becomes "Photo". "Photo[a]" also
                ' becomes "Photo" although its index fell back to 0. This stripped name is the one
                ' compared and stored.
                If FieldName.LastIndexOf("[") > 0 Then
                    intStart2 = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = strOrigName
            End Try
            ' The target document needs a FormName and the XDPForm DocType; otherwise an "XDP Form
            ' Needed" error is logged and nothing changes.
            If Not _FDF(intDoc).FormName Is Nothing Then
                If _FDF(intDoc).DocType = FDFDocType.XDPForm Then
                    If Not _FDF(intDoc).struc_FDFFields Is Nothing Then
                        blnFound = False
                        ' With ReplaceField, fields are compared by name only, ignoring case and
                        ' FieldNum, and only the first match is overwritten with the new MIME,
                        ' number, type, enabled flag and image. xField is not declared in this
                        ' method; it serves as scratch and is stored back into slot intIndex.
                        If ReplaceField Then
                            If Not _FDF(intDoc).struc_FDFFields Is Nothing Then
                                If _FDF(intDoc).struc_FDFFields.Length > 0 Then
                                    For intIndex As Integer = 0 To _FDF(intDoc).struc_FDFFields.Length - 1
                                        xField = _FDF(intDoc).struc_FDFFields(intIndex)
                                        ' Fields with a Nothing name are skipped because calling
                                        ' ToLower on them would throw.
                                        If Not xField.FieldName Is Nothing Then
                                            If FieldName.ToLower = xField.FieldName.ToLower Then
                                                xField.ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                                                xField.FieldEnabled = True
                                                xField.FieldNum = intFieldNum
                                                xField.FieldType = FieldType.FldLiveCycleImage
                                                xField.FieldValue = New String() {XDP_IMAGE_MIME_TYPES(ImageMIME)}
                                                _FDF(intDoc).struc_FDFFields(intIndex) = xField
                                                blnFound = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' A replacement ends the call here. Without ReplaceField, or when no name
                        ' matched, a new field is appended, so the same name can occur more than
                        ' once in the array.
                        If blnFound Then
                            Exit Sub
                        End If
                        ' ReDim Preserve with the current Length as upper bound grows the array by
                        ' one: 3 fields become 4, and the new field sits at index 3, the Length -
                        ' 1 used below.
                        ReDim Preserve _FDF(intDoc).struc_FDFFields(_FDF(intDoc).struc_FDFFields.Length)
                        ' FieldValue gets its single slot before FieldValue(0) is assigned;
                        ' swapping these steps would index an array that does not exist yet.
                        _FDF(intDoc).struc_FDFFields(_FDF(intDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                        _FDF(intDoc).struc_FDFFields(_FDF(intDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(intDoc).struc_FDFFields(_FDF(intDoc).struc_FDFFields.Length - 1).FieldNum = intFieldNum
                        _FDF(intDoc).struc_FDFFields(_FDF(intDoc).struc_FDFFields.Length - 1).FieldType = FieldType.FldLiveCycleImage
                        _FDF(intDoc).struc_FDFFields(_FDF(intDoc).struc_FDFFields.Length - 1).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                        _FDF(intDoc).struc_FDFFields(_FDF(intDoc).struc_FDFFields.Length - 1).FieldEnabled = True
                        _FDF(intDoc).struc_FDFFields(_FDF(intDoc).struc_FDFFields.Length - 1).ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                    Else
                        ' When the field array is Nothing, a one-element array is created only for
                        ' a non-empty name; an empty name adds nothing and logs no error.
                        If FieldName <> "" Then
                            _FDF(intDoc).struc_FDFFields = New FDFField(0) {}
                            _FDF(intDoc).struc_FDFFields(0).FieldValue = New String(0) {}
                            _FDF(intDoc).struc_FDFFields(0).FieldName = FieldName
                            _FDF(intDoc).struc_FDFFields(0).FieldNum = intFieldNum
                            _FDF(intDoc).struc_FDFFields(0).FieldType = FieldType.FldLiveCycleImage
                            _FDF(intDoc).struc_FDFFields(0).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                            _FDF(intDoc).struc_FDFFields(0).FieldEnabled = True
                            _FDF(intDoc).struc_FDFFields(0).ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                        End If
                    End If
                Else
                    _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
                End If
            Else
                _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
            End If
        Catch ex As Exception
            ' If a step such as the Base64 conversion throws after the array was grown, the new
            ' element stays in place with only the fields assigned so far, and the error is
            ' logged.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.XDP_Add_ImageField", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same add-or-replace flow on _CurFDFDoc. ImageFieldStringBase64 is stored into
    ''' ImageBase64 as given, with no conversion or check of its content.
    ''' </summary>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal ImageMIME As ImageFieldMime, ByVal ImageFieldStringBase64 As String, Optional ByVal ReplaceField As Boolean = False)
        Dim intFieldNum As Integer = 0
        Dim strOrigName As String
        Dim intTemp, intStart As Integer
        Dim intStart2 As Integer
        Dim blnFound As Boolean
        Try
            intTemp = 0
            strOrigName = FieldName
            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    intStart = FieldName.LastIndexOf("[") + 1
                    intFieldNum = CInt(FieldName.Substring(intStart, FieldName.LastIndexOf("]") - intStart))
                End If
            Catch ex As Exception
                intFieldNum = 0
            End Try
            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    intStart2 = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = strOrigName
            End Try
            ' Applies the same FormName and XDPForm DocType checks as the byte overload, here to
            ' the current document.
            If Not _FDF(_CurFDFDoc).FormName Is Nothing Then
                If _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm Then
                    If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                        blnFound = False
                        If ReplaceField Then
                            If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                                If _FDF(_CurFDFDoc).struc_FDFFields.Length > 0 Then
                                    For intIndex As Integer = 0 To _FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                                        xField = _FDF(_CurFDFDoc).struc_FDFFields(intIndex)
                                        If Not xField.FieldName Is Nothing Then
                                            If FieldName.ToLower = xField.FieldName.ToLower Then
                                                xField.ImageBase64 = ImageFieldStringBase64
                                                xField.FieldEnabled = True
                                                xField.FieldNum = intFieldNum
                                                xField.FieldType = FieldType.FldLiveCycleImage
                                                xField.FieldValue = New String() {XDP_IMAGE_MIME_TYPES(ImageMIME)}
                                                _FDF(_CurFDFDoc).struc_FDFFields(intIndex) = xField
                                                blnFound = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        If blnFound Then
                            Exit Sub
                        End If
                        ' Grows the array by one as in the byte overload. The new last element
                        ' then receives the stripped name, the parsed number, the image type, the
                        ' MIME string and the Base64 text.
                        ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length)
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldNum = intFieldNum
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType.FldLiveCycleImage
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = True
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).ImageBase64 = ImageFieldStringBase64
                    Else
                        If FieldName <> "" Then
                            _FDF(_CurFDFDoc).struc_FDFFields = New FDFField(0) {}
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue = New String(0) {}
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldName = FieldName
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldNum = intFieldNum
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldType = FieldType.FldLiveCycleImage
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0) = XDP_IMAGE_MIME_TYPES(ImageMIME)
                            _FDF(_CurFDFDoc).struc_FDFFields(0).FieldEnabled = True
                            _FDF(_CurFDFDoc).struc_FDFFields(0).ImageBase64 = ImageFieldStringBase64
                        End If
                    End If
                Else
                    _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
                End If
            Else
                _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
            End If
        Catch ex As Exception
            ' Errors are logged rather than rethrown, so the caller learns of a failure only
            ' through _FDFErrors.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.XDP_Add_ImageField", 1)
        End Try
    End Sub

End Class
