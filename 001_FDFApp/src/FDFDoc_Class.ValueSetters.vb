Option Explicit On
Option Strict On

Imports System.Xml
Imports System.IO
Imports System.Web
Imports System.Text


Partial Public Class FDFDoc_Class
    Implements IDisposable

    ''' <summary>
    ''' Sets an action for a field if it already does not exist in the FDF or XDP form
    ''' NOTE: This function is only used for standard PDF FDF Event JavaScript Actions
    ''' </summary>
    ''' <param name="FieldName">The field name (XML Class Attributes Name Value) in the FDF or XDP to be checked and set</param>
    ''' <param name="whichTrigger">The action trigger</param>
    ''' <param name="theScript">The JavaScript code</param>
    ''' <remarks></remarks>
    Public Sub FDFSetJavaScriptAction(ByVal FieldName As String, ByVal whichTrigger As FDFDoc_Class.FDFActionTrigger, ByVal theScript As String)

        ' Only the script goes through these helpers, first FDFCheckCharReverse and then
        ' FDFCheckChar. FieldName is matched and stored as given.
        Dim chkScript As String = FDFCheckCharReverse(theScript)
        chkScript = FDFCheckChar(chkScript)
        theScript = chkScript
        Dim actionExists As Boolean = False

        Try
            Dim i As Integer
            If Not Me._FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                For i = 0 To Me._FDF(_CurFDFDoc).struc_FDFActions.Length - 1
                    ' A stored action is replaced only when its field name and its trigger
                    ' match, so one field holds one action per trigger.
                    If Me._FDF(_CurFDFDoc).struc_FDFActions(i).FieldName = FieldName And whichTrigger = FDFActionTrigger.FDFUp And Me._FDF(_CurFDFDoc).struc_FDFActions(i).Trigger = FDFActionTrigger.FDFUp Then
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).Trigger = whichTrigger
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).JavaScript_URL = theScript
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).ActionType = ActionTypes.JavaScript
                        actionExists = True
                        Exit Sub
                    ElseIf Me._FDF(_CurFDFDoc).struc_FDFActions(i).FieldName = FieldName And Not whichTrigger = FDFActionTrigger.FDFUp And Me._FDF(_CurFDFDoc).struc_FDFActions(i).Trigger = whichTrigger Then
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).Trigger = whichTrigger
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).JavaScript_URL = theScript
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).ActionType = ActionTypes.JavaScript
                        actionExists = True
                        Exit Sub
                    End If
                Next
            End If
            ' Reached only when nothing matched, since each match leaves through Exit Sub. A
            ' Nothing actions array also ends up here.
            If actionExists = False Then FDFAddJSAction(FieldName, whichTrigger, theScript)

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub


    ''' <summary>
    ''' Sets a submit form action for a field if it already does not exist in the PDF FDF form
    ''' </summary>
    ''' <param name="FieldName">The field name in the FDF to be checked and set</param>
    ''' <param name="whichTrigger">The action trigger by FDFActionTrigger type</param>
    ''' <param name="URL">The URL</param>
    ''' <remarks></remarks>
    Public Sub FDFSetSubmitFormAction(ByVal FieldName As String, ByVal whichTrigger As FDFDoc_Class.FDFActionTrigger, ByVal URL As String)

        Dim actionExists As Boolean = False

        Try
            Dim i As Integer
            If Not Me._FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
                For i = 0 To Me._FDF(_CurFDFDoc).struc_FDFActions.Length - 1
                    If Me._FDF(_CurFDFDoc).struc_FDFActions(i).FieldName = FieldName And whichTrigger = FDFActionTrigger.FDFUp And Me._FDF(_CurFDFDoc).struc_FDFActions(i).Trigger = FDFActionTrigger.FDFUp Then
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).Trigger = whichTrigger
                        ' Submit URLs share the JavaScript_URL slot with scripts, and
                        ' ActionType tells them apart. Unlike scripts, the URL is stored
                        ' without FDFCheckChar.
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).JavaScript_URL = URL
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).ActionType = ActionTypes.Submit
                        actionExists = True
                        Exit Sub
                    ElseIf Me._FDF(_CurFDFDoc).struc_FDFActions(i).FieldName = FieldName And Not whichTrigger = FDFActionTrigger.FDFUp And Me._FDF(_CurFDFDoc).struc_FDFActions(i).Trigger = whichTrigger Then
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).Trigger = whichTrigger
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).JavaScript_URL = URL
                        Me._FDF(_CurFDFDoc).struc_FDFActions(i).ActionType = ActionTypes.Submit
                        actionExists = True
                        Exit Sub
                    End If
                Next
            End If
            If actionExists = False Then FDFAddSubmitAction(FieldName, whichTrigger, URL)

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a submit form action for a field if it already does not exist in the XDP form
    ''' </summary>
    ''' <param name="FieldName">The field name in the XDP to be checked and set</param>
    ''' <param name="whichTrigger">The action trigger by FDFActionTrigger type</param>
    ''' <param name="URL">The URL</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub XDPSetSubmitFormAction(ByVal FieldName As String, ByVal whichTrigger As FDFDoc_Class.FDFActionTrigger, ByVal URL As String)

        Dim actionExists As Boolean = False

        Try
            Dim i As Integer
            If Not Me._FDF(_CurFDFDoc).struc_XDPActions Is Nothing Then
                For i = 0 To Me._FDF(_CurFDFDoc).struc_XDPActions.Length - 1
                    ' For XDP actions, a stored MouseDown trigger plays the part that FDFUp
                    ' plays for FDF actions. Otherwise the matching rule is the same as in
                    ' FDFSetSubmitFormAction.
                    If Me._FDF(_CurFDFDoc).struc_XDPActions(i).FieldName = FieldName And whichTrigger = FDFActionTrigger.FDFUp And Me._FDF(_CurFDFDoc).struc_XDPActions(i).Trigger = XDPActionTrigger.MouseDown Then
                        ' CType maps by underlying number, so the stored trigger is the
                        ' XDPActionTrigger member whose value equals that of whichTrigger.
                        Me._FDF(_CurFDFDoc).struc_XDPActions(i).Trigger = CType(whichTrigger, XDPActionTrigger)
                        Me._FDF(_CurFDFDoc).struc_XDPActions(i).JavaScript_URL = URL
                        Me._FDF(_CurFDFDoc).struc_XDPActions(i).ActionType = ActionTypes.Submit
                        actionExists = True
                        Exit Sub
                    ElseIf Me._FDF(_CurFDFDoc).struc_XDPActions(i).FieldName = FieldName And Not whichTrigger = FDFActionTrigger.FDFUp And Not Me._FDF(_CurFDFDoc).struc_XDPActions(i).Trigger = XDPActionTrigger.MouseDown Then
                        Me._FDF(_CurFDFDoc).struc_XDPActions(i).Trigger = CType(whichTrigger, XDPActionTrigger)
                        Me._FDF(_CurFDFDoc).struc_XDPActions(i).JavaScript_URL = URL
                        Me._FDF(_CurFDFDoc).struc_XDPActions(i).ActionType = ActionTypes.Submit
                        actionExists = True
                        Exit Sub
                    End If
                Next
            End If
            If actionExists = False Then FDFAddSubmitAction(FieldName, whichTrigger, URL)

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub


    ''' <summary>
    ''' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
    ''' creates the field.
    ''' </summary>
    ''' <param name="FieldName">The field name in the FDF to be checked and set</param>
    ''' <param name="FieldValue">The field value to be set (Value for XDP or PDF FDF Textual or Multiselect field type)</param>
    ''' <param name="FDFEmpty">Whether the FDF is empty</param>
    ''' <param name="FieldEnabled">Whether the field is enabled</param>
    ''' <remarks></remarks>
    Public Sub FDFSetValue(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal FDFEmpty As Boolean = Nothing, Optional ByVal FieldEnabled As Boolean = True)
        ' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
        ' creates the field.

        Dim fieldExists As Boolean = False
        Try
            Dim i As Integer
            'Set Field Value if Field Name is already found in XDP or PDF FDF
            If Not Me._FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                ' Only the first field with a matching name is updated.
                For i = 0 To Me._FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    If Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldName = FieldName Then
                        ' Any earlier value list, such as multi-select values, is replaced by
                        ' a one-element array.
                        Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue = New String(0) {}
                        Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue(0) = FDFCheckChar(FieldValue)
                        Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldEnabled = FieldEnabled
                        fieldExists = True
                        Exit Sub
                    End If
                Next
            End If
            'NOTE: Uses default field values if FieldWriteable, FieldVisible, and FieldImportant
            If fieldExists = False Then FDFAddField(FieldName, FDFCheckChar(FieldValue), FieldType.FldTextual, True, True)

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub

    ''' <summary>
    ''' For XDP Fields: Sets the XDP Field contents for the given form given its fully-qualified text field name. If the XDP Form does not exist in the XDP,
    ''' creates the field. If the Form Name does not exist in the XDP FDF Document, the First Form will be used.
    ''' </summary>
    ''' <param name="FieldName">The field name in the XDP Form to be checked and set</param>
    ''' <param name="FieldValue">The field value to be set (Value for XDP Field)</param>
    ''' <param name="FormName">The XDP Form Name</param>
    ''' <param name="FDFEmpty">Whether the FDF is empty</param>
    ''' <param name="FieldEnabled">Whether the field is enabled</param>
    ''' <remarks>By default XDP Form fields are writeable and visible</remarks>
    Public Sub XDPSetValue(ByVal FieldName As String, ByVal FieldValue As String, ByVal FormName As String, Optional ByVal FDFEmpty As Boolean = Nothing, Optional ByVal FieldEnabled As Boolean = True)
        ' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
        ' creates the field.

        Dim fieldExists As Boolean = False
        Try
            Dim i As Integer
            Dim XDPForm As FDFDocument = New FDFDocument
            XDPForm = Me.XDPForm(FormName)
            ' When the form has no FormName or no fields, nothing is changed and no error is
            ' recorded. A missing field goes to XDPAddField under the FormName of the form
            ' searched, which is the first form when no form has FormName.
            If Not XDPForm.FormName Is Nothing And Not XDPForm.struc_FDFFields Is Nothing Then
                'Set Xml XDP Field Value by XDP Form Name
                If XDPForm.struc_FDFFields.Length > 0 Then
                    For i = 0 To XDPForm.struc_FDFFields.Length - 1
                        If XDPForm.struc_FDFFields(i).FieldName = FieldName Then
                            XDPForm.struc_FDFFields(i).FieldValue = New String(0) {}
                            XDPForm.struc_FDFFields(i).FieldValue(0) = FieldValue
                            XDPForm.struc_FDFFields(i).FieldEnabled = FieldEnabled
                            fieldExists = True
                            Exit Sub
                        End If
                    Next
                End If

                'NOTE: Uses default field values if FieldWriteable, FieldVisible, and FieldImportant
                If fieldExists = False Then XDPAddField(FieldName, FieldValue, XDPForm.FormName, FieldType.FldTextual, True, True)
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub

    ''' <summary>
    ''' For XDP Fields: Sets the XDP Field contents where the XDP Document contains a form that 
    ''' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
    ''' creates the field.
    ''' </summary>
    ''' <param name="FieldName">The field name in the FDF to be checked and set</param>
    ''' <param name="FieldValue">The field value to be set (Value for XDP Field)</param>
    ''' <param name="FDFEmpty">Whether the FDF is empty</param>
    ''' <param name="FieldEnabled">Whether the field is enabled</param>
    ''' <remarks></remarks>
    Public Sub XDPSetValue(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal FDFEmpty As Boolean = Nothing, Optional ByVal FieldEnabled As Boolean = True)
        ' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
        ' creates the field.

        Dim fieldExists As Boolean = False
        Try
            Dim i As Integer
            Dim XDPForm As New FDFDocument
            Dim counter As Integer = 0
            ' An empty _FDF array falls through to the not-found error rather than throwing.
            If Me._FDF.Length > 0 Then
                ' A current document that has a FormName skips the search. It is used only if
                ' its DocType is XDPForm; otherwise the call ends in the not-found error
                ' below. The search over all documents runs only when FormName is Nothing.
                If Not Me._FDF(_CurFDFDoc).FormName Is Nothing Then
                    If Me._FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm Then GoTo setValue
                Else
                    For i = 0 To Me._FDF.Length - 1
                        If Not Me._FDF(i).struc_FDFFields Is Nothing Then
                            If Me._FDF(i).struc_FDFFields.Length > 0 Then
                                For Each ffield As FDFDoc_Class.FDFField In Me._FDF(i).struc_FDFFields
                                    If Not ffield.FieldName Is Nothing Then
                                        ' Lowercasing both sides makes form selection ignore
                                        ' case. A Nothing FieldName argument throws here and
                                        ' is recorded by the Catch.
                                        If ffield.FieldName.ToLower() = FieldName.ToLower() Then
                                            'This XDPForm is accurate so use it
                                            _CurFDFDoc = i
                                            ' _CurFDFDoc keeps pointing at this form after the
                                            ' call returns, so later calls that use the current
                                            ' document act on it.
                                            GoTo setValue
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
            'If we reached here, no XDP Form is found
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field (" & FieldName & ") Not Found", "FDFDoc.FDFSetValue", 1)
            Exit Sub

