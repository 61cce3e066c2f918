' Builds PDF action dictionary fragments for the current FDF document, held at _FDF(_CurFDFDoc).
' It reads the document's stored JavaScript, submit, import-data, named, hide and import-script
' entries and joins them as text. The per-field getters and the document-wide ImportData and Named
' getters set each emitted entry's Exported flag, so an entry is written once unless a plural
' getter is called with IncludeExported. Calling a per-field getter first therefore keeps that
' entry out of a later plural call that leaves IncludeExported False. ReturnTriggerString supplies
' the event key used inside /AA, while the FDFUp trigger is written as a direct /A entry. The two
' HasField checks only inspect the action list and change nothing.
Imports System
Imports System.Xml.XPath
Partial Public Class FDFDoc_Class
    Implements IDisposable


    ''' <summary>
    ''' Reports whether the current document holds a URL-type action for the field. Both names are
    ''' lowercased before comparing, so "Email" matches "email". Any exception is logged to
    ''' _FDFErrors and answered with False.
    ''' </summary>
    Private Function HasField_URLActions(ByVal field_Name As String) As Boolean
        Try
            ' A Nothing action list means no actions were added, so the check falls through to
            ' False.
            If Not (_FDF(_CurFDFDoc).struc_FDFActions Is Nothing) Then
                Dim objAction As FDFDoc_Class.FDFActions
                For Each objAction In _FDF(_CurFDFDoc).struc_FDFActions
                    If objAction.FieldName.ToLower = field_Name.ToLower Then
                        If objAction.ActionType = FDFDoc_Class.ActionTypes.URL Then Return True
                    End If
                Next objAction
            End If
            Return (False)
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.HasDocJavaScripts", 1)
            Return (False)
        End Try
    End Function


    ''' <summary>
    ''' Same search as HasField_URLActions, but for JavaScript-type actions. Names are compared
    ''' lowercased, and failures are logged and answered with False.
    ''' </summary>
    Private Function HasField_JavascriptActions(ByVal field_Name As String) As Boolean
        Try
            If Not (_FDF(_CurFDFDoc).struc_FDFActions Is Nothing) Then
                Dim objAction As FDFDoc_Class.FDFActions
                For Each objAction In _FDF(_CurFDFDoc).struc_FDFActions
                    If objAction.FieldName.ToLower = field_Name.ToLower Then
                        If objAction.ActionType = FDFDoc_Class.ActionTypes.JavaScript Then Return True
                    End If
                Next objAction
            End If
            Return (False)
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.HasDocJavaScripts", 1)
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Maps a trigger to the key written inside an /AA dictionary; for example, FDFExit gives "X",
    ''' so the entry reads "/AA &lt;&lt; /X &lt;&lt; ... &gt;&gt; &gt;&gt;". FDFUp yields an empty
    ''' key because callers write Up actions as a direct /A entry and never use this key for them.
    ''' Unlisted values also give "".
    ''' </summary>
    Private Function ReturnTriggerString(ByVal whichTrigger As FDFActionTrigger) As String
        Select Case whichTrigger
            Case FDFDoc_Class.FDFActionTrigger.FDFEnter : Return ("E")
            Case FDFDoc_Class.FDFActionTrigger.FDFExit : Return ("X")
            Case FDFDoc_Class.FDFActionTrigger.FDFDown : Return ("D")
            Case FDFDoc_Class.FDFActionTrigger.FDFUp : Return ("")
            Case FDFDoc_Class.FDFActionTrigger.FDFOnFocus : Return ("Fo")
            Case FDFDoc_Class.FDFActionTrigger.FDFOnBlur : Return ("Bl")
            Case FDFDoc_Class.FDFActionTrigger.FDFCalculate : Return ("C")
            Case FDFDoc_Class.FDFActionTrigger.FDFFormat : Return ("F")
            Case FDFDoc_Class.FDFActionTrigger.FDFKeystroke : Return ("K")
            Case FDFDoc_Class.FDFActionTrigger.FDFValidate : Return ("V")
            Case Else : Return ("")
        End Select
    End Function

    ''' <summary>
    ''' Builds the JavaScript action text for one field. FDFEnter, the default, works as a wildcard:
    ''' it matches entries with any trigger, while any other value matches only entries carrying
    ''' that same trigger.
    ''' </summary>
    Private Function FDFGetJSAction(ByVal FieldName As String, Optional ByVal Trigger As FDFDoc_Class.FDFActionTrigger = FDFDoc_Class.FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
        Dim strAction As String = ""
        If Not (_FDF(_CurFDFDoc).struc_FDFActions Is Nothing) Then
            Dim intCount As Integer = 0
            Dim objAction As FDFDoc_Class.FDFActions
            For Each objAction In _FDF(_CurFDFDoc).struc_FDFActions

                ' VB And and Or evaluate every operand here. The entry must belong to the field,
                ' be JavaScript and not have been emitted before.
                If (objAction.FieldName = FieldName And objAction.ActionType = FDFDoc_Class.ActionTypes.JavaScript And _
              Not objAction.Exported) And (Trigger = objAction.Trigger Or Trigger = FDFDoc_Class.FDFActionTrigger.FDFEnter) Then
                    Select Case objAction.Trigger
                        ' Up actions become a plain /A entry, for example " /A << /S /JavaScript
                        ' /JS (code) >> ", with no extra closing brackets.
                        Case FDFDoc_Class.FDFActionTrigger.FDFUp : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /JavaScript /JS (" & objAction.JavaScript_URL & ") >> "
                        ' Other triggers are nested under /AA with their key: FDFExit with script
                        ' "f()" gives " /AA << /X << /S /JavaScript /JS (f()) >> >> ". With
                        ' IncludeTrigger False only " << /S /JavaScript /JS (f()) >> " remains, so
                        ' the caller must supply the key. The inner test against FDFUp cannot hold
                        ' in this branch, so it always writes AA.
                        Case Else : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(objAction.Trigger), "") & " << /S /JavaScript /JS (" & objAction.JavaScript_URL & ") >> " & IIf(IncludeTrigger, ">> ", "")
                    End Select
                    ' The flag is written through the array index rather than the loop variable.
                    ' For that reason intCount must advance for every element, matched or not, so
                    ' it stays equal to the element's position.
                    _FDF(_CurFDFDoc).struc_FDFActions(intCount).Exported = True
                End If
                intCount += 1
            Next objAction
        End If
        ' Returns "" when nothing matched, which lets callers append the result unconditionally.
        Return (strAction & "")
    End Function
    ''' <summary>
    ''' Emits every unexported ImportData action for the field. Only the name and the export flag
    ''' filter here, so the Trigger argument does not narrow the result. The /AA form ends with
    ''' "&gt;&gt;" without a trailing space, unlike the JavaScript builder.
    ''' </summary>
    Private Function FDFGetImportDataAction(ByVal FieldName As String, Optional ByVal Trigger As FDFDoc_Class.FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
        Dim strAction As String = ""
        If Not (_FDF(_CurFDFDoc).struc_ImportDataAction Is Nothing) Then
            Dim intCount As Integer = 0
            Dim objAction As FDFDoc_Class.FDFImportDataAction
            For Each objAction In _FDF(_CurFDFDoc).struc_ImportDataAction

                If (objAction.FieldName = FieldName And Not objAction.Exported) Then
                    Select Case objAction.Trigger
                        Case FDFDoc_Class.FDFActionTrigger.FDFUp : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /ImportData /F (" & objAction.FileName & ") >> "
                        Case Else : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(objAction.Trigger), "") & " << /S /ImportData /F (" & objAction.FileName & ") >> " & IIf(IncludeTrigger, ">>", "")
                    End Select
                    _FDF(_CurFDFDoc).struc_ImportDataAction(intCount).Exported = True
                End If
                intCount += 1
            Next objAction
        End If
        Return (strAction & "")
    End Function
    ''' <summary>
    ''' Emits ImportData actions across all fields, with the same /A and /AA layout as the per-field
    ''' builder.
    ''' </summary>
    Private Function FDFGetImportDataActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFDoc_Class.FDFActionTrigger = FDFDoc_Class.FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
        Dim strAction As String = ""
        If Not (_FDF(_CurFDFDoc).struc_ImportDataAction Is Nothing) Then
            Dim intCount As Integer = 0
            Dim objAction As FDFDoc_Class.FDFImportDataAction
            For Each objAction In _FDF(_CurFDFDoc).struc_ImportDataAction
                ' Unexported entries pass when their trigger matches or when Trigger is FDFEnter.
                ' Already exported entries pass only when IncludeExported is True, and setting
                ' their flag again changes nothing.
                If (objAction.Exported And IncludeExported) Or (Not objAction.Exported And (Trigger = objAction.Trigger Or Trigger = FDFDoc_Class.FDFActionTrigger.FDFEnter)) Then
                    Select Case objAction.Trigger
                        Case FDFDoc_Class.FDFActionTrigger.FDFUp : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /ImportData /F (" & objAction.FileName & ") >> "
                        Case Else : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(objAction.Trigger), "") & " << /S /ImportData /F (" & objAction.FileName & ") >> " & IIf(IncludeTrigger, ">> ", "")
                    End Select
                    _FDF(_CurFDFDoc).struc_ImportDataAction(intCount).Exported = True
                End If
                intCount += 1
            Next objAction
        End If
        Return (strAction & "")
    End Function

    ''' <summary>
    ''' Collects the import scripts whose Before flag equals the argument. With iText the code is
    ''' joined as raw text, each piece preceded by a newline; otherwise each piece becomes
    ''' "/Before(code) " or "/After(code) ". Import scripts carry no Exported flag, so repeated
    ''' calls return the same text.
    ''' </summary>
    Private Function FDFGetImportJSAction(Optional ByVal Before As Boolean = False, Optional ByVal iText As Boolean = False) As String
        Dim strAction As String = ""
        If Not (_FDF(_CurFDFDoc).struc_ImportScripts Is Nothing) Then
            Dim objAction As FDFDoc_Class.FDFImportScript
            For Each objAction In _FDF(_CurFDFDoc).struc_ImportScripts
                ' String.Concat with "" turns a Nothing ScriptCode into "", so null and empty
                ' scripts are both skipped.
                If (objAction.Before = Before And Not String.Concat(objAction.ScriptCode, "") = "") Then
                    If iText Then strAction += Environment.NewLine & objAction.ScriptCode Else _
                    strAction = strAction & IIf(objAction.Before, "/Before", "/After") & "(" & objAction.ScriptCode & ") "
                End If
            Next objAction
        End If
        Return (strAction & "")
    End Function

    ''' <summary>
    ''' Collects every non-empty import script, Before and After alike; for example, Before "a" and
    ''' After "b" give " /Before(a)  /After(b) ".
    ''' </summary>
    Private Function FDFGetImportJSActions(Optional ByVal IncludeBrackets As Boolean = False, Optional ByVal iText As Boolean = False) As String
        Dim strAction As String = ""
        Dim fieldCount As Integer = 0
        If Not (_FDF(_CurFDFDoc).struc_ImportScripts Is Nothing) Then
            Dim objAction As FDFDoc_Class.FDFImportScript
            For Each objAction In _FDF(_CurFDFDoc).struc_ImportScripts
                If Not String.Concat(objAction.ScriptCode, "") = "" Then
                    ' In this single-line If, the statement after the colon belongs to the Else
                    ' branch. So fieldCount counts only scripts written in dictionary form and
                    ' stays 0 in iText mode.
                    If iText Then strAction += Environment.NewLine & objAction.ScriptCode Else _
                    strAction = strAction & " /" & IIf(objAction.Before, "Before", "After") & "(" & objAction.ScriptCode & ") " : fieldCount += 1
                End If
            Next objAction
            ' Brackets wrap only a non-empty dictionary-form result. With IncludeBrackets the
            ' example above becomes "<<  /Before(a)  /After(b)  >> ", while iText output and an
            ' empty result are never wrapped.
            If fieldCount > 0 Then
                If IncludeBrackets Then strAction = "<< " & strAction & " >> " Else _
                    strAction = strAction
            End If
        End If
        Return (strAction & "")
    End Function

    ''' <summary>
    ''' Builds SubmitForm actions for the field from Submit-type entries in the shared action list,
    ''' writing the target stored in JavaScript_URL as the /F string. Trigger filtering, /A versus
    ''' /AA placement and Exported marking follow FDFGetJSAction.
    ''' </summary>
    Private Function FDFGetSubmitAction(ByVal FieldName As String, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
        Dim strAction As String = ""
        If Not (_FDF(_CurFDFDoc).struc_FDFActions Is Nothing) Then
            Dim intCount As Integer = 0
            Dim objAction As FDFDoc_Class.FDFActions
            For Each objAction In _FDF(_CurFDFDoc).struc_FDFActions

                If (objAction.FieldName = FieldName And objAction.ActionType = FDFDoc_Class.ActionTypes.Submit And _
                    Not objAction.Exported) And (Trigger = objAction.Trigger Or Trigger = FDFDoc_Class.FDFActionTrigger.FDFEnter) Then
                    Select Case objAction.Trigger
                        Case FDFActionTrigger.FDFUp : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /SubmitForm /F (" & objAction.JavaScript_URL & ") >> "
                        Case Else : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(objAction.Trigger), "") & " << /S /SubmitForm /F (" & objAction.JavaScript_URL & ") >> " & IIf(IncludeTrigger, ">> ", "")
                    End Select
                    _FDF(_CurFDFDoc).struc_FDFActions(intCount).Exported = True
                End If
                intCount += 1
            Next objAction
        End If
        Return (strAction & "")
    End Function

    ''' <summary>
    ''' Builds Named actions for the field. The name is written bare as a PDF name after /N rather
    ''' than as a parenthesized string; for example, Name "NextPage" gives "/N /NextPage".
    ''' </summary>
    Private Function FDFGetNamedAction(ByVal FieldName As String, Optional ByVal Trigger As FDFDoc_Class.FDFActionTrigger = FDFDoc_Class.FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
        Dim strAction As String = ""
        If Not (_FDF(_CurFDFDoc).struc_NamedActions Is Nothing) Then
            Dim intCount As Integer = 0
            Dim objAction As FDFDoc_Class.FDFNamedAction
            For Each objAction In _FDF(_CurFDFDoc).struc_NamedActions

                If (objAction.FieldName = FieldName And Not objAction.Exported) And (Trigger = objAction.Trigger Or Trigger = FDFDoc_Class.FDFActionTrigger.FDFEnter) Then
                    Select Case objAction.Trigger
                        Case FDFDoc_Class.FDFActionTrigger.FDFUp : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /Named /N /" & objAction.Name & " >> "
                        Case Else : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(objAction.Trigger), "") & " << /S /Named /N /" & objAction.Name & " >> " & IIf(IncludeTrigger, ">> ", "")
                    End Select
                    _FDF(_CurFDFDoc).struc_NamedActions(intCount).Exported = True
                End If
                intCount += 1
            Next objAction
        End If
        Return (strAction & "")
    End Function
    ''' <summary>
    ''' Document-wide counterpart of FDFGetNamedAction, following the same IncludeExported and
    ''' FDFEnter-wildcard rules as FDFGetImportDataActions. Its /AA form ends with "&gt;&gt;"
    ''' without a trailing space.
    ''' </summary>
    Private Function FDFGetNamedActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFDoc_Class.FDFActionTrigger = FDFDoc_Class.FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
        Dim strAction As String = ""
        If Not (_FDF(_CurFDFDoc).struc_NamedActions Is Nothing) Then
            Dim intCount As Integer = 0
            Dim objAction As FDFDoc_Class.FDFNamedAction
            For Each objAction In _FDF(_CurFDFDoc).struc_NamedActions
                If (objAction.Exported And IncludeExported) Or (Not objAction.Exported And (Trigger = objAction.Trigger Or Trigger = FDFDoc_Class.FDFActionTrigger.FDFEnter)) Then
                    Select Case objAction.Trigger
                        Case FDFDoc_Class.FDFActionTrigger.FDFUp : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /Named /N /" & objAction.Name & " >> "
                        Case Else : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(objAction.Trigger), "") & " << /S /Named /N /" & objAction.Name & " >> " & IIf(IncludeTrigger, ">>", "")
                    End Select
                    _FDF(_CurFDFDoc).struc_NamedActions(intCount).Exported = True
                End If
                intCount += 1
            Next objAction
        End If
        Return (strAction & "")
    End Function
    ''' <summary>
    ''' Builds Hide actions for the field, writing Target as the /T string. Trigger filtering and
    ''' Exported marking match the other per-field builders.
    ''' </summary>
    Private Function FDFGetHideAction(ByVal FieldName As String, Optional ByVal Trigger As FDFDoc_Class.FDFActionTrigger = FDFDoc_Class.FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
        Dim strAction As String = ""
        If Not (_FDF(_CurFDFDoc).struc_HideActions Is Nothing) Then
            Dim intCount As Integer = 0
            Dim objAction As FDFDoc_Class.FDFHideAction
            For Each objAction In _FDF(_CurFDFDoc).struc_HideActions

                If (objAction.FieldName = FieldName And Not objAction.Exported) And (Trigger = objAction.Trigger Or Trigger = FDFDoc_Class.FDFActionTrigger.FDFEnter) Then
                    Select Case objAction.Trigger
                        ' "/H false" is added only when Hide is False, which makes the action show
                        ' the target instead of hiding it. When Hide is True the key is left out,
                        ' for example " /A << /S /Hide /T (Box1)  >> ", since hiding is the PDF
                        ' default.
                        Case FDFDoc_Class.FDFActionTrigger.FDFUp : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /Hide /T (" & objAction.Target & ") " & IIf(objAction.Hide, "", "/H false") & " >> "
                        Case Else : strAction = strAction & IIf(IncludeTrigger, " /" & IIf(objAction.Trigger = FDFDoc_Class.FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(objAction.Trigger), "") & " << /S /Hide /T (" & objAction.Target & ") " & IIf(objAction.Hide, "", "/H false") & " >> " & IIf(IncludeTrigger, ">> ", "")
                    End Select
                    _FDF(_CurFDFDoc).struc_HideActions(intCount).Exported = True
                End If
                intCount += 1
            Next objAction
        End If
        Return (strAction & "")
    End Function
End Class
