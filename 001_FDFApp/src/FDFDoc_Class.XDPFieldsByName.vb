' Adds a field value to one entry of the in-memory form list _FDF, or overwrites an existing field
' there, with two XDPAddField overloads that differ only in how they choose that entry. Each call
' first picks a form entry, either by name alone or by name plus a slash-joined parent path
' compared with FormLevel, and sets _CurFDFDoc when it finds one; otherwise it writes into the
' last entry. It then works out a field number from a bracketed suffix or from a count of
' same-named fields, strips that suffix from the name, and either overwrites the first
' case-insensitive match or appends a new element to struc_FDFFields. Exceptions are caught and
' recorded through _FDFErrors rather than passed to the caller.
Option Strict Off
Option Explicit On
Imports System.Security
Imports System.Security.Cryptography

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Local variable(s)"

#End Region

#Region "Public Sub"

    ''' <summary>
    ''' Add a Field into the form data.
    ''' </summary>
    ''' <param name="FieldName">Specify the Field Name</param>
    ''' <param name="FieldValue">Specify the Field Value</param>
    ''' <param name="FormName">Specify the Form Name</param>
    ''' <param name="FieldType">Specify the Field Type (optional)</param>
    ''' <param name="FieldEnabled">Specify if the Field is Enabled (optional)</param>
    ''' <remarks></remarks>
    Public Sub XDPAddField(ByVal FieldName As String, _
                            ByVal FieldValue As String, _
                            ByVal FormName As String, _
                            Optional ByVal FieldType As FieldType = FDFDoc_Class.FieldType.FldTextual, _
                            Optional ByVal FieldEnabled As Boolean = True, _
                            Optional ByVal ReplaceField As Boolean = True)

        ' FieldNum is only computed when ReplaceField is False, so with the default True every
        ' replaced or appended field carries FieldNum 0.
        Dim FieldNum As Integer = 0
        Dim FDFDoc As Integer
        Dim FDFFld As Integer
        Dim FieldNum_end_pos As Integer
        Dim FieldNum_start_pos As Integer

        Dim Fld As FDFField


        Dim o_FieldName As String

        ' Any exception that the inner filtered Catch does not take, including one thrown inside
        ' that Catch, ends up in the logging Catch at the bottom, so callers never receive an
        ' exception from this method.
        Try
            FDFDoc = 0
            FDFFld = 0

            ' With an empty _FDF the call returns and adds nothing; a Nothing _FDF makes Length
            ' throw, and the error is logged.
            If _FDF.Length > 0 Then
                ' Names are compared case-insensitively, entries with a Nothing FormName are
                ' skipped, and the first match wins.
                For FDFDoc = 0 To _FDF.Length - 1
                    If Not _FDF(FDFDoc).FormName Is Nothing Then
                        If FormName.ToLower = _FDF(FDFDoc).FormName.ToLower Then
                            'Reset form
                            _CurFDFDoc = FDFDoc
                            Exit For
                        End If
                    End If
                Next
                ' A For loop that finishes without Exit For leaves its counter one past the last
                ' index, and that value signals "not found". With three forms and no match, FDFDoc
                ' ends at 3 and is set to 2. _CurFDFDoc keeps its earlier value in that case.
                If FDFDoc = _FDF.Length Then
                    'Not found - the last created FDF Doc
                    FDFDoc = _FDF.Length - 1
                End If
            Else
                Exit Sub
            End If

            ' The name is kept as given so that the suffix-stripping step below can restore it if
            ' that step throws.
            o_FieldName = FieldName

            Try
                If ReplaceField = False Then
                    ' Under Option Strict Off the bracket contents convert implicitly to Integer.
                    ' For "Item[3]", LastIndexOf("[") is 4, the start is 5 and LastIndexOf("]") is
                    ' 6, so the one-character substring "3" gives FieldNum 3. A "[" at position 0
                    ' is not read as an index.
                    If FieldName.LastIndexOf("[") > 0 Then
                        FieldNum_start_pos = FieldName.LastIndexOf("[") + 1
                        FieldNum = FieldName.Substring(FieldNum_start_pos, FieldName.LastIndexOf("]") - FieldNum_start_pos)
                    Else
                        'Check the XField Count for this from 
                        For Each Fld In _FDF(FDFDoc).struc_FDFFields
                            ' Without a bracket, FieldNum is the number of fields already stored
                            ' under exactly this name, with case counted, so adding a third "Item"
                            ' gives 2. A Nothing field array throws in the For Each.
                            If Not Fld.FieldName Is Nothing Then
                                If Fld.FieldName = FieldName Then
                                    FieldNum = FieldNum + 1
                                End If
                            End If

                        Next
                    End If
                End If
            Catch ex As Exception
                ' A non-numeric or missing bracket value, or a Nothing field array, ends here and
                ' leaves the number at 0.
                FieldNum = 0
            End Try

            Try
                ' Stripping runs whatever ReplaceField is, so "Item[3]" is matched and stored as
                ' "Item". Everything from the last "[" onward is dropped, including any text after
                ' "]".
                If FieldName.LastIndexOf("[") > 0 Then
                    FieldNum_start_pos = FieldName.LastIndexOf("[") + 1

                    FieldName = FieldName.Substring(0, (FieldName.LastIndexOf("[")))
                End If
            Catch ex As Exception
                ' A Nothing FieldName makes LastIndexOf throw, and the name is put back as given.
                FieldName = o_FieldName
            End Try


            ' The Catch below takes only a form with no field array yet, such as an unnamed
            ' form, and creates that array with this field. Any other exception, for example a
            ' Nothing FieldValue reaching Split, is logged by the outer Catch and the form keeps
            ' its fields.
            Try
                ' Three paths follow: a named form that already has fields, a named form with no
                ' field array, and an unnamed form.
                If Not _FDF(FDFDoc).FormName Is Nothing Then
                    If Not _FDF(FDFDoc).struc_FDFFields Is Nothing Then
                        Dim Replaced As Boolean = False
                        If ReplaceField = True Then
                            If Not _FDF(FDFDoc).struc_FDFFields Is Nothing Then
                                If _FDF(FDFDoc).struc_FDFFields.Length > 0 Then
                                    FDFFld = 0
                                    ' For Each gives no index, so FDFFld counts positions by hand
                                    ' so that the changed element can be stored back in place.
                                    ' Only the first case-insensitive match is changed; any later
                                    ' duplicates stay as they are.
                                    For Each xField In _FDF(FDFDoc).struc_FDFFields
                                        If Not xField.FieldName Is Nothing Then
                                            If FieldName.ToLower() = xField.FieldName.ToLower() Then
                                                ' A replaced value is never split on "|", whatever
                                                ' the FieldType.
                                                xField.FieldValue = New String() {FieldValue}
                                                xField.FieldEnabled = FieldEnabled
                                                xField.FieldNum = FieldNum
                                                xField.FieldType = FieldType
                                                ' The loop variable holds the element separately
                                                ' from the array, so the edited element must be
                                                ' written back here or the array keeps the old
                                                ' values.
                                                _FDF(FDFDoc).struc_FDFFields(FDFFld) = xField
                                                Replaced = True
                                                Exit For
                                            End If
                                        End If
                                        FDFFld = FDFFld + 1
                                    Next
                                End If
                            End If
                        End If

                        ' A replacement ends the call. With ReplaceField False, or when no name
                        ' matched, execution falls through to the append below.
                        If Replaced Then
                            Exit Sub
                        End If

                        ' ReDim Preserve with the old Length as the new upper bound adds one slot
                        ' and keeps the existing ones. With 4 fields the array grows to 5 and the
                        ' new field sits at index 4.
                        ReDim Preserve _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length)
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldNum = FieldNum
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}

                        Dim ValueArray As String()
                        Dim FieldValueList As String = ""
                        Dim FieldValueListStr As String = ""
                        ' Values appended here are stored as given; the writers escape them. A
                        ' FieldType other than these three leaves FieldValue(0) as Nothing and
                        ' FieldEnabled unset.
                        Select Case FieldType
                            Case FDFDoc_Class.FieldType.FldMultiSelect
                                ' Each "|"-separated part is wrapped in parentheses and the result
                                ' is stored as a single string, so "A|B|C" becomes "(A)(B)(C)" in
                                ' FieldValue(0). An empty value gives "()".
                                If FieldValue.Split(New Char() {"|"c}).Length > 0 Then
                                    ValueArray = FieldValue.Split(New Char() {"|"c})

                                    For Each FieldValueList In ValueArray
                                        FieldValueListStr = FieldValueListStr & "(" & FieldValueList & ")"
                                    Next

                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValueListStr
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                                Else
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled

                                End If
                            Case FDFDoc_Class.FieldType.FldNone
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                            Case FDFDoc_Class.FieldType.FldTextual
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                        End Select
                    Else
                        ' VB compares Nothing as equal to "", so an empty or Nothing name creates
                        ' nothing and the form keeps its Nothing field array.
                        If FieldName <> "" Then
                            ReDim _FDF(FDFDoc).struc_FDFFields(0)
                            ReDim _FDF(FDFDoc).struc_FDFFields(0).FieldValue(0)
                            _FDF(FDFDoc).struc_FDFFields(0).FieldName = FieldName
                            _FDF(FDFDoc).struc_FDFFields(0).FieldNum = FieldNum
                            _FDF(FDFDoc).struc_FDFFields(0).FieldValue(0) = FieldValue
                            _FDF(FDFDoc).struc_FDFFields(0).FieldType = FieldType
                            _FDF(FDFDoc).struc_FDFFields(0).FieldEnabled = FieldEnabled
                        End If

                    End If

                Else
                    ' For an unnamed form, ReplaceField is not consulted and the value is stored
                    ' as given for every FieldType, with no "|" wrapping, so repeated calls with
                    ' the same name add duplicates.
                    If FieldName <> "" Then
                        ReDim Preserve _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length)
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldNum = FieldNum
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType

                        ' ReDim without Preserve gives the new element a fresh one-slot value
                        ' array. The name, number and type are then set a second time with the
                        ' same values.
                        ReDim _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0)

                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldNum = FieldNum
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                    End If

                End If


            Catch ex As Exception When _FDF(FDFDoc).struc_FDFFields Is Nothing
                'No forms
                ReDim _FDF(FDFDoc).struc_FDFFields(0)
                ' The array is built even for an empty FieldName, and the value is stored unsplit
                ' whatever the FieldType, unlike in the named-form branch.
                ReDim _FDF(FDFDoc).struc_FDFFields(0).FieldValue(0)
                _FDF(FDFDoc).struc_FDFFields(0).FieldName = FieldName
                _FDF(FDFDoc).struc_FDFFields(0).FieldNum = FieldNum
                _FDF(FDFDoc).struc_FDFFields(0).FieldValue(0) = FieldValue
                _FDF(FDFDoc).struc_FDFFields(0).FieldType = FieldType
                _FDF(FDFDoc).struc_FDFFields(0).FieldEnabled = FieldEnabled
                Exit Try

            End Try


        Catch errVal As Exception
            ' Both overloads log the same source text, so a log entry does not show which overload
            ' or which form failed.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & errVal.Message, "FDFDoc.FDFAddField", 1)
        End Try


    End Sub


    ''' <summary>
    ''' Add a Field into the form data.
    ''' </summary>
    ''' <param name="FieldName">Specify the Field Name</param>
    ''' <param name="FieldValue">Specify the Field Value</param>
    ''' <param name="FormName">Specify the Form Name</param>
    ''' <param name="ParentFormNames">Specify the Parent Form Names for storing values at Child Form levels</param>
    ''' <param name="FieldType">Specify the Field Type (optional)</param>
    ''' <param name="FieldEnabled">Specify if the Field is Enabled (optional)</param>
    ''' <remarks></remarks>
    Public Sub XDPAddField(ByVal FieldName As String, _
                           ByVal FieldValue As String, _
                           ByVal FormName As String, _
                           ByVal ParentFormNames() As String, _
                           Optional ByVal FieldType As FieldType = FDFDoc_Class.FieldType.FldTextual, _
                           Optional ByVal FieldEnabled As Boolean = True, _
                           Optional ByVal ReplaceField As Boolean = True)

        ' Apart from the form search, this overload follows the same steps as the one above: pick
        ' an entry, work out the field number, strip the suffix, then replace or append.
        Dim FieldNum As Integer = 0
        Dim FDFDoc As Integer
        Dim FDFFld As Integer
        Dim FieldNum_end_pos As Integer
        Dim FieldNum_start_pos As Integer

        Dim Fld As FDFField
        Dim o_FieldName As String

        Try
            FDFDoc = 0
            FDFFld = 0

            ' The path is built only when a non-blank first parent name is given.
            Dim parentFormPath As String

            If _FDF.Length > 0 Then
                For FDFDoc = 0 To _FDF.Length - 1
                    If Not _FDF(FDFDoc).FormName Is Nothing Then
                        ' There are three cases. An empty ParentFormNames or a blank first entry
                        ' matches by name alone, and the later entries are then ignored. Otherwise
                        ' both name and path must match. A Nothing ParentFormNames throws at
                        ' Length, and the error is logged.
                        If ParentFormNames.Length > 0 Then
                            ' Appending "" turns a Nothing first entry into an empty string before
                            ' String_IsNullOrEmpty is called.
                            If String_IsNullOrEmpty(ParentFormNames(0) & "") Then
                                If FormName.ToLower = _FDF(FDFDoc).FormName.ToLower Then
                                    'Reset form
                                    _CurFDFDoc = FDFDoc
                                    Exit For
                                End If
                            Else
                                If FormName.ToLower = _FDF(FDFDoc).FormName.ToLower Then
                                    ' When parent names are given, an entry with an empty
                                    ' FormLevel can never match.
                                    If Not String_IsNullOrEmpty(_FDF(FDFDoc).FormLevel) Then
                                        ' Example: {"Root", "", "Sub"} joins to "Root//Sub", is
                                        ' lowercased, and after Replace becomes "root/sub".
                                        ' FormName "Page1" then requires FormLevel
                                        ' "root/sub/page1", compared case-insensitively. Replace
                                        ' runs once, so two empty names in a row leave "a//b" from
                                        ' "a///b".
                                        parentFormPath = String.Join("/", ParentFormNames).ToLower()
                                        parentFormPath = parentFormPath.Replace("//", "/")
                                        parentFormPath = parentFormPath.TrimStart("/"c)
                                        parentFormPath = parentFormPath.TrimEnd("/"c)

                                        ' The trailing "/" trim above keeps the joined path from
                                        ' producing a double slash before FormName here.
                                        If _FDF(FDFDoc).FormLevel.ToLower() = parentFormPath.ToLower() & "/" & FormName.ToLower Then
                                            'Reset form
                                            _CurFDFDoc = FDFDoc
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If FormName.ToLower = _FDF(FDFDoc).FormName.ToLower Then
                                'Reset form
                                _CurFDFDoc = FDFDoc
                                Exit For
                            End If
                        End If
                    End If
                Next

                ' When no entry matches both name and path, the field goes to the last entry, even
                ' if a form with the same name exists at another level.
                If FDFDoc = _FDF.Length Then
                    'Not found - the last created FDF Doc
                    FDFDoc = _FDF.Length - 1
                End If
            Else
                Exit Sub
            End If

            ' Kept so the stripping step below can restore the name if it throws.
            o_FieldName = FieldName

            Try
                If ReplaceField = False Then
                    If FieldName.LastIndexOf("[") > 0 Then
                        FieldNum_start_pos = FieldName.LastIndexOf("[") + 1
                        ' Same implicit conversion as above: "Row[12]" gives 12, and a non-numeric
                        ' value drops to the Catch that sets 0.
                        FieldNum = FieldName.Substring(FieldNum_start_pos, FieldName.LastIndexOf("]") - FieldNum_start_pos)
                    Else
                        'Check the XField Count for this from 
                        For Each Fld In _FDF(FDFDoc).struc_FDFFields
                            If Not Fld.FieldName Is Nothing Then
                                ' This count is case-sensitive, while the replace search below
                                ' ignores case.
                                If Fld.FieldName = FieldName Then
                                    FieldNum = FieldNum + 1
                                End If
                            End If

                        Next
                    End If
                End If
            Catch ex As Exception
                ' Any failure in numbering leaves FieldNum at 0.
                FieldNum = 0
            End Try

            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    FieldNum_start_pos = FieldName.LastIndexOf("[") + 1

                    ' As above, the bracket suffix is removed whatever ReplaceField is, so replace
                    ' and append both use the bare name.
                    FieldName = FieldName.Substring(0, (FieldName.LastIndexOf("[")))
                End If
            Catch ex As Exception
                FieldName = o_FieldName
            End Try


            Try
                ' Same three paths as above: a named form with fields, a named form without a
                ' field array, and an unnamed form.
                If Not _FDF(FDFDoc).FormName Is Nothing Then
                    If Not _FDF(FDFDoc).struc_FDFFields Is Nothing Then
                        Dim Replaced As Boolean = False
                        If ReplaceField = True Then
                            If Not _FDF(FDFDoc).struc_FDFFields Is Nothing Then
                                If _FDF(FDFDoc).struc_FDFFields.Length > 0 Then
                                    FDFFld = 0
                                    ' FDFFld tracks the position so that the edited element can be
                                    ' written back. Only the first case-insensitive match is
                                    ' changed.
                                    For Each xField In _FDF(FDFDoc).struc_FDFFields
                                        If Not xField.FieldName Is Nothing Then
                                            If FieldName.ToLower() = xField.FieldName.ToLower() Then
                                                ' The replacement value is stored as one unsplit
                                                ' string whatever the FieldType, so a multi-select
                                                ' value keeps its "|" characters here.
                                                xField.FieldValue = New String() {FieldValue}
                                                xField.FieldEnabled = FieldEnabled
                                                xField.FieldNum = FieldNum
                                                xField.FieldType = FieldType
                                                ' Without this write-back, the edited loop element
                                                ' would not reach the array.
                                                _FDF(FDFDoc).struc_FDFFields(FDFFld) = xField
                                                Replaced = True
                                                Exit For
                                            End If
                                        End If
                                        FDFFld = FDFFld + 1
                                    Next
                                End If
                            End If
                        End If

                        If Replaced Then
                            ' Returning here skips the append. An unmatched name, or ReplaceField
                            ' False, continues below.
                            Exit Sub
                        End If

                        ' Grows the array by one slot and keeps the existing fields. The new field
                        ' is always the last element.
                        ReDim Preserve _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length)
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldNum = FieldNum
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}

                        Dim ValueArray As String()
                        Dim FieldValueList As String = ""
                        Dim FieldValueListStr As String = ""
                        Select Case FieldType
                            Case FDFDoc_Class.FieldType.FldMultiSelect
                                ' Each part of a "|" list is wrapped in parentheses, so "x|y" is
                                ' stored as "(x)(y)" in FieldValue(0). A Nothing value throws and
                                ' is logged.
                                If FieldValue.Split(New Char() {"|"c}).Length > 0 Then
                                    ValueArray = FieldValue.Split(New Char() {"|"c})

                                    For Each FieldValueList In ValueArray
                                        FieldValueListStr = FieldValueListStr & "(" & FieldValueList & ")"
                                    Next

                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValueListStr
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                                Else
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                                    _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled

                                End If
                            Case FDFDoc_Class.FieldType.FldNone
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                            Case FDFDoc_Class.FieldType.FldTextual
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue = New String(0) {}
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                                _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                        End Select
                    Else
                        ' An empty or Nothing name compares equal to "" and adds no field.
                        If FieldName <> "" Then
                            ReDim _FDF(FDFDoc).struc_FDFFields(0)
                            ReDim _FDF(FDFDoc).struc_FDFFields(0).FieldValue(0)
                            _FDF(FDFDoc).struc_FDFFields(0).FieldName = FieldName
                            _FDF(FDFDoc).struc_FDFFields(0).FieldNum = FieldNum
                            _FDF(FDFDoc).struc_FDFFields(0).FieldValue(0) = FieldValue
                            _FDF(FDFDoc).struc_FDFFields(0).FieldType = FieldType
                            _FDF(FDFDoc).struc_FDFFields(0).FieldEnabled = FieldEnabled
                        End If

                    End If

                Else
                    ' For an unnamed form, fields are appended without the replace search and
                    ' without "|" wrapping. A Nothing field array throws at Length and is handled
                    ' by the filtered Catch.
                    If FieldName <> "" Then
                        ReDim Preserve _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length)
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldNum = FieldNum
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType

                        ' A fresh one-slot value array for the new element. The assignments after
                        ' it repeat the name, number and type already set.
                        ReDim _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0)

                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldNum = FieldNum
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldValue(0) = FieldValue
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType
                        _FDF(FDFDoc).struc_FDFFields(_FDF(FDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                    End If

                End If


            Catch ex As Exception When _FDF(FDFDoc).struc_FDFFields Is Nothing
                'No forms
                ReDim _FDF(FDFDoc).struc_FDFFields(0)
                ' Builds the first field of the chosen entry even when FieldName is empty, storing
                ' the value unsplit.
                ReDim _FDF(FDFDoc).struc_FDFFields(0).FieldValue(0)
                _FDF(FDFDoc).struc_FDFFields(0).FieldName = FieldName
                _FDF(FDFDoc).struc_FDFFields(0).FieldNum = FieldNum
                _FDF(FDFDoc).struc_FDFFields(0).FieldValue(0) = FieldValue
                _FDF(FDFDoc).struc_FDFFields(0).FieldType = FieldType
                _FDF(FDFDoc).struc_FDFFields(0).FieldEnabled = FieldEnabled
                Exit Try

            End Try


        Catch errVal As Exception
            ' The message and source are the same as in the first overload.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & errVal.Message, "FDFDoc.FDFAddField", 1)
        End Try


    End Sub

#End Region

End Class