' Reached only after a form has been chosen, either the current XDP document or the one found by
' the search above.
setValue:
            If Not Me._FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                'Set XDP Field Value
                For i = 0 To Me._FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    If Not Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldName Is Nothing Then
                        If Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldName = FieldName Then
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue = New String(0) {}
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue(0) = FieldValue
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldEnabled = FieldEnabled
                            fieldExists = True
                            Exit Sub
                        End If
                    End If
                Next
            End If
            'NOTE: Uses default field values if FieldWriteable, FieldVisible, and FieldImportant
            If fieldExists = False Then XDPAddField(FieldName, FieldValue, Me._FDF(_CurFDFDoc).FormName, FieldType.FldTextual, True, True)

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
    ''' creates the field. (This function is used if you need to set different field values for different radio or checkbox duplicate field names.)
    ''' </summary>
    ''' <param name="FieldName">The field name in the FDF to be checked and set</param>
    ''' <param name="FieldNumber">The field number (0,1,2...) of the same radio or checkbox field names</param>
    ''' <param name="FieldValue">The field value to be set (Value for XDP Field)</param>
    ''' <param name="FDFEmpty">Whether the FDF is empty</param>
    ''' <param name="FieldEnabled">Whether the field is enabled</param>
    ''' <remarks></remarks>
    Public Sub XDPSetValue(ByVal FieldName As String, ByVal FieldNumber As Int32, ByVal FieldValue As String, Optional ByVal FDFEmpty As Boolean = Nothing, Optional ByVal FieldEnabled As Boolean = True)
        ' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
        ' creates the field.

        Dim fieldExists As Boolean = False
        ' Overload choice follows argument types. XDPSetValue(name, 0, value) binds here,
        ' XDPSetValue(name, value, 0) binds to the FormNumber overload, and XDPSetValue(name,
        ' value, formName) binds to the FormName one.
        Try
            Dim i As Integer
            Dim XDPForm As New FDFDocument
            Dim counter As Integer = 0
            If Me._FDF.Length > 0 Then
                If Not Me._FDF(_CurFDFDoc).FormName Is Nothing Then
                    If Me._FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm Then GoTo setValue
                Else
                    For i = 0 To Me._FDF.Length - 1
                        If Not Me._FDF(i).struc_FDFFields Is Nothing Then
                            If Me._FDF(i).struc_FDFFields.Length > 0 Then
                                For Each ffield As FDFDoc_Class.FDFField In Me._FDF(i).struc_FDFFields
                                    If Not ffield.FieldName Is Nothing Then
                                        If ffield.FieldName.ToLower() = FieldName.ToLower() Then
                                            ' A form is chosen only where both the name and
                                            ' FieldNum match. The write below then needs the
                                            ' same name and FieldNum again.
                                            If ffield.FieldNum = FieldNumber Then
                                                'This XDPForm is accurate so use it
                                                _CurFDFDoc = i
                                                GoTo setValue
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
            'No XDP Form is found
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field (" & FieldName & ") Not Found", "FDFDoc.FDFSetValue", 1)
            Exit Sub

