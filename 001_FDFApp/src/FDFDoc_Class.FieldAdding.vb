' Adds entries to the FDF document selected by _CurFDFDoc within the _FDF array: submit actions,
' option fields with choice lists, and plain or multi-select fields. It also adds raw object
' records to _FDFObjects. Each adder grows its array by one with ReDim Preserve and fills the last
' slot. When the array is still Nothing it creates slot 0 instead, and a blank name or number then
' means nothing is added. The field adders can find an existing name case-insensitively and
' overwrite it in place, while the option adders and FDFAddObject never replace an entry. No
' method throws to its caller: exceptions are caught and recorded through _FDFErrors.FDFAddError,
' so callers must read that error list to learn of failures.
Imports System.Text.RegularExpressions

Partial Public Class FDFDoc_Class
    Implements IDisposable

    ''' <summary>
    ''' Stores a submit action for FieldName under whichTrigger in the current document's action
    ''' list, with theURL kept in JavaScript_URL and ActionType set to Submit. A trigger outside the
    ''' six listed is logged as a bad parameter, but the method goes on and still stores the action.
    ''' An entry with the same field name and trigger is overwritten; otherwise one entry is
    ''' appended. Being Private, it is reached only from other members of the class.
    ''' </summary>
    Private Sub FDFAddSubmitAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal theURL As String)
        ' The Case Else branch does not assign this, so an unlisted trigger leaves it at its
        ' default of False.
        Dim replaceExisting As Boolean
        Dim iCounter As Integer
        Dim MyAction As FDFActions
        Try
            Select Case whichTrigger
                Case FDFActionTrigger.FDFEnter, FDFActionTrigger.FDFExit, FDFActionTrigger.FDFOnBlur, FDFActionTrigger.FDFOnFocus, FDFActionTrigger.FDFUp, FDFActionTrigger.FDFDown
                    replaceExisting = False
                Case Else
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcBadParameter, "Error: SubmitAction must use FDFActionTrigger [FDFEnter, FDFExit, FDFOnBlur, FDFOnFocus, FDFUp, FDFDown] only", "FDFDoc.FDFAddSubmitAction", 1)
            End Select

            If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                ' Linear scan over every action. Names are compared with = and no lowercasing,
                ' while the field adders below lowercase both sides.
                For Each MyAction In _FDF(_CurFDFDoc).struc_FDFActions
                    ' Compare MyAction values if same, o.k. to add new WOBAction
                    If MyAction.FieldName = FieldName And MyAction.Trigger = whichTrigger Then
                        ' The entry is overwritten only when both the field and the trigger match.
                        ' A request whose trigger differs from every entry for the field appends
                        ' instead, so one field can hold several actions.
                        If (whichTrigger = FDFActionTrigger.FDFUp And MyAction.Trigger = FDFActionTrigger.FDFUp) Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            replaceExisting = True
                            Exit For
                        Else
                            replaceExisting = False
                            Exit For
                        End If
                    End If
                    ' iCounter advances only past entries that did not match, because Exit For
                    ' leaves before this line. After a match it is therefore that entry's index.
                    iCounter = iCounter + 1
                Next MyAction
            End If

            ' If no entry has this FieldName, replaceExisting keeps the False set in the Select
            ' above, and the action is appended.
            If replaceExisting = True Then
                _FDF(_CurFDFDoc).struc_FDFActions(iCounter).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(iCounter).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_FDFActions(iCounter).JavaScript_URL = theURL
                _FDF(_CurFDFDoc).struc_FDFActions(iCounter).ActionType = ActionTypes.Submit
                ' Returning here skips the Array.Sort at the end. The order still holds because
                ' the field name and trigger written are the same ones that matched, so the sort
                ' key is unchanged.
                Exit Sub
            Else
                ' insert new_FDFAction into Array
                If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                    ' action array has members
                    ReDim Preserve _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length)
                    ' ReDim Preserve with the old Length as the new upper bound grows the array by
                    ' exactly one. For example, 3 entries become 4, and the new action sits at
                    ' index 3, which is Length - 1.
                    _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).FieldName = FieldName
                    _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).Trigger = whichTrigger
                    _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).JavaScript_URL = theURL
                    _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).ActionType = ActionTypes.Submit
                Else
                    ' action array is empty
                    If FieldName <> "" Then
                        ' Only a non-blank FieldName starts the list; with a blank name nothing is
                        ' stored and the array stays Nothing.
                        ReDim Preserve _FDF(_CurFDFDoc).struc_FDFActions(0)
                        _FDF(_CurFDFDoc).struc_FDFActions(0).FieldName = FieldName
                        _FDF(_CurFDFDoc).struc_FDFActions(0).Trigger = whichTrigger
                        _FDF(_CurFDFDoc).struc_FDFActions(0).JavaScript_URL = theURL
                        _FDF(_CurFDFDoc).struc_FDFActions(0).ActionType = ActionTypes.Submit
                    End If
                End If
            End If
            ' The actions are sorted after every add, by field name and then trigger, so an index
            ' found on one call does not hold on the next.
            System.Array.Sort(_FDF(_CurFDFDoc).struc_FDFActions)
        Catch ex As Exception
            ' Every exception is reported as an internal error and not rethrown. This includes the
            ' ArgumentNullException that Array.Sort raises when the list is still Nothing after a
            ' blank-name call on an empty list.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFAddSubmitAction", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one option-type field whose single choice is FieldValue, kept in DisplayValue(0),
    ''' with its label DisplayName, kept in DisplayName(0). Blank arguments are filled from each
    ''' other before anything is stored. No existing entry is searched, so two calls with one name
    ''' give two entries.
    ''' </summary>
    Public Sub FDFAddOptField(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal DisplayName As String = "", Optional ByVal FieldEnabled As Boolean = True)
        Dim xFT As FieldType

        Try
            xFT = FieldType.FldOption

            ' The order of the three fills matters because the name is filled first. ("", "Yes",
            ' "") yields name, value and display all "Yes", and ("Color", "", "") yields all three
            ' "Color".
            If FieldName = "" Then FieldName = FieldValue
            If FieldValue = "" Then FieldValue = FieldName
            If DisplayName = "" Then DisplayName = FieldName

            If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                ' After the cross-filling, all three can be blank only when FieldName and
                ' FieldValue were both blank, so this drops a call with nothing to store.
                If FieldValue = "" And FieldName = "" And DisplayName = "" Then Exit Sub
                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length)
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldType = xFT
                ' The display arrays are recreated with one element, so the new option holds
                ' exactly one value and label pair. This path does not assign FieldValue.
                ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).DisplayValue(0)
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).DisplayValue(0) = FieldValue
                ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).DisplayName(0)
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).DisplayName(0) = DisplayName
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
            Else
                ' if struct is empty and field name is NOT blank
                If FieldName <> "" Then
                    ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(0)
                    ReDim _FDF(_CurFDFDoc).struc_FDFFields(0).DisplayValue(0)
                    ' On the first entry, FieldValue is also created and holds one empty string,
                    ' next to the one-element display arrays.
                    ReDim _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0)
                    ReDim _FDF(_CurFDFDoc).struc_FDFFields(0).DisplayName(0)
                    _FDF(_CurFDFDoc).struc_FDFFields(0).FieldName = FieldName
                    _FDF(_CurFDFDoc).struc_FDFFields(0).DisplayName(0) = DisplayName
                    _FDF(_CurFDFDoc).struc_FDFFields(0).DisplayValue(0) = FieldValue
                    _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0) = ""
                    _FDF(_CurFDFDoc).struc_FDFFields(0).FieldType = xFT
                    _FDF(_CurFDFDoc).struc_FDFFields(0).FieldEnabled = FieldEnabled
                End If
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFAddField", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one option field carrying a whole choice list. FieldValue() goes to DisplayValue and
    ''' DisplayName() to DisplayName, index for index, so element i of each describes the same
    ''' choice. If either array is Nothing, reading .Length throws, and the Catch reports it as an
    ''' internal error.
    ''' </summary>
    Public Sub FDFAddOptField(ByVal FieldName As String, ByVal FieldValue() As String, ByVal DisplayName() As String, Optional ByVal FieldEnabled As Boolean = True)
        Dim xFT As FieldType

        Try
            xFT = FieldType.FldOption
            ' Mismatched lengths, such as 3 values and 2 labels, return without adding or logging
            ' anything.
            If DisplayName.Length <> FieldValue.Length Then
                ' arrays dont match up - not even length
                Exit Sub
            End If

            If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                If FieldValue Is Nothing And FieldName = "" And DisplayName Is Nothing Then Exit Sub
                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length)
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldType = xFT
                ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).DisplayValue(FieldValue.Length - 1)
                ' Assigning an array in VB stores the reference, so the field shares the caller's
                ' arrays. Later changes the caller makes to them show up in the stored field.
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).DisplayValue = FieldValue
                ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).DisplayName(DisplayName.Length - 1)
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).DisplayName = DisplayName
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
            Else
                ' if struct is empty and field name is NOT blank
                If FieldName <> "" Then
                    ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(0)
                    ReDim _FDF(_CurFDFDoc).struc_FDFFields(0).DisplayValue(FieldValue.Length - 1)
                    ' The first entry also gets a one-element FieldValue holding an empty string,
                    ' as in the single-value overload.
                    ReDim _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0)
                    ReDim _FDF(_CurFDFDoc).struc_FDFFields(0).DisplayName(DisplayName.Length - 1)
                    _FDF(_CurFDFDoc).struc_FDFFields(0).FieldName = FieldName
                    _FDF(_CurFDFDoc).struc_FDFFields(0).DisplayName = DisplayName
                    _FDF(_CurFDFDoc).struc_FDFFields(0).DisplayValue = FieldValue
                    _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0) = ""
                    _FDF(_CurFDFDoc).struc_FDFFields(0).FieldType = xFT
                    _FDF(_CurFDFDoc).struc_FDFFields(0).FieldEnabled = FieldEnabled
                End If
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFAddField", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Sets or adds one field in the current document. With ReplaceField True, an entry whose name
    ''' matches case-insensitively is updated in place; if none matches, a new entry is appended.
    ''' With ReplaceField False, an entry that FDFGetValue already finds ends the call and keeps its
    ''' old value. The value is stored as a one-element FieldValue array, and multi-select input is
    ''' reformatted only when appended.
    ''' </summary>
    Public Sub FDFAddField(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        Dim iFDFErr As Integer
        Try
            If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                Dim FieldAdded As Boolean
                FieldAdded = False
                If ReplaceField = True Then
                    If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                        If _FDF(_CurFDFDoc).struc_FDFFields.Length > 0 Then
                            Dim iFld As Integer = 0
                            ' Entries whose FieldName is Nothing are skipped. Both sides are
                            ' lowercased, so "Name" and "NAME" are treated as the same field.
                            For Each xField In _FDF(_CurFDFDoc).struc_FDFFields
                                If Not xField.FieldName Is Nothing Then
                                    If FieldName.ToLower = xField.FieldName.ToLower Then
                                        ' A replaced value is stored raw as one element, so a
                                        ' multi-select "a|b" stays "a|b" here. The append path
                                        ' below wraps it instead.
                                        With xField
                                            .FieldValue = New String() {FieldValue}
                                            .FieldEnabled = FieldEnabled
                                            .FieldType = FieldType
                                        End With
                                        ' xField is the loop's copy of the element. Writing it
                                        ' back at index iFld is what stores the update if the
                                        ' element type is a structure; otherwise it stores the
                                        ' same object again.
                                        _FDF(_CurFDFDoc).struc_FDFFields(iFld) = xField
                                        FieldAdded = True
                                        Exit For
                                    End If
                                End If
                                iFld = iFld + 1
                            Next
                        End If
                    End If
                End If

                If FieldAdded = True Then
                    Exit Sub
                Else
                    ' Reached only when nothing was replaced. With ReplaceField False no search
                    ' was made above, so FDFGetValue decides: a field it finds is left as it is
                    ' and the call ends. With ReplaceField True and no match, the field is
                    ' appended.
                    If Not FDFGetValue(FieldName, False) Is Nothing And ReplaceField = False Then
                        Exit Sub
                    End If
                End If

                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length)
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType
                ' A one-element FieldValue with no value is created first. A FieldType not handled
                ' by the Select below keeps this empty slot and never has FieldEnabled assigned.
                ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(0)
                Dim FValItem As String = ""
                Dim xStr As String = ""
                Select Case FieldType
                    Case FieldType.FldMultiSelect
                        Dim xArr() As String
                        ' Each "|"-separated choice is wrapped in parentheses, and the pieces are
                        ' joined into one string. "Red|Blue" becomes "(Red)(Blue)", and a plain
                        ' "Red" becomes "(Red)".
                        If FieldValue.Split("|").Length > 0 Then
                            xArr = FieldValue.Split("|")
                            For Each FValItem In xArr
                                xStr = xStr & "(" & FValItem & ")"
                            Next
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = New String() {xStr}
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                        Else
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = New String() {FieldValue}
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                        End If
                    Case FieldType.FldOption
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = New String() {FieldValue}
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                    Case FieldType.FldTextual
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = New String() {FieldValue}
                        _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
                        Exit Select
                End Select
            Else
                ' if struct is empty and field name is NOT blank
                If FieldName <> "" Then
                    If Not FDFGetValue(FieldName, False) Is Nothing And ReplaceField = False Then
                        Exit Sub
                    Else
                        ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
                        ReDim _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0)
                        _FDF(_CurFDFDoc).struc_FDFFields(0).FieldName = FieldName
                        _FDF(_CurFDFDoc).struc_FDFFields(0).FieldValue(0) = FieldValue
                        _FDF(_CurFDFDoc).struc_FDFFields(0).FieldType = FieldType
                        _FDF(_CurFDFDoc).struc_FDFFields(0).FieldEnabled = FieldEnabled
                    End If
                End If
            End If
            iFDFErr = 0
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFAddField", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Array counterpart of FDFAddField: FieldValue() itself becomes the field's value list. The
    ''' case-insensitive search and the ReplaceField rules are the same as in the string overload. A
    ''' replaced entry takes the caller's array as it is, whatever its length.
    ''' </summary>
    Public Sub FDFAddField(ByVal FieldName As String, ByVal FieldValue() As String, Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        Try
            If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                Dim FieldAdded As Boolean
                FieldAdded = False

                If ReplaceField = True Then
                    If Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                        If _FDF(_CurFDFDoc).struc_FDFFields.Length > 0 Then
                            Dim iFld As Integer = 0
                            For Each xField In _FDF(_CurFDFDoc).struc_FDFFields
                                If Not xField.FieldName Is Nothing Then
                                    If FieldName.ToLower = xField.FieldName.ToLower Then
                                        xField.FieldValue = FieldValue
                                        xField.FieldEnabled = FieldEnabled
                                        xField.FieldType = FieldType
                                        _FDF(_CurFDFDoc).struc_FDFFields(iFld) = xField
                                        FieldAdded = True
                                        Exit For
                                    End If
                                End If
                                iFld = iFld + 1
                            Next
                        End If
                    End If
                End If

                If FieldAdded = True Then
                    Exit Sub
                Else
                    If Not FDFGetValue(FieldName, False) Is Nothing And ReplaceField = False Then
                        Exit Sub
                    End If
                End If

                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length)

                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldType = FieldType

                Select Case FieldType
                    Case FieldType.FldMultiSelect
                        ' Multi-select accepts any non-empty array, and an empty array leaves
                        ' FieldValue unassigned. {"Red", "Blue"} is kept as two elements, not
                        ' joined into one string as in the string overload.
                        If FieldValue.Length > 1 Then
                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(FieldValue.Length - 1)
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = FieldValue
                        ElseIf FieldValue.Length = 1 Then
                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(FieldValue.Length - 1)
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = FieldValue
                        End If
                    Case FieldType.FldOption
                        ' Option and textual fields store the array only when it has exactly one
                        ' element. With 0 elements or 2 or more, the entry is still appended, but
                        ' with no FieldValue.
                        If FieldValue.Length = 1 Then
                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(FieldValue.Length - 1)
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = FieldValue
                        End If
                    Case FieldType.FldTextual
                        If FieldValue.Length = 1 Then
                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(FieldValue.Length - 1)
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = FieldValue
                        End If
                End Select
                ' FieldEnabled is set after the Select, so here it applies to every FieldType,
                ' unlike in the string overload.
                _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldEnabled = FieldEnabled
            Else
                ' if struct is empty and field name is NOT blank
                If FieldName <> "" Then
                    If Not FDFGetValue(FieldName, False) Is Nothing And ReplaceField = False Then
                        Exit Sub
                    Else
                        ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(0)
                        _FDF(_CurFDFDoc).struc_FDFFields(0).FieldName = FieldName
                        ' On the first entry the array is stored whenever it has elements, without
                        ' the per-type length checks of the append path. Length - 1 is 0 here, the
                        ' only slot.
                        If FieldValue.Length > 1 Then
                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(FieldValue.Length - 1)
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = FieldValue
                        ElseIf FieldValue.Length = 1 Then
                            ReDim _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue(FieldValue.Length - 1)
                            _FDF(_CurFDFDoc).struc_FDFFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1).FieldValue = FieldValue
                        End If
                        _FDF(_CurFDFDoc).struc_FDFFields(0).FieldType = FieldType
                        _FDF(_CurFDFDoc).struc_FDFFields(0).FieldEnabled = FieldEnabled
                    End If
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFAddField", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Appends an object record (number, data, differences, version and annotations) to
    ''' _FDFObjects. Unlike fields and actions, this array is not indexed by _CurFDFDoc. No check
    ''' for a duplicate objNum is made, and a blank objNum is rejected only while the array is still
    ''' Nothing.
    ''' </summary>
    Public Sub FDFAddObject(ByVal objNum As String, Optional ByVal FDFObjectData As String = "", Optional ByVal Differences As String = "", Optional ByVal Version As String = "", Optional ByVal Annotations As String = "")
        Try
            If Not _FDFObjects Is Nothing Then
                ReDim Preserve _FDFObjects(_FDFObjects.Length)
                _FDFObjects(_FDFObjects.Length - 1).objNum = objNum
                _FDFObjects(_FDFObjects.Length - 1).objData = FDFObjectData
                _FDFObjects(_FDFObjects.Length - 1).objVersion = Version
                _FDFObjects(_FDFObjects.Length - 1).objDifferences = Differences
                _FDFObjects(_FDFObjects.Length - 1).objAnnotations = Annotations
            Else
                If objNum <> "" Then
                    ReDim Preserve _FDFObjects(0)
                    _FDFObjects(0).objNum = objNum
                    _FDFObjects(0).objData = FDFObjectData
                    _FDFObjects(0).objVersion = Version
                    _FDFObjects(0).objDifferences = Differences
                    _FDFObjects(0).objAnnotations = Annotations
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetObject", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the character count of xStr through Len, which gives 0 for Nothing. It counts
    ''' characters, not encoded bytes.
    ''' </summary>
    Private Function GetLengthIncrChanges(ByVal xStr As String) As Integer
        Return Len(xStr)
    End Function

End Class
