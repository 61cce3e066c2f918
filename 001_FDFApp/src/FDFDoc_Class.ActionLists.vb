' Builds the PDF action syntax that FDF output attaches to form fields of the current document,
' _FDF(_CurFDFDoc): hide, reset-form, URI, submit, JavaScript, named and import-data actions.
' Builders for single kinds scan that document's action arrays and format each matching entry as a
' "<< /S ... >>" dictionary. With IncludeTrigger, the Up trigger puts it under /A and other
' triggers put it inside an /AA dictionary under a trigger key. The builders also set each emitted
' entry's Exported flag. Collectors per kind, per field and for leftover fields call those
' builders in turn. Because the Exported flags are shared, whichever call reaches an action first
' emits it, and later calls skip it unless asked to include exported ones, so call order decides
' where an action lands.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Partial Public Class FDFDoc_Class
  Implements IDisposable


#Region "Form Actions"
      ''' <summary>
      ''' Returns the document's hide actions as one string, each " &lt;&lt; /S /Hide /T (target)
      ''' ... &gt;&gt; ", and marks each emitted one exported. The name after /T is Target, the
      ''' field to hide or show, not the field owning the action. Hide set to False adds /H false,
      ''' which under the PDF action rules shows the target instead. An empty or Nothing array gives
      ''' "".
      ''' </summary>
      Private Function FDFGetHideActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
          'Get all hide form actions not exported
          Dim ReturnString As String = ""
          Dim CurrentHideAction As FDFHideAction
          If _FDF(_CurFDFDoc).struc_HideActions IsNot Nothing Then
              Dim z As Integer = 0
              For Each CurrentHideAction In _FDF(_CurFDFDoc).struc_HideActions
                  ' Exported actions come back only with IncludeExported, and then whatever their
                  ' trigger, while unexported ones need a matching trigger. FDFEnter as the
                  ' argument matches every stored trigger, so it cannot pick out FDFEnter actions
                  ' alone.
                  If (CurrentHideAction.Exported = True And IncludeExported = True) Or (CurrentHideAction.Exported = False And (Trigger = CurrentHideAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then
                      Select Case CurrentHideAction.Trigger
                          Case FDFActionTrigger.FDFUp
                              ' An Up action needs no trigger key: with IncludeTrigger it becomes
                              ' " /A << ... >> ", the inner IIf always giving "A" in this branch.
                              ReturnString = ReturnString & IIf(IncludeTrigger, " /" & IIf(CurrentHideAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /Hide /T (" & CurrentHideAction.Target & ") " & IIf(CurrentHideAction.Hide = True, "", "/H false") & " >> "
                          Case Else
                              ' Other triggers are wrapped as " /AA << /key << ... >> >> ", with
                              ' the key taken from ReturnTriggerString. Without IncludeTrigger
                              ' only the bare action dictionary is returned, as in the Up branch.
                              ReturnString = ReturnString & IIf(IncludeTrigger, " /" & IIf(CurrentHideAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(CurrentHideAction.Trigger), "") & " << /S /Hide /T (" & CurrentHideAction.Target & ") " & IIf(CurrentHideAction.Hide = True, "", "/H false") & " >> " & IIf(IncludeTrigger, ">> ", "")
                      End Select
                      ' The flag is set through the index z on the stored element, not on the loop
                      ' variable, so later calls see it. z must advance once per element to stay
                      ' in step with the For Each.
                      _FDF(_CurFDFDoc).struc_HideActions(z).Exported = True
                  End If
                  z = z + 1
              Next
          End If
          Return ReturnString & ""
      End Function
      ''' <summary>
      ''' Builds the ResetForm actions of one field that are not yet exported and match Trigger, and
      ''' marks each one exported. The dictionary names no fields, so under the PDF rules it resets
      ''' the whole form. No match gives "".
      ''' </summary>
      Private Function FDFGetResetAction(ByVal FieldName As String, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
          'Get the reset form action
          Dim ReturnString As String = ""
          Dim CurrentAction As FDFActions
          If _FDF(_CurFDFDoc).struc_FDFActions IsNot Nothing Then
              Dim z As Integer = 0
              For Each CurrentAction In _FDF(_CurFDFDoc).struc_FDFActions
                  ' Only the field's own unexported Reset entries qualify. With the default
                  ' FDFEnter every trigger matches, so a single call exports all of them.
                  If CurrentAction.FieldName = FieldName And CurrentAction.ActionType = ActionTypes.Reset And CurrentAction.Exported = False And (Trigger = CurrentAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter) Then
                      Select Case CurrentAction.Trigger
                          Case FDFActionTrigger.FDFUp
                              ReturnString = ReturnString & IIf(IncludeTrigger, " /" & IIf(CurrentAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /ResetForm >> "
                          Case Else
                              ReturnString = ReturnString & IIf(IncludeTrigger, " /" & IIf(CurrentAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(CurrentAction.Trigger), "") & " << /S /ResetForm >> " & IIf(IncludeTrigger, ">> ", "")
                      End Select
                      _FDF(_CurFDFDoc).struc_FDFActions(z).Exported = True
                  End If
                  z = z + 1
              Next
          End If
          Return ReturnString & ""
      End Function

      ''' <summary>
      ''' Same scan as the reset builder, for ActionTypes.URL entries, with the address taken from
      ''' JavaScript_URL and written inside a PDF literal string after /URI. For example, an Up
      ''' action to u with IncludeTrigger gives " /A &lt;&lt; /S /URI /URI (u) &gt;&gt; ".
      ''' </summary>
      Private Function FDFGetURlAction(ByVal FieldName As String, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String
          'Get the URL form action
          Dim ReturnString As String = ""
          Dim CurrentAction As FDFActions
          If _FDF(_CurFDFDoc).struc_FDFActions IsNot Nothing Then
              Dim z As Integer = 0
              For Each CurrentAction In _FDF(_CurFDFDoc).struc_FDFActions
                  If CurrentAction.FieldName = FieldName And CurrentAction.ActionType = ActionTypes.URL And CurrentAction.Exported = False And (Trigger = CurrentAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter) Then
                      Select Case CurrentAction.Trigger
                          Case FDFActionTrigger.FDFUp
                              ReturnString = ReturnString & IIf(IncludeTrigger, " /" & IIf(CurrentAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /URI /URI (" & CurrentAction.JavaScript_URL & ") >> "
                          Case Else
                              ReturnString = ReturnString & IIf(IncludeTrigger, " /" & IIf(CurrentAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(CurrentAction.Trigger), "") & " << /S /URI /URI (" & CurrentAction.JavaScript_URL & ") >> " & IIf(IncludeTrigger, ">> ", "")
                      End Select
                      ' Marking here is what lets FDFGetAllActionsForField and
                      ' FDFGetRemainingActions skip this action later.
                      _FDF(_CurFDFDoc).struc_FDFActions(z).Exported = True
                  End If
                  z = z + 1
              Next
          End If
          Return ReturnString & ""
      End Function
      ''' <summary>
      ''' Returns one " &lt;&lt; /T (field) ... &gt;&gt; " entry for each qualifying Submit action,
      ''' for the /Fields array. The entry's actions come from FDFGetSubmitAction asked with
      ''' FDFEnter, so Trigger picks which fields get an entry but not which of their actions are
      ''' written. Unlike the JavaScript and URL collectors, this loop sets no Exported flag itself.
      ''' </summary>
      Private Function FDFGetSubmitActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String
          'Get all submit form actions not exported
          Dim ReturnString As String = ""
          Dim CurrentAction As FDFActions
          If _FDF(_CurFDFDoc).struc_FDFActions IsNot Nothing Then
              Dim z As Integer = 0
              For Each CurrentAction In _FDF(_CurFDFDoc).struc_FDFActions
                  ' Exported submit actions are included only with IncludeExported, regardless of
                  ' trigger. Unexported ones must match Trigger, with FDFEnter matching all.
                  If (CurrentAction.Exported = True And IncludeExported = True And CurrentAction.ActionType = ActionTypes.Submit) Or (CurrentAction.Exported = False And CurrentAction.ActionType = ActionTypes.Submit And (Trigger = CurrentAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then
                      ReturnString = ReturnString & "<< /T (" & CurrentAction.FieldName & ") " & FDFGetSubmitAction(CurrentAction.FieldName, FDFActionTrigger.FDFEnter, True) & FDFGetSubmitAction(CurrentAction.FieldName, FDFActionTrigger.FDFEnter, True) & " >> "
                  End If
                  z = z + 1
              Next
          End If
          Return ReturnString & ""
      End Function
      ''' <summary>
      ''' Has the same shape as the submit collector, with each entry's actions coming from
      ''' FDFGetResetAction. That builder exports every reset action of the field in its first call.
      ''' So a later Reset element of the same field is read as already exported and gets no second
      ''' entry unless IncludeExported is set.
      ''' </summary>
      Private Function FDFGetResetActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String
          'Get all reset form actions not exported
          Dim ReturnString As String = ""
          Dim CurrentAction As FDFActions
          If _FDF(_CurFDFDoc).struc_FDFActions IsNot Nothing Then
              Dim z As Integer = 0
              For Each CurrentAction In _FDF(_CurFDFDoc).struc_FDFActions
                  If (CurrentAction.Exported = True And IncludeExported = True And CurrentAction.ActionType = ActionTypes.Reset) Or (CurrentAction.Exported = False And CurrentAction.ActionType = ActionTypes.Reset And (Trigger = CurrentAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then
                      ReturnString = ReturnString & "<< /T (" & CurrentAction.FieldName & ") " & FDFGetResetAction(CurrentAction.FieldName, FDFActionTrigger.FDFEnter, True) & FDFGetResetAction(CurrentAction.FieldName, FDFActionTrigger.FDFEnter, True) & " >> "
                  End If
                  z = z + 1
              Next
          End If
          Return ReturnString & ""
      End Function

      ''' <summary>
      ''' Works like the other collectors, but joins the builder results with a space. The matched
      ''' element is marked exported by index after FDFGetJSAction has given its text, so the flag
      ''' is set here whatever that builder does.
      ''' </summary>
      Private Function FDFGetJSActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String
          'Get all JavaScript form actions not exported
          Dim ReturnString As String = ""
          Dim CurrentAction As FDFActions
          If _FDF(_CurFDFDoc).struc_FDFActions IsNot Nothing Then
              Dim z As Integer = 0
              For Each CurrentAction In _FDF(_CurFDFDoc).struc_FDFActions
                  If (CurrentAction.Exported = True And IncludeExported = True And CurrentAction.ActionType = ActionTypes.JavaScript) Or (CurrentAction.Exported = False And CurrentAction.ActionType = ActionTypes.JavaScript And (Trigger = CurrentAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then
                      ReturnString = ReturnString & " << /T (" & CurrentAction.FieldName & ") " & FDFGetJSAction(CurrentAction.FieldName, FDFActionTrigger.FDFEnter, True) & " " & FDFGetJSAction(CurrentAction.FieldName, FDFActionTrigger.FDFEnter, True) & " >> "
                      _FDF(_CurFDFDoc).struc_FDFActions(z).Exported = True
                  End If
                  z = z + 1
              Next
          End If
          Return ReturnString & ""
      End Function
      ''' <summary>
      ''' Works like the JavaScript collector. FDFGetURlAction exports all URL actions of the field
      ''' at once, and the index write here marks the element that qualified.
      ''' </summary>
      Private Function FDFGetURlActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String
          'Get all URL form actions not exported
          Dim ReturnString As String = ""
          Dim CurrentAction As FDFActions
          If _FDF(_CurFDFDoc).struc_FDFActions IsNot Nothing Then
              Dim z As Integer = 0
              For Each CurrentAction In _FDF(_CurFDFDoc).struc_FDFActions
                  If (CurrentAction.Exported = True And IncludeExported = True And CurrentAction.ActionType = ActionTypes.URL) Or (CurrentAction.Exported = False And CurrentAction.ActionType = ActionTypes.URL And (Trigger = CurrentAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then
                      ReturnString = ReturnString & "<< /T (" & CurrentAction.FieldName & ") " & FDFGetURlAction(CurrentAction.FieldName, FDFActionTrigger.FDFEnter, True) & FDFGetURlAction(CurrentAction.FieldName, FDFActionTrigger.FDFEnter, True) & " >> "
                      _FDF(_CurFDFDoc).struc_FDFActions(z).Exported = True
                  End If
                  z = z + 1
              Next
          End If
          Return ReturnString & ""
      End Function

      ''' <summary>
      ''' Builds actions for every field of struc_FDFFields, or only for the one named by FieldName.
      ''' Each field is tried with all ten triggers in AllTriggers and IncludeTrigger on, so each
      ''' found action carries its own /A or /AA wrapper.
      ''' </summary>
      Private Function FDFGetAllActions(Optional ByVal FieldName As String = "", Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String
          'Loops each Field in _FDF()
          'and returns the function for each field name
          Dim CurField As FDFField
          Dim ReturnString As String = ""
          Dim CurrentTrigger As FDFActionTrigger
          ' FDFEnter is third here, and the shown builders treat it as matching every trigger. So
          ' the Calculate and Down passes take their own actions first, and the FDFEnter pass
          ' collects all the rest, leaving nothing from the reset and URL builders for the later
          ' triggers.
          Dim AllTriggers() As FDFActionTrigger = {FDFActionTrigger.FDFCalculate, _
                                                  FDFActionTrigger.FDFDown, _
                                                  FDFActionTrigger.FDFEnter, _
                                                  FDFActionTrigger.FDFExit, _
                                                  FDFActionTrigger.FDFFormat, _
                                                  FDFActionTrigger.FDFKeystroke, _
                                                  FDFActionTrigger.FDFOnBlur, _
                                                  FDFActionTrigger.FDFOnFocus, _
                                                  FDFActionTrigger.FDFUp, _
                                                  FDFActionTrigger.FDFValidate}
          Dim z As Integer = 0
          z = 0
          ' With no FieldName every field is processed; otherwise only fields whose name equals
          ' FieldName. struc_FDFFields must be set before this is called.
          For Each CurField In _FDF(_CurFDFDoc).struc_FDFFields
              If FieldName = "" Or FieldName = CurField.FieldName Then
                  ' Only in the all-fields mode is each field wrapped as its own " << /T (name)
                  ' ... >> " entry. For one named field the bare keys are returned so the caller
                  ' can put them in its own dictionary.
                  ReturnString = ReturnString & IIf(FieldName <> "", "", " << /T (" & CurField.FieldName & ") ")
                  For Each CurrentTrigger In AllTriggers
                      ' Within one trigger the kinds come out in this order: JavaScript, submit,
                      ' reset, URL, named, hide.
                      ReturnString = ReturnString & FDFGetJSAction(CurField.FieldName, CurrentTrigger, True) & FDFGetSubmitAction(CurField.FieldName, CurrentTrigger, True) & FDFGetSubmitAction(CurField.FieldName, CurrentTrigger, True) & FDFGetResetAction(CurField.FieldName, CurrentTrigger, True) & FDFGetResetAction(CurField.FieldName, CurrentTrigger, True) & FDFGetURlAction(CurField.FieldName, CurrentTrigger, True) & FDFGetNamedAction(CurField.FieldName, CurrentTrigger, True) & FDFGetHideAction(CurField.FieldName, CurrentTrigger, True)
                  Next
                  ReturnString = ReturnString & IIf(FieldName <> "", "", " >> ")
              End If
              z = z + 1
          Next
          Return ReturnString & ""
      End Function

      ''' <summary>
      ''' Returns the actions of one field that are not yet exported and marks them exported. With
      ''' IncludeTrigger an Up action goes under /A and the others into one /AA dictionary under
      ''' their trigger keys; import-data actions keep the keys their own builder writes. FDFEnter,
      ''' the default, takes every trigger; any other trigger only its own actions. With
      ''' IncludeFieldName the keys are wrapped in a " << /T (name) ... >> " entry of the /Fields
      ''' array; otherwise they are returned for the caller's own field dictionary. A field with no
      ''' action gives "".
      ''' </summary>
      Private Function FDFGetAllActionsForField(ByVal FieldName As String, Optional ByVal IncludeTrigger As Boolean = True, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeFieldName As Boolean = False) As String
          Dim ReturnString As String = ""
          Dim UpActions As String = ""
          Dim AAActions As String = ""
          Dim Actions As String
          ' FDFEnter matches every trigger in the builders, so it is asked last, when only the
          ' actions stored under FDFEnter are still unexported.
          Dim Triggers() As FDFActionTrigger = {FDFActionTrigger.FDFUp, FDFActionTrigger.FDFExit, FDFActionTrigger.FDFDown, _
                                               FDFActionTrigger.FDFOnFocus, FDFActionTrigger.FDFOnBlur, FDFActionTrigger.FDFFormat, _
                                               FDFActionTrigger.FDFValidate, FDFActionTrigger.FDFKeystroke, FDFActionTrigger.FDFCalculate, _
                                               FDFActionTrigger.FDFEnter}
          Try
              For Each CurrentTrigger As FDFActionTrigger In Triggers
                  ' With the default FDFEnter every trigger in the list is asked; otherwise only
                  ' the one given.
                  If Trigger = FDFActionTrigger.FDFEnter Or Trigger = CurrentTrigger Then
                      ' The builders are called with IncludeTrigger False so they return bare
                      ' dictionaries, and the wrapping is done once below for all of them
                      ' together.
                      Actions = FDFGetJSAction(FieldName, CurrentTrigger, False) & FDFGetSubmitAction(FieldName, CurrentTrigger, False) & _
                          FDFGetResetAction(FieldName, CurrentTrigger, False) & FDFGetURlAction(FieldName, CurrentTrigger, False) & _
                          FDFGetNamedAction(FieldName, CurrentTrigger, False) & FDFGetHideAction(FieldName, CurrentTrigger, False)
                      ' A pass that finds nothing adds nothing, so no empty trigger key is
                      ' written.
                      If Actions <> "" Then
                          If Not IncludeTrigger Then
                              ReturnString = ReturnString & Actions
                          ElseIf CurrentTrigger = FDFActionTrigger.FDFUp Then
                              UpActions = UpActions & Actions
                          Else
                              ' For example, take a URL action on Up and a reset action on Exit.
                              ' The Up pass puts " << /S /URI /URI (u) >> " in UpActions. The Exit
                              ' pass adds " /", the key from ReturnTriggerString(FDFExit) and " <<
                              ' /S /ResetForm >> " to AAActions. The result is " /A" with the URL
                              ' dictionary, then " /AA <<" with the keyed reset dictionary and ">>
                              ' ".
                              AAActions = AAActions & " /" & ReturnTriggerString(CurrentTrigger) & Actions
                          End If
                      End If
                  End If
              Next
              If UpActions <> "" Then ReturnString = ReturnString & " /A" & UpActions
              ' All non-Up triggers share this one /AA dictionary, unlike in FDFGetAllActions,
              ' where each action brings its own.
              If AAActions <> "" Then ReturnString = ReturnString & " /AA <<" & AAActions & ">> "
              ' The import-data builder does not filter by trigger, so it is asked only for FDFEnter.
              If Trigger = FDFActionTrigger.FDFEnter Then ReturnString = ReturnString & FDFGetImportDataAction(FieldName, Trigger, IncludeTrigger)
              ' Only a non-empty result is wrapped, which keeps fields with no actions out of the
              ' /Fields array; FDFGetRemainingActions relies on this for repeated names.
              If IncludeFieldName And ReturnString <> "" Then ReturnString = " << /T (" & FieldName & ") " & ReturnString & " >> "
          Catch ex As Exception
              ' Errors are logged in _FDFErrors rather than thrown, and the text in ReturnString
              ' at that point is still returned.
              _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetAllActionsForField", 1)
          End Try
          Return ReturnString & ""
      End Function

      ''' <summary>
      ''' Returns a " << /T (name) ... >> " entry for each field that still has actions not
      ''' exported, such as a button that holds no value, so that WriteFields can add them to the
      ''' /Fields array after the fields themselves.
      ''' </summary>
      Private Function FDFGetRemainingActions(Optional ByVal IncludeTrigger As Boolean = True) As String
          Dim ReturnString As String = ""
          ' Names are collected in the order of the four stores: FDF actions first, then hide,
          ' named and import-data actions. Names may repeat, and the output follows the first
          ' appearance of each one.
          Dim FieldNames As New List(Of String)
          Try
              With _FDF(_CurFDFDoc)
                  ' Each store is checked for Nothing, since a document may hold no action of a
                  ' kind.
                  If .struc_FDFActions IsNot Nothing Then
                      For Each CurrentAction As FDFActions In .struc_FDFActions
                          If Not CurrentAction.Exported Then FieldNames.Add(CurrentAction.FieldName)
                      Next
                  End If
                  If .struc_HideActions IsNot Nothing Then
                      For Each CurrentAction As FDFHideAction In .struc_HideActions
                          If Not CurrentAction.Exported Then FieldNames.Add(CurrentAction.FieldName)
                      Next
                  End If
                  If .struc_NamedActions IsNot Nothing Then
                      For Each CurrentAction As FDFNamedAction In .struc_NamedActions
                          If Not CurrentAction.Exported Then FieldNames.Add(CurrentAction.FieldName)
                      Next
                  End If
                  If .struc_ImportDataAction IsNot Nothing Then
                      For Each CurrentAction As FDFImportDataAction In .struc_ImportDataAction
                          If Not CurrentAction.Exported Then FieldNames.Add(CurrentAction.FieldName)
                      Next
                  End If
              End With
              ' The first call for a field exports all its actions, so a later name of the same
              ' field adds nothing.
              For Each FieldName As String In FieldNames
                  ' Each name is asked with FDFEnter, so all its triggers are included, and with
                  ' IncludeFieldName, so each result is a complete /Fields entry.
                  ReturnString = ReturnString & FDFGetAllActionsForField(FieldName, IncludeTrigger, FDFActionTrigger.FDFEnter, True)
              Next
          Catch ex As Exception
              ' Failures are logged, not thrown; entries built before the failure are still
              ' returned.
              _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetRemainingActions", 1)
          End Try
          Return ReturnString & ""
      End Function

#End Region
  End Class