setValue:
            ' When no field matches both name and FieldNumber, the field is added through
            ' XDPAddField without any FieldNumber, as a text field under the current
            ' document's FormName.
            If Not Me._FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                'Set XDP Field Value
                For i = 0 To Me._FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    If Not Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldName Is Nothing Then
                        If Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldName = FieldName Then
                            If Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldNum = FieldNumber Then
                                Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue = New String(0) {}
                                Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue(0) = FieldValue
                                Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldEnabled = FieldEnabled
                                fieldExists = True
                                Exit Sub
                            End If
                        End If
                    End If
                Next
            End If
            'NOTE: Uses default field values if FieldWriteable, FieldVisible, and FieldImportant
            If fieldExists = False Then XDPAddField(FieldName, FieldValue, Me._FDF(_CurFDFDoc).FormName, FieldType.FldTextual, True, True)

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub

    ''' <summary>
    ''' For XDP Fields: Sets the XDP Field contents where the XDP Document contains a form number value that
    ''' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
    ''' creates the field. If the Form Number does not exist in the XDP FDF Document, the First Form will be used.
    ''' </summary>
    ''' <param name="FieldName">The field name in the FDF to be checked and set</param>
    ''' <param name="FieldValue">The field value to be set (Value for XDP Field) and FDFEmpty (True if the FDF is empty)</param>
    ''' <param name="FormNumber">The XDP document Form Number (0,1,2...)</param>
    ''' <param name="FDFEmpty">Whether the FDF is empty</param>
    ''' <param name="FieldEnabled">Whether the field is enabled</param>
    ''' <remarks></remarks>
    Public Sub XDPSetValue(ByVal FieldName As String, ByVal FieldValue As String, ByVal FormNumber As Int32, Optional ByVal FDFEmpty As Boolean = Nothing, Optional ByVal FieldEnabled As Boolean = True)
        ' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
        ' creates the field.

        Dim fieldExists As Boolean = False
        Try
            Dim i As Integer
            Dim XDPForm As FDFDocument = New FDFDocument
            XDPForm = Me.XDPForm(FormNumber)
            ' A form without a FormName ends the call with no error recorded. The not-found
            ' case goes to XDPAddField under the FormName of the form searched, which is the
            ' first form when FormNumber is out of range.
            If Not XDPForm.FormName Is Nothing Then
                'Set Xml XDP Field Value by XDP Form Name
                If Not XDPForm.struc_FDFFields Is Nothing Then
                    If XDPForm.struc_FDFFields.Length > 0 Then
                        For i = 0 To XDPForm.struc_FDFFields.Length - 1
                            ' The index i comes from XDPForm but is written into
                            ' _FDF(FormNumber), so both must list the same fields in the same
                            ' order. A FormNumber outside _FDF throws here, and the Catch
                            ' records it.
                            If XDPForm.struc_FDFFields(i).FieldName = FieldName Then
                                Me._FDF(FormNumber).struc_FDFFields(i).FieldValue = New String(0) {}
                                Me._FDF(FormNumber).struc_FDFFields(i).FieldValue(0) = FieldValue
                                Me._FDF(FormNumber).struc_FDFFields(i).FieldEnabled = FieldEnabled
                                fieldExists = True
                                Exit Sub
                            End If
                        Next
                    End If
                End If
                'NOTE: Uses default field values if FieldWriteable, FieldVisible, and FieldImportant
                If fieldExists = False Then XDPAddField(FieldName, FieldValue, XDPForm.FormName, FieldType.FldTextual, True, True)
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
    ''' creates the field.
    ''' </summary>
    ''' <param name="FieldName">The field name in the FDF to be checked and set</param>
    ''' <param name="FieldValue">The byte array of data to be set (Base64 String is the original value in XML XDP File)</param>
    ''' <param name="FDFEmpty">Whether the FDF is empty</param>
    ''' <param name="FieldEnabled">Whether the field is enabled</param>
    ''' <remarks></remarks>
    Private Sub FDFSetValueByte(ByVal FieldName As String, ByVal FieldValue() As Byte, Optional ByVal FDFEmpty As Boolean = Nothing, Optional ByVal FieldEnabled As Boolean = True)
        ' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
        ' creates the field.

        Dim fieldExists As Boolean = False
        ' One builder serves both paths. Only one of them runs, so the bytes are appended
        ' once.
        Dim strRead As New System.Text.StringBuilder
        Dim strResult As String = ""
        Try
            Dim i As Integer
            'Set Field Value if Field Name is already found in XDP or PDF FDF
            If Not Me._FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                For i = 0 To Me._FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    If Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldName = FieldName Then
                        Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue = New String(0) {}
                        ' Each byte becomes one character through Chr, with no Base64 or UTF-8
                        ' decoding, so bytes {72, 105} give "Hi". Chr maps 128 to 255 through
                        ' the current ANSI code page, so those characters depend on that code
                        ' page. A Nothing FieldValue throws here and is recorded.
                        For Each strB As Byte In FieldValue
                            strResult = Chr(strB)
                            strRead.Append(strResult)
                        Next
                        Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue(0) = FDFCheckChar(strRead.ToString())
                        Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldEnabled = FieldEnabled
                        fieldExists = True
                        Exit Sub
                    End If
                Next
            End If
            'NOTE: Uses default field values if FieldWriteable, FieldVisible, and FieldImportant
            If fieldExists = False Then
                'Code only works for text so you have to conver to a string before placing into struc_FDFFields structure
                For Each strB As Byte In FieldValue
                    strResult = Chr(strB)
                    strRead.Append(strResult)
                Next
                FDFAddField(FieldName, FDFCheckChar(strRead.ToString()), FieldType.FldTextual, True, True)
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
    ''' creates the field.
    ''' </summary>
    ''' <param name="FieldName">The field name in the FDF to be checked and set</param>
    ''' <param name="FieldValues">The field values (array of strings) to be set</param>
    ''' <param name="FieldEnabled">Whether the field is enabled</param>
    ''' <remarks></remarks>
    Public Sub FDFSetValues(ByVal FieldName As String, ByVal FieldValues() As String, Optional ByVal FieldEnabled As Boolean = True)
        ' Given a fully-qualified text field name, sets the field value. If the field does not exist in the FDF yet,
        ' creates the field.
        Dim strReturn As String
        Dim i As Integer
        Dim fieldExists As Boolean = False
        Dim strResult As String = ""

        Try
            ' The existing field is searched only while the document has no actions at all.
            ' Once any action exists, FDFAddField is called even for a field name that is
            ' already present.
            If Me._FDF(_CurFDFDoc).struc_FDFActions Is Nothing And Not Me._FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                For i = 0 To Me._FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    If Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldName = FieldName Then
                        ' An empty FieldValues leaves a matching field unchanged, and the
                        ' check below then adds nothing either.
                        If FieldValues.Length > 0 Then
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue = New String(FieldValues.Length - 1) {}
                            ' This stores the caller's array itself, not a copy, so later
                            ' changes the caller makes to FieldValues show up in the field.
                            ' The array allocated on the line above is discarded.
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldValue = FieldValues
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldEnabled = FieldEnabled
                            ' The field type becomes FldMultiSelect even if the field was
                            ' created as a text field.
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldType = FieldType.FldMultiSelect
                            fieldExists = True
                            Exit Sub
                        Else
                            fieldExists = False
                        End If
                    End If
                Next
            End If
            ' A Nothing FieldValues throws here or in the loop, and the Catch records it.
            If fieldExists = False And FieldValues.Length > 0 Then
                'NOTE: Uses default field values if FieldWriteable, FieldVisible, and FieldImportant
                strReturn = strResult
                FDFAddField(FieldName, FieldValues, FieldType.FldMultiSelect, FieldEnabled, True)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try

    End Sub

    ''' <summary>
    ''' Set Option Lists
    ''' </summary>
    ''' <param name="FieldName">The field name in the FDF to be checked and set</param>
    ''' <param name="FieldValue">The option list value (XML Class Options Attribute)</param>
    ''' <param name="DisplayName">The option list display value (XML Class Options Attribute)</param>
    ''' <param name="FieldEnabled">Whether the field is enabled</param>
    ''' <remarks></remarks>
    Public Sub FDFSetOpt(ByVal FieldName As String, ByVal FieldValue As String, ByVal DisplayName As String, Optional ByVal FieldEnabled As Boolean = True)
        Dim i As Integer
        Dim fieldExists As Boolean = False

        Try
            ' An empty FieldName takes FieldValue, and then an empty FieldValue takes the
            ' possibly updated FieldName. So ("", "Red") gives name and value "Red", and
            ' ("Size", "") gives name and value "Size". A Nothing FieldName or FieldValue
            ' throws on Length and is recorded.
            If FieldName.Length > 0 Then
                FieldName = FieldName + ""
            Else
                FieldName = FieldValue + ""
            End If

            If FieldValue.Length > 0 Then
                FieldValue = FieldValue + ""
            Else
                FieldValue = FieldName + ""
            End If

            ' After the fallbacks above, either both strings are empty or both are non-empty,
            ' so this is the only empty case left.
            If FieldValue = "" And FieldName = "" Then
                Exit Sub
            End If

            ' As in FDFSetValues, the lookup runs only while struc_FDFActions is Nothing.
            ' Otherwise every option goes to FDFAddOptField.
            If Me._FDF(_CurFDFDoc).struc_FDFActions Is Nothing And Not Me._FDF(_CurFDFDoc).struc_FDFFields Is Nothing Then
                For i = 0 To Me._FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    If Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldName = FieldName Then
                        ' New options are appended only to a field that already has at least
                        ' one. An empty DisplayValue falls through to FDFAddOptField, and a
                        ' Nothing DisplayValue throws and is recorded.
                        If Me._FDF(_CurFDFDoc).struc_FDFFields(i).DisplayValue.Length > 0 Then
                            ' Expand the array:
                            ReDim Preserve Me._FDF(_CurFDFDoc).struc_FDFFields(i).DisplayValue(Me._FDF(_CurFDFDoc).struc_FDFFields(i).DisplayValue.Length)
                            ' Expand the array:
                            ReDim Preserve Me._FDF(_CurFDFDoc).struc_FDFFields(i).DisplayName(Me._FDF(_CurFDFDoc).struc_FDFFields(i).DisplayName.Length)
                            'Assign values for the new array element
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).DisplayValue(Me._FDF(_CurFDFDoc).struc_FDFFields(i).DisplayValue.Length - 1) = FieldValue
                            ' DisplayValue and DisplayName each grow by one and the new pair
                            ' is written at the last index. For example, two options become
                            ' three, with the new pair at index 2. The two arrays stay paired
                            ' only if they had the same length before.
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).DisplayName(Me._FDF(_CurFDFDoc).struc_FDFFields(i).DisplayName.Length - 1) = DisplayName
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldEnabled = FieldEnabled
                            Me._FDF(_CurFDFDoc).struc_FDFFields(i).FieldType = FieldType.FldOption
                            fieldExists = True
                            Exit Sub
                        Else
                            fieldExists = False
                        End If
                    End If
                Next
            End If
            If fieldExists = False Then
                FDFAddOptField(FieldName, FieldValue, DisplayName, FieldEnabled)
            End If

            Exit Sub
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " + ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try
    End Sub

    '********* Form **********
End Class
