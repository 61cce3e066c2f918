Option Strict Off
Option Explicit On

Imports System.Security.Cryptography.X509Certificates

Partial Public Class FDFDoc_Class
    Implements IDisposable


    '_FDF(FDFDoc)
    'Holds which poistion in the FDFDoc() Array is being used currently

#Region "FDFDoc Internal Methods"

    '------------------------------------------------------------------------------------------------------
    ' Function:      FDFGetValueCharArray()
    '
    ' Purpose:       Retrieve the first value associated with a given field in the FDF Fields collection
    '                given the field name.
    '
    ' Parameters:    FieldName
    '                    String - Holds name of the field to get the value for
    '
    ' Returns:       Char() - Returns the value of the field specified as a character array or Nothing
    '                if the field could not be found
    '------------------------------------------------------------------------------------------------------
    Public Function FDFGetValueCharArray(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As Char()
        Dim aFDFField As FDFField
        Try
            If Not (_FDF(_CurFDFDoc).struc_FDFFields Is Nothing) Then
                For Each aFDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        ' Appending "" turns a Nothing field name into an empty string, so unnamed
                        ' fields compare as empty.
                        If aFDFField.FieldName & "" = FieldName Then
                            ' Only the first value is returned. A field with an empty value array
                            ' throws here, and the error is logged as an internal error with
                            ' Nothing returned.
                            Return aFDFField.FieldValue(0).ToCharArray
                        End If
                    Else
                        If LCase(aFDFField.FieldName) & "" = LCase(FieldName) Then
                            Return aFDFField.FieldValue(0).ToCharArray
                        End If
                    End If
                Next
            Else
                ' A document without a fields collection returns Nothing without logging, unlike a
                ' missing field below.
                Return Nothing
            End If

        Catch ex As Exception
            ' The source is recorded as FDFDoc.FDFGetValue, the same tag the byte version uses, so
            ' the log does not tell the two apart.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, _
                         "Error: " & ex.Message, _
                         "FDFDoc.FDFGetValue", 1)
            Return Nothing
        End Try
        ' Reached only when the loop ends without a match.
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, _
                               "Error: Field Not Found.", _
                               "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function

    '------------------------------------------------------------------------------------------------------
    ' Function:      FDFGetValueByteArray()
    '
    ' Purpose:       Retrieve the first value associated with a given field in the FDF Fields collection
    '                given the field name.
    '
    ' Parameters:    FieldName
    '                    String - Holds name of the field to get the value for
    '
    ' Returns:       Byte() - Returns the value of the field specified as a byte array or Nothing
    '                if the field could not be found
    '------------------------------------------------------------------------------------------------------
    Public Function FDFGetValueByteArray(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As Byte()
        Dim aFDFField As FDFField
        Try
            If Not (_FDF(_CurFDFDoc).struc_FDFFields Is Nothing) Then
                For Each aFDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        If aFDFField.FieldName & "" = FieldName Then
                            ' Like the character version, only the first value is converted, and
                            ' the same not-found and error paths apply.
                            Return StrToByteArray(aFDFField.FieldValue(0).ToString)
                        End If
                    Else
                        If LCase(aFDFField.FieldName) & "" = LCase(FieldName) Then
                            Return StrToByteArray(aFDFField.FieldValue(0).ToString)
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, _
                         "Error: " & ex.Message, _
                         "FDFDoc.FDFGetValue", 1)
            Return Nothing
        End Try
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, _
                               "Error: Field Not Found.", _
                               "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function


    '------------------------------------------------------------------------------------------------------
    ' Function:      FDFGetValues()
    '
    ' Purpose:       Retrieve all of the values associated with a given field in the FDF Fields collection
    '                given the field name.
    '
    ' Parameters:    FieldName
    '                    String - Holds name of the field to get the values for
    '
    ' Returns:       String() - Returns the string values of the field specified
    '------------------------------------------------------------------------------------------------------
    Public Function FDFGetValues(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As String()
        Dim aFDFField As FDFField
        Dim arr As Integer
        Dim arrTo As String
        Dim argFDFValues(0) As String
        Try
            If Not (_FDF(_CurFDFDoc).struc_FDFFields Is Nothing) Then
                For Each aFDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        If aFDFField.FieldName = FieldName Then
                            argFDFValues = aFDFField.FieldValue?.Clone()
                            ' A single empty value falls through to the Else and returns Nothing
                            ' rather than an array.
                            If argFDFValues.Length = 1 And argFDFValues(0) <> "" Then
                                ' TrimStart and TrimEnd remove every leading ( and every trailing
                                ' ), so "((a)" becomes "a", while inner parentheses stay.
                                argFDFValues(0) = argFDFValues(0).TrimStart(Chr(40)) 'Trim chr(40)
                                argFDFValues(0) = argFDFValues(0).TrimEnd(Chr(41)) 'Trim chr(41)

                                Return argFDFValues
                            ElseIf argFDFValues.Length > 1 Then
                                ' arrTo only drives the count; each pass trims argFDFValues(arr)
                                ' by index. arr starts at 0 here because every match returns
                                ' before this loop could run a second time.
                                For Each arrTo In argFDFValues
                                    argFDFValues(arr) = argFDFValues(arr).TrimStart(Chr(40)) 'Trim chr(40)
                                    argFDFValues(arr) = argFDFValues(arr).TrimEnd(Chr(41)) 'Trim chr(41)
                                    arr = arr + 1
                                Next

                                Return argFDFValues
                            Else
                                Return Nothing
                            End If
                        End If
                    Else
                        ' Case-insensitive matching also skips fields whose value array is Nothing
                        ' and keeps searching.
                        If LCase(aFDFField.FieldName) = LCase(FieldName) And aFDFField.FieldValue IsNot Nothing Then
                            argFDFValues = aFDFField.FieldValue.Clone()
                            If argFDFValues.Length > 0 Then
                                If argFDFValues.Length = 1 And argFDFValues(0) <> "" Then
                                    argFDFValues(0) = argFDFValues(0).TrimStart(Chr(40)) 'Trim chr(40)
                                    argFDFValues(0) = argFDFValues(0).TrimEnd(Chr(41)) 'Trim chr(41)

                                    Return argFDFValues
                                ElseIf argFDFValues.Length > 1 Then
                                    For Each arrTo In argFDFValues
                                        argFDFValues(arr) = argFDFValues(arr).TrimStart(Chr(40)) 'Trim chr(40)
                                        argFDFValues(arr) = argFDFValues(arr).TrimEnd(Chr(41)) 'Trim chr(41)
                                        arr = arr + 1
                                    Next

                                    Return argFDFValues
                                Else
                                    Return Nothing
                                End If
                            End If
                        End If
                    End If
                Next
                ' When no field matches, this is the one-element array from the declaration,
                ' holding Nothing, and not Nothing itself.
                Return argFDFValues
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' No error is logged here. The caller gets whatever argFDFValues held when the
            ' exception occurred, which can be the values of a matched field before trimming.
            Return argFDFValues
        End Try

    End Function

    '------------------------------------------------------------------------------------------------------
    ' Function:      FDFGetValues()
    '
    ' Purpose:       Retrieve all of the values associated with a given field in the FDF Fields collection
    '                given the field name.
    '
    ' Parameters:    FieldName
    '                    String - Holds name of the field to get the values for
    '                FormNumber
    '                    Integer - number of the form to search (starts at 0)
    ' Returns:       String() - Returns the string values of the field specified
    '------------------------------------------------------------------------------------------------------
    Public Function FDFGetValues(ByVal FieldName As String, ByVal FormNumber As Integer, Optional ByVal CaseSensitive As Boolean = False) As String()
        Dim aFDFField As FDFField
        Dim arr As Integer
        Dim arrTo As String
        Dim argFDFValues(0) As String
        Try
            If Not (XDPForm(FormNumber).struc_FDFFields Is Nothing) Then
                With XDPForm(FormNumber)
                    For Each aFDFField In .struc_FDFFields
                        If CaseSensitive Then
                            If aFDFField.FieldName = FieldName Then
                                argFDFValues = aFDFField.FieldValue?.Clone()
                                If argFDFValues.Length = 1 And argFDFValues(0) <> "" Then
                                    argFDFValues(0) = argFDFValues(0).TrimStart(Chr(40)) 'Trim chr(40)
                                    argFDFValues(0) = argFDFValues(0).TrimEnd(Chr(41)) 'Trim chr(41)

                                    Return argFDFValues
                                ElseIf argFDFValues.Length > 1 Then
                                    For Each arrTo In argFDFValues
                                        argFDFValues(arr) = argFDFValues(arr).TrimStart(Chr(40)) 'Trim chr(40)
                                        argFDFValues(arr) = argFDFValues(arr).TrimEnd(Chr(41)) 'Trim chr(41)
                                        arr = arr + 1
                                    Next

                                    Return argFDFValues
                                Else
                                    Return Nothing
                                End If
                            End If
                        Else
                            If LCase(aFDFField.FieldName) = LCase(FieldName) And aFDFField.FieldValue IsNot Nothing Then
                                argFDFValues = aFDFField.FieldValue.Clone()
                                If argFDFValues.Length > 0 Then
                                    If argFDFValues.Length = 1 And argFDFValues(0) <> "" Then
                                        argFDFValues(0) = argFDFValues(0).TrimStart(Chr(40)) 'Trim chr(40)
                                        argFDFValues(0) = argFDFValues(0).TrimEnd(Chr(41)) 'Trim chr(41)

                                        Return argFDFValues
                                    ElseIf argFDFValues.Length > 1 Then
                                        For Each arrTo In argFDFValues
                                            argFDFValues(arr) = argFDFValues(arr).TrimStart(Chr(40)) 'Trim chr(40)
                                            argFDFValues(arr) = argFDFValues(arr).TrimEnd(Chr(41)) 'Trim chr(41)
                                            arr = arr + 1
                                        Next

                                        Return argFDFValues
                                    Else
                                        Return Nothing
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' As in the document overload, a search with no match returns the one-element
                    ' array holding Nothing.
                    Return argFDFValues
                End With
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return argFDFValues
        End Try

    End Function

    '------------------------------------------------------------------------------------------------------
    ' Function:      FDFGetValues()
    '
    ' Purpose:       Retrieve all of the values associated with a given field in the FDF Fields collection
    '                given the field name.
    '
    ' Parameters:    FieldName
    '                    String - Holds name of the field to get the values for
    '                FormName
    '                    String - name of the form to search
    ' Returns:       String() - Returns the string values of the field specified
    '------------------------------------------------------------------------------------------------------
    Public Function FDFGetValues(ByVal FieldName As String, ByVal FormName As String, Optional ByVal CaseSensitive As Boolean = False) As String()
        Dim aFDFField As FDFField
        Dim arr As Integer
        Dim arrTo As String
        Dim argFDFValues(0) As String
        Try
            If Not (XDPForm(FormName).struc_FDFFields Is Nothing) Then
                With XDPForm(FormName)
                    For Each aFDFField In .struc_FDFFields
                        If CaseSensitive Then
                            ' This overload skips fields with a null or empty name before
                            ' comparing, in both matching modes.
                            If Not (String_IsNullOrEmpty(aFDFField.FieldName)) Then
                                If aFDFField.FieldName = FieldName Then
                                    argFDFValues = aFDFField.FieldValue?.Clone()
                                    If argFDFValues.Length = 1 And argFDFValues(0) <> "" Then
                                        argFDFValues(0) = argFDFValues(0).TrimStart(Chr(40)) 'Trim chr(40)
                                        argFDFValues(0) = argFDFValues(0).TrimEnd(Chr(41)) 'Trim chr(41)

                                        Return argFDFValues
                                    ElseIf argFDFValues.Length > 1 Then
                                        For Each arrTo In argFDFValues
                                            argFDFValues(arr) = argFDFValues(arr).TrimStart(Chr(40)) 'Trim chr(40)
                                            argFDFValues(arr) = argFDFValues(arr).TrimEnd(Chr(41)) 'Trim chr(41)
                                            arr = arr + 1
                                        Next

                                        Return argFDFValues
                                    Else
                                        Return Nothing
                                    End If
                                End If
                            End If
                        Else
                            If Not (String_IsNullOrEmpty(aFDFField.FieldName)) Then
                                If LCase(aFDFField.FieldName) = LCase(FieldName) And aFDFField.FieldValue IsNot Nothing Then
                                    argFDFValues = aFDFField.FieldValue.Clone()
                                    If argFDFValues.Length > 0 Then
                                        If argFDFValues.Length = 1 And argFDFValues(0) <> "" Then
                                            argFDFValues(0) = argFDFValues(0).TrimStart(Chr(40)) 'Trim chr(40)
                                            argFDFValues(0) = argFDFValues(0).TrimEnd(Chr(41)) 'Trim chr(41)

                                            Return argFDFValues
                                        ElseIf argFDFValues.Length > 1 Then
                                            For Each arrTo In argFDFValues
                                                argFDFValues(arr) = argFDFValues(arr).TrimStart(Chr(40)) 'Trim chr(40)
                                                argFDFValues(arr) = argFDFValues(arr).TrimEnd(Chr(41)) 'Trim chr(41)
                                                arr = arr + 1
                                            Next

                                            Return argFDFValues
                                        Else
                                            Return Nothing
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    Return argFDFValues
                End With
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return argFDFValues
        End Try

    End Function
    '------------------------------------------------------------------------------------------------------
    ' Function:      FDFGetFields()
    '
    ' Purpose:       Retrieve a list of fields named in the FieldNames semicolon-delimited list.
    '
    ' Parameters:    FieldNames
    '                    String - Holds name of the field(s) to get delimited by semicolon
    '                        leave ("") empty to retrieve all fields
    '
    ' Returns:       FDFFields - An array of FDFFieldtypes
    '------------------------------------------------------------------------------------------------------
    Public Function FDFGetFields(Optional ByVal FieldNames As String = "") As FDFField()
        ' This is the result when a failure happens before any resize: one slot at its default
        ' value.
        FDFGetFields = New FDFField(0) {}

        Dim aFDFField As FDFField
        Dim FieldName As String
        Dim arrFields() As String
        Dim i As Integer
        Try
            If FieldNames = "" Then
                ReDim FDFGetFields(_FDF(_CurFDFDoc).struc_FDFFields.Length - 1)
                ' With no names given, the stored fields array itself is returned, and the ReDim
                ' above is replaced by this assignment.
                FDFGetFields = _FDF(_CurFDFDoc).struc_FDFFields
            Else
                ' There is one result slot per semicolon-separated name, in the order given.
                ' "a;b;" yields 3 slots, and the last one matches only a field with an empty name.
                arrFields = FieldNames.Split(";")
                ReDim FDFGetFields(arrFields.Length - 1)
                Dim fieldSlots() As FDFField = FDFGetFields
                i = 0
                For Each FieldName In arrFields
                    For Each aFDFField In _FDF(_CurFDFDoc).struc_FDFFields
                        If Not aFDFField.FieldName Is Nothing AndAlso FieldName.ToLower = aFDFField.FieldName.ToLower Then
                            ' Matching ignores case and skips fields without a name. A name with
                            ' no match leaves its slot at its default value, and when several
                            ' fields match, the last one wins.
                            fieldSlots(i) = aFDFField
                        End If
                    Next
                    i = i + 1
                Next
            End If
        Catch ex As Exception
            ' Any failure, such as a missing fields collection, is logged as field-not-found. The
            ' slots filled so far are still returned.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, _
                                   "Error: " & ex.Message, _
                                   "FDFDoc.FDFGetFields", 1)
        End Try
    End Function


    '------------------------------------------------------------------------------------------------------
    ' Function:      FDFSetOnImportJavaScript()
    '
    ' Purpose:       Set a field's OnImport javascript.
    '
    ' Parameters:    bstrScript
    '                    String - Code to execute
    '                bBefore
    '                    Boolean - True if code should be executed before the value is set, False
    '                        if the code is executed after
    '
    ' Returns:       N/I
    '------------------------------------------------------------------------------------------------------
    Public Sub FDFSetOnImportJavaScript(ByVal bstrScript As String, ByVal bBefore As Boolean)
        Dim replaceExisting As Boolean
        Dim lPos As Integer

        Dim aFDFImportScript As FDFImportScript
        Try
            bstrScript = FDFCheckCharReverse(bstrScript)
            bstrScript = FDFCheckChar(bstrScript)

            If Not (_FDF(_CurFDFDoc).struc_ImportScripts Is Nothing) Then
                For Each aFDFImportScript In _FDF(_CurFDFDoc).struc_ImportScripts
                    ' The first stored script with the same timing and non-empty code is
                    ' replaced; lPos counts the entries before it.
                    If aFDFImportScript.Before = bBefore And aFDFImportScript.ScriptCode <> "" Then
                        ' found one
                        replaceExisting = True
                        Exit For
                    Else

                        replaceExisting = False
                    End If
                    lPos = lPos + 1
                Next
            End If
            If replaceExisting = True Then
                    _FDF(_CurFDFDoc).struc_ImportScripts(lPos).Before = bBefore
                _FDF(_CurFDFDoc).struc_ImportScripts(lPos).ScriptCode = bstrScript
            Else
                If Not (_FDF(_CurFDFDoc).struc_ImportScripts Is Nothing) Then

                    ' At most two scripts are kept, one before and one after. Once two are
                    ' stored, a script that replaces neither is not stored.
                    If _FDF(_CurFDFDoc).struc_ImportScripts.Length < 2 Then
                        ' Grows the array by one, so a single stored script at index 0 is joined
                        ' by the new one at index 1.
                        ReDim Preserve _FDF(_CurFDFDoc).struc_ImportScripts(_FDF(_CurFDFDoc).struc_ImportScripts.Length)
                        _FDF(_CurFDFDoc).struc_ImportScripts(_FDF(_CurFDFDoc).struc_ImportScripts.Length - 1).ScriptCode = bstrScript
                        _FDF(_CurFDFDoc).struc_ImportScripts(_FDF(_CurFDFDoc).struc_ImportScripts.Length - 1).Before = bBefore

                    End If
                Else
                    ' An empty script is not stored when no scripts exist yet, but it can be
                    ' appended to an existing list.
                    If bstrScript <> "" Then
                        ReDim Preserve _FDF(_CurFDFDoc).struc_ImportScripts(0)
                        _FDF(_CurFDFDoc).struc_ImportScripts(0).ScriptCode = bstrScript
                        _FDF(_CurFDFDoc).struc_ImportScripts(0).Before = bBefore
                    End If
                End If
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, _
                         "Error: " & ex.Message, _
                         "FDFDoc.FDFSetOnImportJavaScript", 1)
        End Try
    End Sub


    '------------------------------------------------------------------------------------------------------
    ' Function:      FDFSetHideAction()
    '
    ' Purpose:       Adds or sets a hide action type
    '
    ' Parameters:    FieldName
    '                    String - Holds name of the field
    '                WhichTrigger
    '                    FDFActionTrigger - Specifies whether the field is hidden when up, down or both
    '                bstrTheTarget
    '                    String - Field(s) or Form(s) which are affected
    '                isHide
    '                    Boolean - Hide the target (True) or show the target (False)
    '
    '
    ' Returns:       N/I
    '------------------------------------------------------------------------------------------------------
    Public Sub FDFSetHideAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal bstrTheTarget As String, Optional ByVal isHide As Boolean = True)
        Dim replaceExisting As Boolean
        Dim lPos As Integer

        Dim aFDFHideAction As FDFHideAction
        Try
            ' Looks for the first action on the same field name and trigger; with no actions stored yet, replaceExisting
            ' stays False and the first action is created below.
            If Not (_FDF(_CurFDFDoc).struc_HideActions Is Nothing) Then
                For Each aFDFHideAction In _FDF(_CurFDFDoc).struc_HideActions

                    If aFDFHideAction.FieldName = FieldName And aFDFHideAction.Trigger = whichTrigger Then
                        If whichTrigger = FDFActionTrigger.FDFUp And aFDFHideAction.Trigger = FDFActionTrigger.FDFUp _
                        Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            replaceExisting = True
                            Exit For
                        Else
                            replaceExisting = False
                            Exit For
                        End If
                    End If
                    ' lPos counts the entries passed before the first match, so after Exit
                    ' For it indexes the matched action. The name comparison here is
                    ' case-sensitive, unlike the field lookups.
                    lPos = lPos + 1
                Next
            End If
            If replaceExisting = True Then

                _FDF(_CurFDFDoc).struc_HideActions(lPos).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_HideActions(lPos).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_HideActions(lPos).Target = bstrTheTarget
                _FDF(_CurFDFDoc).struc_HideActions(lPos).Hide = isHide
            Else
                If Not (_FDF(_CurFDFDoc).struc_HideActions Is Nothing) Then
                    ' Grows the array by one: a list of 3 actions gets indices 0 to 3, and the new
                    ' action goes at index 3.
                    ReDim Preserve _FDF(_CurFDFDoc).struc_HideActions(_FDF(_CurFDFDoc).struc_HideActions.Length)
                    _FDF(_CurFDFDoc).struc_HideActions(_FDF(_CurFDFDoc).struc_HideActions.Length - 1).FieldName = FieldName
                    _FDF(_CurFDFDoc).struc_HideActions(_FDF(_CurFDFDoc).struc_HideActions.Length - 1).Trigger = whichTrigger
                    _FDF(_CurFDFDoc).struc_HideActions(_FDF(_CurFDFDoc).struc_HideActions.Length - 1).Target = bstrTheTarget
                    _FDF(_CurFDFDoc).struc_HideActions(_FDF(_CurFDFDoc).struc_HideActions.Length - 1).Hide = isHide
                Else
                    ' Only the very first action must name both a field and a target; appended
                    ' actions are stored even when either is empty.
                    If FieldName <> "" And bstrTheTarget <> "" Then
                        ReDim Preserve _FDF(_CurFDFDoc).struc_HideActions(0)
                        _FDF(_CurFDFDoc).struc_HideActions(0).FieldName = FieldName
                        _FDF(_CurFDFDoc).struc_HideActions(0).Trigger = whichTrigger
                        _FDF(_CurFDFDoc).struc_HideActions(0).Target = bstrTheTarget
                        _FDF(_CurFDFDoc).struc_HideActions(0).Hide = isHide
                    End If
                End If
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, _
                         "Error: " & ex.Message, _
                         "FDFDoc.FDFSetHideAction", 1)
        End Try
    End Sub

#End Region

End Class
