' Records form-field actions and document-level JavaScript for the FDF document selected by
' _CurFDFDoc, and answers lookups on them for the rest of the class. The per-field setters share
' one pattern. They scan the relevant array for an entry with the same field name and trigger and
' overwrite it in place if one is found. Otherwise they grow the array by one with ReDim Preserve,
' creating it only when the field name is non-empty. JavaScript, reset and URL actions all share
' struc_FDFActions and are told apart by ActionType, while import-data and named actions each have
' their own array. Every method catches its exceptions and passes them to _FDFErrors.FDFAddError
' instead of throwing, so callers learn of failures only through that error list or a default
' return value.
#Region "Imports"
Imports System.Web
Imports System.String
#End Region

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Class Variables"
#End Region

    ''' <summary>
    ''' Stores the file to import for a field and trigger in struc_ImportDataAction, either updating
    ''' the matching entry or adding a new one at the end of the array.
    ''' </summary>
    Public Sub FDFSetImportDataAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal bstrTheFile As String)
        Try
            ' Both locals start at their defaults (False and 0), so an empty or missing array
            ' falls through to the append or create branches below.
            Dim replaceExisting As Boolean
            Dim cnt As Integer
            If Not _FDF(_CurFDFDoc).struc_ImportDataAction Is Nothing Then
                For Each Imp As FDFImportDataAction In _FDF(_CurFDFDoc).struc_ImportDataAction
                    If Imp.FieldName = FieldName And Imp.Trigger = whichTrigger Then
                        ' Only the first entry with the same FieldName and trigger is replaced,
                        ' and the name comparison is case-sensitive; otherwise a new entry is
                        ' appended.
                        If (whichTrigger = FDFActionTrigger.FDFUp And Imp.Trigger = FDFActionTrigger.FDFUp) Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            replaceExisting = True '' found item & replace
                        Else
                            replaceExisting = False
                        End If
                        Exit For
                    Else
                        ' cnt counts only the non-matching entries before Exit For, so when replaceExisting is
                        ' True it is the index of the matching entry. For example, a match at the
                        ' third element leaves cnt = 2.
                        cnt += 1
                    End If
                Next
            End If
            ' The replacement overwrites only FieldName, Trigger and FileName at index cnt, so any
            ' other members of that entry keep their earlier values.
            If replaceExisting = True Then
                _FDF(_CurFDFDoc).struc_ImportDataAction(cnt).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_ImportDataAction(cnt).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_ImportDataAction(cnt).FileName = bstrTheFile
            ElseIf Not _FDF(_CurFDFDoc).struc_ImportDataAction Is Nothing Then
                ' ReDim Preserve with the old Length as the new upper bound grows the array by
                ' exactly one. For example, 3 entries become 4, and the writes below go to index
                ' Length - 1 = 3. This branch does not check FieldName, so an empty name is
                ' appended once the array exists.
                ReDim Preserve _FDF(_CurFDFDoc).struc_ImportDataAction(_FDF(_CurFDFDoc).struc_ImportDataAction.Length)
                _FDF(_CurFDFDoc).struc_ImportDataAction(_FDF(_CurFDFDoc).struc_ImportDataAction.Length - 1).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_ImportDataAction(_FDF(_CurFDFDoc).struc_ImportDataAction.Length - 1).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_ImportDataAction(_FDF(_CurFDFDoc).struc_ImportDataAction.Length - 1).FileName = bstrTheFile
            ElseIf Not FieldName = "" Then
                ' Creating the array from Nothing yields one element at index 0. When the array is
                ' still Nothing and FieldName is empty, nothing is stored.
                ReDim Preserve _FDF(_CurFDFDoc).struc_ImportDataAction(0)
                _FDF(_CurFDFDoc).struc_ImportDataAction(0).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_ImportDataAction(0).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_ImportDataAction(0).FileName = bstrTheFile
            End If
        Catch ex As Exception
            ' The exception is swallowed after being logged, so a failure part-way can leave an
            ' entry with only some of its fields written.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetImportDataAction", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Same find-or-append flow as the import-data setter, but on struc_NamedActions, with the name
    ''' kept in Name. Because this array is separate, a named action never replaces or is replaced
    ''' by an entry in struc_FDFActions for the same field and trigger.
    ''' </summary>
    Public Sub FDFSetNamedAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal theName As String)
        Try
            Dim replaceExisting As Boolean
            Dim cnt As Integer
            If Not _FDF(_CurFDFDoc).struc_NamedActions Is Nothing Then
                For Each act As FDFNamedAction In _FDF(_CurFDFDoc).struc_NamedActions
                    If act.FieldName = FieldName And act.Trigger = whichTrigger Then
                        If (whichTrigger = FDFActionTrigger.FDFUp And act.Trigger = FDFActionTrigger.FDFUp) Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            replaceExisting = True '' found item & replace
                        Else
                            replaceExisting = False
                        End If
                        Exit For
                    Else
                        cnt += 1
                    End If
                Next
            End If
            If replaceExisting = True Then
                _FDF(_CurFDFDoc).struc_NamedActions(cnt).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_NamedActions(cnt).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_NamedActions(cnt).Name = theName
            ElseIf Not _FDF(_CurFDFDoc).struc_NamedActions Is Nothing Then
                ' Appends one slot, as in the import-data setter. For example, with 2 existing
                ' entries the new one lands at index 2.
                ReDim Preserve _FDF(_CurFDFDoc).struc_NamedActions(_FDF(_CurFDFDoc).struc_NamedActions.Length)
                _FDF(_CurFDFDoc).struc_NamedActions(_FDF(_CurFDFDoc).struc_NamedActions.Length - 1).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_NamedActions(_FDF(_CurFDFDoc).struc_NamedActions.Length - 1).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_NamedActions(_FDF(_CurFDFDoc).struc_NamedActions.Length - 1).Name = theName
            ElseIf Not FieldName = "" Then
                ReDim Preserve _FDF(_CurFDFDoc).struc_NamedActions(0)
                _FDF(_CurFDFDoc).struc_NamedActions(0).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_NamedActions(0).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_NamedActions(0).Name = theName
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetNamedAction", 1)
        End Try
    End Sub

    ''' <summary>
    ''' The match ignores ActionType, so a script set on a field and trigger that already holds a
    ''' reset or URL action in struc_FDFActions overwrites that entry. The script text is stored as
    ''' given, with none of the character processing FDFAddDocJavaScript applies.
    ''' </summary>
    Private Sub FDFAddJSAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal theScript As String)
        Try
            Dim replaceExisting As Boolean
            Dim cnt As Integer
            If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                For Each act As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    If act.FieldName = FieldName And act.Trigger = whichTrigger Then
                        If (whichTrigger = FDFActionTrigger.FDFUp And act.Trigger = FDFActionTrigger.FDFUp) Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            replaceExisting = True '' found item & replace
                        Else
                            replaceExisting = False
                        End If
                        Exit For
                    Else
                        cnt += 1
                    End If
                Next
            End If
            If replaceExisting = True Then
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).JavaScript_URL = theScript
                ' Rewriting ActionType is what turns a replaced reset or URL entry into a
                ' JavaScript one. The later lookups select entries by this value.
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).ActionType = ActionTypes.JavaScript
            ElseIf Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length)
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).JavaScript_URL = theScript
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).ActionType = ActionTypes.JavaScript
            ElseIf Not FieldName = "" Then
                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFActions(0)
                _FDF(_CurFDFDoc).struc_FDFActions(0).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(0).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_FDFActions(0).JavaScript_URL = theScript
                _FDF(_CurFDFDoc).struc_FDFActions(0).ActionType = ActionTypes.JavaScript
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFAddJSAction", 1)
        End Try
    End Sub

    ''' <summary>
    ''' A reset action carries no payload, so only the field name, trigger and ActionType are
    ''' written. When it replaces an existing entry, JavaScript_URL keeps whatever text that entry
    ''' held before.
    ''' </summary>
    Public Sub FDFSetResetFormAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger)
        Try
            Dim replaceExisting As Boolean
            Dim cnt As Integer
            If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                For Each act As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    If act.FieldName = FieldName And act.Trigger = whichTrigger Then
                        If (whichTrigger = FDFActionTrigger.FDFUp And act.Trigger = FDFActionTrigger.FDFUp) Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            replaceExisting = True '' found item & replace
                        Else
                            replaceExisting = False
                        End If
                        Exit For
                    Else
                        cnt += 1
                    End If
                Next
            End If
            If replaceExisting = True Then
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).Trigger = whichTrigger
                ' After this line, HasField_ResetActions reports True for the field, and the entry
                ' no longer counts as a submit action if it was one.
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).ActionType = ActionTypes.Reset
            ElseIf Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length)
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).ActionType = ActionTypes.Reset
            ElseIf Not FieldName = "" Then
                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFActions(0)
                _FDF(_CurFDFDoc).struc_FDFActions(0).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(0).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_FDFActions(0).ActionType = ActionTypes.Reset
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetResetFormAction", 1)
        End Try
    End Sub

    ''' <summary>
    ''' The URL goes into JavaScript_URL, the same member that holds script text for JavaScript
    ''' entries. ActionType set to URL is what marks which meaning applies.
    ''' </summary>
    Public Sub FDFSetURIAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal URl As String)
        Try
            Dim replaceExisting As Boolean
            Dim cnt As Integer
            If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                For Each act As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    If act.FieldName = FieldName And act.Trigger = whichTrigger Then
                        If (whichTrigger = FDFActionTrigger.FDFUp And act.Trigger = FDFActionTrigger.FDFUp) Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            replaceExisting = True '' found item & replace
                        Else
                            replaceExisting = False
                        End If
                        Exit For
                    Else
                        cnt += 1
                    End If
                Next
            End If
            If replaceExisting = True Then
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).Trigger = whichTrigger
                ' Replacing a JavaScript entry with a URL, or the reverse, simply overwrites the
                ' shared JavaScript_URL text.
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).JavaScript_URL = URl
                _FDF(_CurFDFDoc).struc_FDFActions(cnt).ActionType = ActionTypes.URL
            ElseIf Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length)
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).JavaScript_URL = URl
                _FDF(_CurFDFDoc).struc_FDFActions(_FDF(_CurFDFDoc).struc_FDFActions.Length - 1).ActionType = ActionTypes.URL
            ElseIf Not FieldName = "" Then
                ReDim Preserve _FDF(_CurFDFDoc).struc_FDFActions(0)
                _FDF(_CurFDFDoc).struc_FDFActions(0).FieldName = FieldName
                _FDF(_CurFDFDoc).struc_FDFActions(0).Trigger = whichTrigger
                _FDF(_CurFDFDoc).struc_FDFActions(0).JavaScript_URL = URl
                _FDF(_CurFDFDoc).struc_FDFActions(0).ActionType = ActionTypes.URL
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetURIAction", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a named document-level script. Unlike the field setters, it never looks for an existing
    ''' entry, so repeated names produce duplicate entries. Entries are kept in call order, which is
    ''' the order GetDocJavaScripts emits them.
    ''' </summary>
    Public Sub FDFAddDocJavaScript(ByVal bstrScriptName As String, ByVal bstrScript As String)
        Try
            ' The script passes through FDFCheckCharReverse first and then FDFCheckChar, and the
            ' stored ScriptCode is the result of that pair in this order.
            bstrScript = FDFCheckCharReverse(bstrScript)
            bstrScript = FDFCheckChar(bstrScript)
            ' Once the array exists, entries are appended even when bstrScriptName is empty. The
            ' name check below applies only to the very first script.
            If Not _FDF(_CurFDFDoc).struc_DocScript Is Nothing Then
                ReDim Preserve _FDF(_CurFDFDoc).struc_DocScript(_FDF(_CurFDFDoc).struc_DocScript.Length)
                _FDF(_CurFDFDoc).struc_DocScript(_FDF(_CurFDFDoc).struc_DocScript.Length - 1).ScriptName = bstrScriptName
                _FDF(_CurFDFDoc).struc_DocScript(_FDF(_CurFDFDoc).struc_DocScript.Length - 1).ScriptCode = bstrScript
            ElseIf Not bstrScriptName = "" Then
                ' ReDim Preserve on a Nothing array creates a one-element array, so Length - 1 on
                ' the next lines is 0.
                ReDim Preserve _FDF(_CurFDFDoc).struc_DocScript(0)
                _FDF(_CurFDFDoc).struc_DocScript(_FDF(_CurFDFDoc).struc_DocScript.Length - 1).ScriptName = bstrScriptName
                _FDF(_CurFDFDoc).struc_DocScript(_FDF(_CurFDFDoc).struc_DocScript.Length - 1).ScriptCode = bstrScript
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFAddDocJavaScript", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one string from all document scripts in stored order. With iText True, each
    ''' ScriptCode is preceded by a newline, so scripts "a" and "b" give NewLine &amp; "a" &amp;
    ''' NewLine &amp; "b". With iText False, it emits "(name) (code)" pairs instead. It returns ""
    ''' when there are no scripts or on error.
    ''' </summary>
    Private Function GetDocJavaScripts(Optional ByVal iText As Boolean = True) As String
        Dim joinJS As String = ""
        Try
            If Not _FDF(_CurFDFDoc).struc_DocScript Is Nothing Then
                For Each args As FDFScripts In _FDF(_CurFDFDoc).struc_DocScript
                    If iText = True Then
                        ' The newline comes before each script, so a non-empty result always
                        ' starts with a line break.
                        joinJS &= Environment.NewLine & args.ScriptCode
                    Else
                        ' In VB a Nothing string compares equal to "". This test is therefore
                        ' False only when ScriptName is Nothing, while an empty-string name still
                        ' produces "() (code)".
                        If Not args.ScriptName = "" Or Not args.ScriptName Is Nothing Then
                            ' Pairs are joined with no separator. For example, scripts named a and
                            ' b give "(a) (x)(b) (y)". Names and code are inserted as stored.
                            joinJS &= "(" & args.ScriptName & ") (" & args.ScriptCode & ")"
                        End If
                    End If
                Next
            End If
            Return joinJS & ""
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.GetDocJavaScripts", 1)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reports only whether struc_ImportScripts has been allocated, not how many entries it holds
    ''' or what they contain.
    ''' </summary>
    Private Function HasDocOnImportJavaScripts() As Boolean
        Try
            If Not _FDF(_CurFDFDoc).struc_ImportScripts Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.HasDocOnImportJavaScripts", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like the check above, but for struc_DocScript. It is True once FDFAddDocJavaScript has
    ''' created the array, whatever the script contents.
    ''' </summary>
    Private Function HasDocJavaScripts() As Boolean
        Try
            If Not _FDF(_CurFDFDoc).struc_DocScript Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.HasDocJavaScripts", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True if any entry for the field has ActionType Submit, whatever its trigger. The
    ''' name match here ignores case, unlike the setters. For example, a submit entry stored under
    ''' "Name" is found by a query for "NAME".
    ''' </summary>
    Private Function HasField_SubmitActions(ByVal field_Name As String) As Boolean
        Try
            If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                For Each a As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    ' An entry whose FieldName is Nothing makes ToLower throw. The Catch then logs
                    ' the error and the method returns False, even if a later entry would have
                    ' matched.
                    If a.FieldName.ToLower = field_Name.ToLower Then
                        If a.ActionType = ActionTypes.Submit Then
                            Return True
                        End If
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.HasDocJavaScripts", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the JavaScript_URL of the first submit entry for the field, ignoring trigger and
    ''' case. A stored empty URL and no submit entry both give "", so use HasField_SubmitActions to
    ''' tell them apart.
    ''' </summary>
    Private Function GetField_SubmitActionURL(ByVal field_Name As String) As String
        Try
            If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                For Each a As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    If a.FieldName.ToLower = field_Name.ToLower Then
                        If a.ActionType = ActionTypes.Submit Then
                            Return a.JavaScript_URL
                        End If
                    End If
                Next
            End If
            Return ""
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.HasDocJavaScripts", 1)
            ' On failure the result is an empty string.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reports whether any entry for the field, under any trigger, has ActionType Reset, as written
    ''' by FDFSetResetFormAction. Names are compared without regard to case, and a Nothing FieldName
    ''' ends the scan through the Catch with False.
    ''' </summary>
    Private Function HasField_ResetActions(ByVal field_Name As String) As Boolean
        Try
            If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                For Each a As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    If a.FieldName.ToLower = field_Name.ToLower Then
                        If a.ActionType = ActionTypes.Reset Then
                            Return True
                        End If
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.HasDocJavaScripts", 1)
            Return False
        End Try
    End Function

End Class
