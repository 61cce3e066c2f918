' Adds or updates fields in the per-form field arrays held in _FDF, and sends finished files to a
' browser as downloads. The three XDPAddField overloads follow one path. Each picks a form slot,
' reads an index from a trailing "[n]" in the field name or counts same-named fields, and strips
' that suffix. It then either overwrites the first matching field or appends a new entry by
' growing struc_FDFFields by one. The overloads differ in how the slot is chosen (FormNumber or
' _CurFDFDoc) and whether a match also needs a field number. Failures are logged through
' _FDFErrors, not thrown.
Imports System.Runtime.InteropServices
Imports System.Web.UI
Imports System.Web.HttpServerUtility
Imports System.Web.UI.Page
Imports System.Drawing.Color
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging

Partial Public Class FDFDoc_Class
    Implements IDisposable

    ''' <summary>
    ''' Writes FieldValue into form FormNumber, falling back to form 0 when that slot has no
    ''' FormName. With ReplaceField True, the first existing field whose name matches
    ''' case-insensitively is overwritten and nothing is appended. With ReplaceField False, a new
    ''' entry is always appended, and its FieldNum comes from the "[n]" suffix or from a count of
    ''' existing fields with the same name.
    ''' </summary>
    Public Sub XDPAddField(ByVal FieldName As String, ByVal FieldValue As String, ByVal FormNumber As Integer, Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        ' This is the FieldNum given to an appended entry. It stays 0 when ReplaceField is True,
        ' because the number is only worked out in the Not ReplaceField branch below.
        Dim declaredFieldNum As Integer = 0
        Dim intFieldNum As Integer = 0
        Try
            Dim strFieldName As String
            Dim intPos As Integer = 0
            Dim intJ As Integer = 0
            ' An empty _FDF means there is no form to write into, so the call returns without
            ' logging. A FormNumber past the end of _FDF throws on the next line and is logged by
            ' the outer Catch.
            If _FDF.Length > 0 Then
                If Not (_FDF(FormNumber).FormName Is Nothing) Then
                    FormNumber = FormNumber
                Else
                    ' A slot without a FormName sends the field to form 0 instead. If form 0 also
                    ' has no FormName, the check further down leaves everything unchanged.
                    FormNumber = 0
                End If
            Else
                Exit Sub
            End If
            ' The full name, suffix included, is kept so it can be restored if stripping the
            ' suffix fails.
            strFieldName = FieldName

            Try
                If Not ReplaceField Then
                    'GET FIELD NUMBER IF ANY
                    If FieldName.LastIndexOf("[") > 0 Then
                        ' For "Qty[2]", LastIndexOf("[") is 3, so intPos is 4 and the substring of
                        ' length 5 - 4 = 1 is "2", giving declaredFieldNum 2. A "[" at position 0
                        ' is not taken as a suffix, because the test needs an index above 0.
                        intPos = FieldName.LastIndexOf("[") + 1
                        ' A missing "]" gives a negative length, and non-numeric text fails the
                        ' Integer conversion. Both throw, and the Catch below sets the number to
                        ' 0.
                        declaredFieldNum = CType((FieldName.Substring(intPos, FieldName.LastIndexOf("]") - intPos)), Integer)
                    Else
                        'GET LAST AVIALABLE FIELD NUMBER
                        For Each xField As FDFField In _FDF(FormNumber).struc_FDFFields
                            If Not (xField.FieldName Is Nothing) Then
                                If xField.FieldName = FieldName Then
                                    declaredFieldNum += 1
                                End If
                            End If
                        Next
                    End If
                End If
            Catch objException As Exception
                declaredFieldNum = 0
            End Try
            Try
                'CLEAR THE FIELD NAME.  
                If FieldName.LastIndexOf("[") > 0 Then
                    intPos = FieldName.LastIndexOf("[") + 1
                    ' Everything from the last "[" on is dropped, so "Qty[2]" is stored and
                    ' matched as "Qty". The index survives only in FieldNum.
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch objException As Exception
                FieldName = strFieldName
            End Try

            ' Fields are only added to a slot that has a FormName.
            If Not (_FDF(FormNumber).FormName Is Nothing) Then
                ' A form whose field array is still Nothing goes to the Else branch, which creates
                ' the array with this field as its only entry.
                If Not (_FDF(FormNumber).struc_FDFFields Is Nothing) Then
                    'CHECK IF REPLACE FIELD
                    Dim blnFound As Boolean = False
                    If ReplaceField Then
                        If Not (_FDF(FormNumber).struc_FDFFields Is Nothing) Then
                            'IF FIELD ALREADY EXISTS THEN REPLACE VALUE AND ENABLED.  
                            If _FDF(FormNumber).struc_FDFFields.Length > 0 Then
                                Dim intFld As Integer = 0
                                ' For Each gives no position, so intFld counts along to record
                                ' where the edited copy must be written back.
                                For Each xField In _FDF(FormNumber).struc_FDFFields
                                    If Not (xField.FieldName Is Nothing) Then
                                        ' Matching ignores case and uses the stripped name, so
                                        ' "qty[5]" replaces an existing "Qty". Only the first
                                        ' match is changed, and its FieldNum is kept.
                                        If FieldName.ToLower = xField.FieldName.ToLower Then
                                            ' Replaced values are stored as one string, without
                                            ' the multi-select wrapping that appended values get.
                                            xField.FieldValue = New String() {FieldValue}
                                            xField.FieldEnabled = FieldEnabled
                                            xField.FieldType = FieldType
                                            ' The edit was made on the loop variable, so it is
                                            ' stored by assigning it back into the array at
                                            ' intFld.
                                            _FDF(FormNumber).struc_FDFFields(intFld) = xField
                                            blnFound = True
                                            Exit For
                                        End If
                                    End If
                                    intFld += 1
                                Next
                            End If
                        End If
                    End If
                    ' A replaced field ends the call. Appending happens only when no match was
                    ' found or ReplaceField is False.
                    If blnFound Then
                        Exit Sub
                    End If
                    ' Grows the array by one while keeping existing entries. The new entry is
                    ' always the last one, at Length - 1, which the following lines address.
                    ReDim Preserve _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length)
                    _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldName = FieldName
                    _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldType = FieldType
                    _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldNum = declaredFieldNum
                    ' Gives the new entry a one-slot value array before the Select fills slot 0.
                    ReDim _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldValue(0)
                    Dim strField As String = ""
                    Dim strMultiSelect As String = ""
                    ' A FieldType other than the three listed leaves FieldValue(0) as Nothing and
                    ' FieldEnabled unset on the new entry.
                    Select Case FieldType
                        Case FieldType.FldMultiSelect
                            If FieldValue.Split("|"c).Length > 0 Then
                                For Each strField In FieldValue.Split("|"c)
                                    ' Each "|"-separated item is wrapped in parentheses and the
                                    ' pieces are joined: "Red|Blue" becomes "(Red)(Blue)", and an
                                    ' empty FieldValue becomes "()".
                                    strMultiSelect = strMultiSelect & "(" & strField & ")"
                                Next
                                ReDim _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldValue(0)
                                _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldValue(0) = strMultiSelect
                                _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled

                            Else
                                ReDim _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldValue(0)
                                _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                                _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                            End If
                        Case FieldType.FldOption
                            ReDim _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldValue(0)
                            _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                            _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                        Case FieldType.FldTextual
                            ReDim _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldValue(0)
                            _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                            _FDF(FormNumber).struc_FDFFields(_FDF(FormNumber).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                    End Select
                Else
                    ' An empty name adds nothing. In this branch the value gets no multi-select
                    ' wrapping and FieldNum is not set.
                    If FieldName <> "" Then
                        ReDim _FDF(FormNumber).struc_FDFFields(0)
                        ReDim _FDF(FormNumber).struc_FDFFields(0).FieldValue(0)
                        _FDF(FormNumber).struc_FDFFields(0).FieldName = FieldName
                        ' Stored as given, like the append branch above. The writers escape it.
                        _FDF(FormNumber).struc_FDFFields(0).FieldValue(0) = FieldValue
                        _FDF(FormNumber).struc_FDFFields(0).FieldType = FieldType
                        _FDF(FormNumber).struc_FDFFields(0).FieldEnabled = FieldEnabled
                    End If
                End If
            End If  'FORM EMPTY
            intJ = 0
        Catch ex_f_v2 As Exception
            ' Any exception, including an out-of-range FormNumber, is recorded in _FDFErrors and
            ' the call returns normally. Callers must check the error list to learn of a failure.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " + ex_f_v2.Message, "FDFDoc.FDFAddField", 1)

        End Try
    End Sub

    ''' <summary>
    ''' Uses the same add-or-replace logic as the FormNumber overload, but always targets the
    ''' current document slot _CurFDFDoc. Unlike that overload, a slot without a FormName ends the
    ''' call instead of falling back to form 0.
    ''' </summary>
    Public Sub XDPAddField(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        Dim declaredFieldNum As Integer = 0
        Try
            Dim strFieldName As String
            Dim intPos As Integer = 0
            Dim intJ As Integer = 0
            Dim intFormNum As Integer = 0
            ' An empty _FDF, or a current slot with no FormName, returns without adding anything
            ' or logging.
            If _FDF.Length > 0 Then
                If Not (_FDF(_CurFDFDoc).FormName Is Nothing) Then
                    ' Both DocType branches pick the same slot, so XDP and other forms are handled
                    ' alike.
                    If _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm Then
                        intFormNum = _CurFDFDoc
                    Else
                        intFormNum = _CurFDFDoc
                    End If
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            strFieldName = FieldName

            Try
                ' With ReplaceField True this block is skipped, so a "[n]" suffix is only
                ' stripped, not kept; an appended entry then gets FieldNum 0.
                If Not ReplaceField Then
                    'GET FIELD NUMBER IF ANY
                    If FieldName.LastIndexOf("[") > 0 Then
                        intPos = FieldName.LastIndexOf("[") + 1
                        declaredFieldNum = CType((FieldName.Substring(intPos, FieldName.LastIndexOf("]") - intPos)), Integer)
                    Else
                        'GET LAST AVIALABLE FIELD NUMBER
                        For Each xField As FDFField In _FDF(intFormNum).struc_FDFFields
                            If Not (xField.FieldName Is Nothing) Then
                                If xField.FieldName = FieldName Then
                                    declaredFieldNum += 1
                                End If
                            End If
                        Next
                    End If
                End If
            Catch objException As Exception
                declaredFieldNum = 0
            End Try

            Try
                'CLEAR THE FIELD NAME.  
                If FieldName.LastIndexOf("[") > 0 Then
                    intPos = FieldName.LastIndexOf("[") + 1
                    ' "Line[12]" becomes "Line" before it is matched or stored.
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch objException As Exception
                FieldName = strFieldName
            End Try

            If Not (_FDF(intFormNum).FormName Is Nothing) Then
                If Not (_FDF(intFormNum).struc_FDFFields Is Nothing) Then
                    'CHECK IF REPLACE FIELD
                    Dim blnFound As Boolean = False
                    If ReplaceField Then
                        If Not (_FDF(intFormNum).struc_FDFFields Is Nothing) Then
                            'IF FIELD ALREADY EXISTS THEN REPLACE VALUE AND ENABLED.  
                            If _FDF(intFormNum).struc_FDFFields.Length > 0 Then
                                Dim intFld As Integer = 0
                                For Each xField In _FDF(intFormNum).struc_FDFFields
                                    If Not (xField.FieldName Is Nothing) Then
                                        ' The first case-insensitive name match wins, whatever its
                                        ' FieldNum. Among several "Line" entries with different
                                        ' numbers, only the earliest is overwritten.
                                        If FieldName.ToLower = xField.FieldName.ToLower Then
                                            xField.FieldValue = New String() {FieldValue}
                                            xField.FieldEnabled = FieldEnabled
                                            xField.FieldType = FieldType
                                            ' The edit is written back by position, since xField
                                            ' is the loop's own variable.
                                            _FDF(intFormNum).struc_FDFFields(intFld) = xField
                                            blnFound = True
                                            Exit For
                                        End If
                                    End If
                                    intFld += 1
                                Next
                            End If
                        End If
                    End If
                    If blnFound Then
                        Exit Sub
                    End If

                    ' Each append reallocates the array one slot larger and copies the existing
                    ' entries into it.
                    ReDim Preserve _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length)
                    _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldName = FieldName
                    _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldType = FieldType
                    _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldNum = declaredFieldNum
                    ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                    Dim strField As String = ""
                    Dim strMultiSelect As String = ""
                    Select Case FieldType
                        Case FieldType.FldMultiSelect
                            If FieldValue.Split("|"c).Length > 0 Then
                                For Each strField In FieldValue.Split("|"c)
                                    ' Uses the same wrapping as the FormNumber overload: "A|B|C"
                                    ' becomes "(A)(B)(C)".
                                    strMultiSelect = strMultiSelect & "(" & strField & ")"
                                Next
                                ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                                _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0) = strMultiSelect
                                _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled

                            Else
                                ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                                _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                                _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                            End If
                        Case FieldType.FldOption
                            ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                            _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                            _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                        Case FieldType.FldTextual
                            ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                            _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                            _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                    End Select
                Else
                    ' Creates the field array for a form that has none yet. FieldNum is left unset
                    ' here.
                    If FieldName <> "" Then
                        ReDim _FDF(intFormNum).struc_FDFFields(0)
                        ReDim _FDF(intFormNum).struc_FDFFields(0).FieldValue(0)
                        _FDF(intFormNum).struc_FDFFields(0).FieldName = FieldName
                        ' Stored as given, like the same branch of the FormNumber overload.
                        _FDF(intFormNum).struc_FDFFields(0).FieldValue(0) = FieldValue
                        _FDF(intFormNum).struc_FDFFields(0).FieldType = FieldType
                        _FDF(intFormNum).struc_FDFFields(0).FieldEnabled = FieldEnabled
                    End If
                End If
            End If  'FORM EMPTY
            intJ = 0
        Catch ex_f_v2 As Exception
            ' Logged under the same source label as the other overloads, so the log entry does not
            ' say which overload failed.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " + ex_f_v2.Message, "FDFDoc.FDFAddField", 1)

        End Try
    End Sub

    ''' <summary>
    ''' Adds or replaces a field under an explicit FieldNumber in the current slot _CurFDFDoc. A
    ''' replace here needs both a case-insensitive name match and a FieldNum equal to FieldNumber,
    ''' so fields that share a name but hold different numbers are kept apart. Unlike the other
    ''' overloads, the number is worked out whatever ReplaceField is.
    ''' </summary>
    Public Sub XDPAddField(ByVal FieldName As String, ByVal FieldNumber As Integer, ByVal FieldValue As String, Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        ' FieldNumber is the default, and a valid "[n]" suffix on the name overrides it for the
        ' stored FieldNum.
        Dim declaredFieldNum As Integer = FieldNumber
        Try
            Dim strFieldName As String
            Dim intPos As Integer = 0
            Dim intJ As Integer = 0
            Dim intFormNum As Integer = 0
            If _FDF.Length > 0 Then
                If Not (_FDF(_CurFDFDoc).FormName Is Nothing) Then
                    If _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm Then
                        intFormNum = _CurFDFDoc
                    Else
                        intFormNum = _CurFDFDoc
                    End If
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            strFieldName = FieldName
            Try
                'GET FIELD NUMBER IF ANY
                If FieldName.LastIndexOf("[") > 0 Then
                    intPos = FieldName.LastIndexOf("[") + 1
                    ' For "Row[4]" with FieldNumber 1, declaredFieldNum becomes 4. For "Row[x]"
                    ' the conversion fails and the Catch restores 1.
                    declaredFieldNum = CType((FieldName.Substring(intPos, FieldName.LastIndexOf("]") - intPos)), Integer)
                End If
            Catch objException As Exception
                declaredFieldNum = FieldNumber
            End Try
            Try
                'CLEAR THE FIELD NAME.  
                If FieldName.LastIndexOf("[") > 0 Then
                    intPos = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch objException As Exception
                FieldName = strFieldName
            End Try
            If Not (_FDF(intFormNum).FormName Is Nothing) Then
                If Not (_FDF(intFormNum).struc_FDFFields Is Nothing) Then
                    'CHECK IF REPLACE FIELD
                    Dim blnFound As Boolean = False
                    If ReplaceField Then
                        If Not (_FDF(intFormNum).struc_FDFFields Is Nothing) Then
                            'IF FIELD ALREADY EXISTS THEN REPLACE VALUE AND ENABLED.  
                            If _FDF(intFormNum).struc_FDFFields.Length > 0 Then
                                Dim intFld As Integer = 0
                                For Each xField In _FDF(intFormNum).struc_FDFFields
                                    If Not (xField.FieldName Is Nothing) Then
                                        If FieldName.ToLower = xField.FieldName.ToLower Then
                                            ' The test uses the FieldNumber argument, not
                                            ' declaredFieldNum. "Row[4]" passed with FieldNumber 1
                                            ' replaces an existing Row whose FieldNum is 1, while
                                            ' an appended entry would get FieldNum 4.
                                            If FieldNumber = xField.FieldNum Then
                                                xField.FieldValue = New String() {FieldValue}
                                                xField.FieldEnabled = FieldEnabled
                                                xField.FieldType = FieldType
                                                _FDF(intFormNum).struc_FDFFields(intFld) = xField
                                                blnFound = True
                                                Exit For
                                            End If
                                        End If
                                    End If
                                    intFld += 1
                                Next
                            End If
                        End If
                    End If
                    ' Without a name-and-number match the field is appended, so the same name can
                    ' appear several times with different FieldNum values.
                    If blnFound Then
                        Exit Sub
                    End If

                    ' The array grows by one in the same way; the new last entry receives
                    ' declaredFieldNum on the next lines.
                    ReDim Preserve _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length)
                    _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldName = FieldName
                    _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldNum = declaredFieldNum
                    _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldType = FieldType
                    ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                    Dim strField As String = ""
                    Dim strMultiSelect As String = ""
                    Select Case FieldType
                        Case FieldType.FldMultiSelect
                            If FieldValue.Split("|"c).Length > 0 Then
                                For Each strField In FieldValue.Split("|"c)
                                    ' Multi-select values are wrapped per "|" item, as in the
                                    ' other overloads.
                                    strMultiSelect = strMultiSelect & "(" & strField & ")"
                                Next
                                ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                                _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0) = strMultiSelect
                                _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled

                            Else
                                ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                                _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                                _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                            End If
                        Case FieldType.FldOption
                            ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                            _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                            _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                        Case FieldType.FldTextual
                            ReDim _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0)
                            _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                            _FDF(intFormNum).struc_FDFFields(_FDF(intFormNum).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                    End Select
                Else
                    If FieldName <> "" Then
                        ReDim _FDF(intFormNum).struc_FDFFields(0)
                        ReDim _FDF(intFormNum).struc_FDFFields(0).FieldValue(0)
                        _FDF(intFormNum).struc_FDFFields(0).FieldName = FieldName
                        ' Unlike the other two overloads, this branch also stores declaredFieldNum
                        ' on the first entry.
                        _FDF(intFormNum).struc_FDFFields(0).FieldNum = declaredFieldNum
                        _FDF(intFormNum).struc_FDFFields(0).FieldValue(0) = FieldValue
                        _FDF(intFormNum).struc_FDFFields(0).FieldType = FieldType
                        _FDF(intFormNum).struc_FDFFields(0).FieldEnabled = FieldEnabled
                    End If
                End If
            End If   'FORM EMPTY
            intJ = 0
        Catch ex_f_v3 As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " + ex_f_v3.Message, "FDFDoc.FDFAddField", 1)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the file name held by _PDF. Concatenating "" turns a Nothing name into an empty
    ''' string, so callers always get a string.
    ''' </summary>
    Public ReadOnly Property XDPGetFile() As String
        Get
            Return (_PDF.FileName & "")
        End Get
    End Property

    ''' <summary>
    ''' Sends FileBytes as a PDF attachment through the page's response and returns True once
    ''' written. An empty FileName or an empty byte array writes nothing and returns False, the
    ''' default for a Boolean function that ends without Return. A Nothing array or a response
    ''' failure is logged and also returns False.
    ''' </summary>
    Public Function PDFForceDownload(ByRef AspxPage As Page, ByVal FileBytes() As Byte, Optional ByVal FileName As String = "PDFDownloadForm.pdf") As Boolean
        Try
            If FileName = "" Then Exit Try
            If FileBytes.Length > 0 Then
                ' Clear drops any page output already buffered, so none of it comes before the
                ' file bytes.
                AspxPage.Response.Clear()
                AspxPage.Response.ContentType = "application/pdf"
                ' The extension check ignores case: "report" becomes "report.pdf", while
                ' "Report.PDF" is kept as it is.
                If Not FileName.ToLower.EndsWith(".pdf") Then FileName = FileName & ".pdf"
                ' A name that was only the extension gets a default name.
                If FileName = ".pdf" Then FileName = "DownloadFile.pdf"
                AspxPage.Response.AppendHeader("Content-Disposition", "attachment; filename=""" & FileName & """")
                ' Flush sends the headers and bytes to the client at this point.
                AspxPage.Response.BinaryWrite(FileBytes)
                AspxPage.Response.Flush()
                ' Whatever the page writes after this is not sent, so the download holds only the
                ' file.
                AspxPage.Response.SuppressContent = True
                Return (True)
            End If
        Catch ex_f_v4 As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " + ex_f_v4.Message, "FDFDoc.PDfForceDownload", 1)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Works like PDFForceDownload, but the MIME type and file extension come from FileType, with
    ''' the type strings read from an FDFApp_Class instance. Returns True after writing, False for
    ''' an empty name or empty bytes, and False after logging when an exception occurs.
    ''' </summary>
    Public Function ForceDownload(ByRef AspxPage As Page, ByVal FileBytes() As Byte, Optional ByVal FileType As FDFType = FDFType.PDF, Optional ByVal FileName As String = "DownloadFile") As Boolean
        Try
            If FileName = "" Then Exit Try

            ' This instance is used below only to read its MIME type properties.
            Dim appFDF As FDFApp_Class = New FDFApp_Class
            If FileBytes.Length > 0 Then
                AspxPage.Response.Clear()
                ' XPDF is sent with the PDF type and a ".pdf" extension. A FileType not listed
                ' sets no content type and adds no extension to the name.
                Select Case FileType

                    Case FDFType.FDF
                        AspxPage.Response.ContentType = appFDF.MimeFDF
                        ' With the default name, "DownloadFile" becomes "DownloadFile.fdf". A name
                        ' already ending in ".fdf", in any case, is kept.
                        If Not FileName.ToLower.EndsWith(".fdf") Then FileName = FileName & ".fdf"
                    Case FDFType.PDF
                        AspxPage.Response.ContentType = appFDF.MimePDF
                        If Not FileName.ToLower.EndsWith(".pdf") Then FileName = FileName & ".pdf"
                    Case FDFType.XPDF
                        AspxPage.Response.ContentType = appFDF.MimePDF
                        If Not FileName.ToLower.EndsWith(".pdf") Then FileName = FileName & ".pdf"
                    Case FDFType.XDP
                        AspxPage.Response.ContentType = appFDF.MimeXDP
                        If Not FileName.ToLower.EndsWith(".xdp") Then FileName = FileName & ".xdp"
                    Case FDFType.XFDF
                        AspxPage.Response.ContentType = appFDF.MimeXFDF
                        If Not FileName.ToLower.EndsWith(".xfdf") Then FileName = FileName & ".xfdf"
                    Case FDFType.XML
                        AspxPage.Response.ContentType = appFDF.MimeXML
                        If Not FileName.ToLower.EndsWith(".xml") Then FileName = FileName & ".xml"
                End Select

                ' The quoted filename in an "attachment" disposition asks the browser to save the
                ' bytes under that name rather than show them.
                AspxPage.Response.AppendHeader("Content-Disposition", "attachment; filename=""" & FileName & """")
                AspxPage.Response.BinaryWrite(FileBytes)
                AspxPage.Response.Flush()
                ' Whatever the page writes after this is not sent, so the download holds only the
                ' file.
                AspxPage.Response.SuppressContent = True
                Return (True)
            End If
        Catch ex_f_v5 As Exception
            ' Logged under the source label "FDFDoc.PDfForceDownload", the same label
            ' PDFForceDownload uses.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " + ex_f_v5.Message, "FDFDoc.PDfForceDownload", 1)
            Return (False)
        End Try
    End Function

End Class
