' Turns the field, action and template data held in `_FDF` into export text in one of four
' formats: FDF, XFDF, XML or XDP. Each export function joins the parts in a fixed order:
' `WriteHead`, then `WriteFields`, then `WriteTemplates` (FDF only), then `WriteEnd`. The finished
' string is returned as is or passed to `ExportBuffer` or `ExportStream`. `WriteFields` walks
' every document in `_FDF` and every enabled field, escaping values and attaching action text,
' with `ResetActions` called around that work. The write methods share `_CurFDFDoc`, which
' `WriteEnd` sets back to 0, and `_FDFErrors`, where a failing part logs an internal error and
' returns an empty string instead of throwing.
Option Explicit On 

Imports System.IO
Imports System.String
Imports iTextSharp

Partial Public Class FDFDoc_Class : Implements IDisposable

#Region "FDFDoc Write Methods"
    ''' <summary>
    ''' Returns only the fields section for the requested format. Any exception is logged to
    ''' `_FDFErrors` as `FDFErcInternalError` and the result becomes "". An export that concatenates
    ''' the parts then still completes, just without this section.
    ''' </summary>
    Private Function WriteFields(ByVal xType As FDFType) As String

        ' `tmpString` collects the whole section. `tString` holds one escaped value or the growing
        ' list of option pairs for the current field.
        Dim tmpString As String = ""
        Dim tString As String = ""
        Dim sFDFField As FDFField
        Dim i As Integer
        Dim x As FDFDocument
        Dim j As Integer
        Dim sTmpDisplayName As String
        ' `xCnt` starts at 0 and goes up once per loop pass, so it always holds the same index as
        ' `j` in the option loops below.
        Dim xCnt As Integer
        Dim sTmpDisplayValue As String
        Dim sTmpFieldValue As String
        Dim p As Integer
        Dim xCounter As Integer
        Dim xStrArray() As String
        Dim tstr1 As String


        Try
            Select Case xType
                Case FDFType.FDF
                    ' Both branches assign the same opening, so the FDF section always starts with
                    ' the `/Fields` array whatever this condition gives.
                    If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing And Not Me.FDFFields Is Nothing And Not _FDF(_CurFDFDoc).struc_NamedActions Is Nothing And Not _FDF(_CurFDFDoc).struc_ImportDataAction Is Nothing And Not _FDF(_CurFDFDoc).struc_HideActions Is Nothing Then
                        tmpString = " /Fields ["
                    Else
                        tmpString = " /Fields ["
                    End If
                    ' This runs before the first `FDFGetAllActionsForField` call. `ResetActions`
                    ' runs again at the end of the method for every format.
                    ResetActions()
                    If Not _FDF Is Nothing Then
                        i = -1
                        ' Fields from every `FDFDocument` in `_FDF` go into one `/Fields` array,
                        ' not only those of `_CurFDFDoc`.
                        For Each x In _FDF
                            i = i + 1
                            If Not x.struc_FDFFields Is Nothing Then
                                If x.struc_FDFFields.Length > 0 Then

                                    If Not x.struc_FDFFields Is Nothing Then
                                        For Each sFDFField In x.struc_FDFFields
                                            ' A disabled field gets no entry at all, not even its
                                            ' name.
                                            If sFDFField.FieldEnabled = True Then
                                                ' This is an option field that has a value. With no
                                                ' display lists only `/V` is written; otherwise an
                                                ' `/Opt` array of value and name pairs is written as
                                                ' well.
                                                If sFDFField.FieldType = FieldType.FldOption And Not sFDFField.FieldValue Is Nothing Then 'Single Option but more than one possible Selection
                                                    tString = ""
                                                    If sFDFField.DisplayValue Is Nothing And sFDFField.DisplayName Is Nothing Then
                                                        tString = sFDFField.FieldValue(0) & ""
                                                        ' Each bracket or quote is escaped only when the
                                                        ' string holds no already-escaped form of it. For
                                                        ' example, "a(b)" becomes "a\(b\)", while "x\(y" is
                                                        ' left as it is. A curly apostrophe is written as an
                                                        ' escaped straight one.
                                                        If tString.IndexOf("\(") < 0 Then tString = tString.Replace("(", "\(")
                                                        If tString.IndexOf("\)") < 0 Then tString = tString.Replace(")", "\)")
                                                        If tString.IndexOf("\'") < 0 Then tString = tString.Replace("'", "\'")
                                                        If tString.IndexOf("\’") < 0 Then tString = tString.Replace("’", "\'")
                                                        ' The condition holds when the pair is absent, which
                                                        ' changes nothing, or when it starts the string at
                                                        ' index 0. In that case every backslash followed by
                                                        ' a carriage return is removed.
                                                        If tString.IndexOf("\" & vbCr) <= 0 Then tString = tString.Replace("\" & vbCr, "")
                                                        ' CRLF becomes the two characters `\r` unless a
                                                        ' literal `\r` already appears after index 0. For
                                                        ' example, "a" & vbCrLf & "b" becomes "a\rb".
                                                        If tString.IndexOf("\r") <= 0 Then tString = tString.Replace(vbCrLf, "\r")
                                                        ' Entry format: a field named Color with value Red
                                                        ' gives "<< /T (Color) /V (Red)  " followed by its
                                                        ' enter-trigger actions and " >>". The field name is
                                                        ' written without escaping.
                                                        tmpString = tmpString & "<< /T (" & sFDFField.FieldName & ") /V (" & tString & ")  " & FDFGetAllActionsForField(sFDFField.FieldName, True, FDFActionTrigger.FDFEnter, False) & " >> "
                                                    Else
                                                        xCnt = 0
                                                        ' Each display value is paired with the display name
                                                        ' at the same index, so `DisplayName` must have at
                                                        ' least as many items as `DisplayValue`.
                                                        For j = 0 To sFDFField.DisplayValue.Length - 1
                                                            sTmpDisplayValue = sFDFField.DisplayValue(xCnt) & ""
                                                            If sTmpDisplayValue.IndexOf("\(") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace("(", "\(")
                                                            If sTmpDisplayValue.IndexOf("\)") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(")", "\)")
                                                            If sTmpDisplayValue.IndexOf("\'") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace("'", "\'")
                                                            If sTmpDisplayValue.IndexOf("\’") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace("’", "\'")
                                                            ' The CR is replaced first, so "a" & vbCrLf & "b"
                                                            ' becomes "a\r" followed by the line feed and "b".
                                                            ' The later CRLF and `NewLine` checks then find no
                                                            ' CR left to match.
                                                            If sTmpDisplayValue.IndexOf(vbCr) > 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(vbCr, "\r")
                                                            If sTmpDisplayValue.IndexOf(vbCrLf) > 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(vbCrLf, "\r")
                                                            If sTmpDisplayValue.IndexOf(System.Environment.NewLine) > 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(System.Environment.NewLine, "\r")
                                                            sTmpDisplayName = sFDFField.DisplayName(xCnt) & ""
                                                            If sTmpDisplayName.IndexOf("\(") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace("(", "\(")
                                                            If sTmpDisplayName.IndexOf("\)") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace(")", "\)")
                                                            If sTmpDisplayName.IndexOf("\'") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace("'", "\'")
                                                            If sTmpDisplayName.IndexOf("\’") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace("’", "\'")
                                                            If sTmpDisplayName.IndexOf("\" & vbCr) <= 0 Then sTmpDisplayName = sTmpDisplayName.Replace("\" & vbCr, "")
                                                            If sTmpDisplayName.IndexOf("\r") <= 0 Then sTmpDisplayName = sTmpDisplayName.Replace(vbCrLf, "\r")
                                                            ' Each pair is written as value then name. For
                                                            ' example, value R with name Red adds " [(R)(Red)]
                                                            ' ".
                                                            tString = tString + " [(" & sTmpDisplayValue & ")(" & sTmpDisplayName & ")] "
                                                            xCnt = xCnt + 1
                                                        Next
                                                        ' `/V` is added only when the first value is
                                                        ' non-empty, and it is written without the escaping
                                                        ' used above. An empty `FieldValue` array throws
                                                        ' here, and the catch turns the whole section into
                                                        ' "".
                                                        tmpString = tmpString & "<< /T (" & sFDFField.FieldName & ") /Opt [" & tString & "] " & IIf(sFDFField.FieldValue(0).Length > 0, " /V (" & sFDFField.FieldValue(0) & ") ", " ") & FDFGetAllActionsForField(sFDFField.FieldName, True, FDFActionTrigger.FDFEnter, False) & " >> "
                                                    End If
                                                ElseIf sFDFField.FieldType = FieldType.FldOption And sFDFField.FieldValue Is Nothing Then
                                                    tString = ""
                                                    If Not sFDFField.DisplayValue Is Nothing And Not sFDFField.DisplayName Is Nothing Then
                                                        For j = 0 To sFDFField.DisplayValue.Length - 1
                                                            sTmpDisplayValue = sFDFField.DisplayValue(j) & ""
                                                            If sTmpDisplayValue.IndexOf("\(") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace("(", "\(")
                                                            If sTmpDisplayValue.IndexOf("\)") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(")", "\)")
                                                            If sTmpDisplayValue.IndexOf("\'") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace("'", "\'")
                                                            If sTmpDisplayValue.IndexOf("\’") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace("’", "\'")
                                                            If sTmpDisplayValue.IndexOf(vbCr) > 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(vbCr, "\r")
                                                            If sTmpDisplayValue.IndexOf(vbCrLf) > 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(vbCrLf, "\r")
                                                            If sTmpDisplayValue.IndexOf(System.Environment.NewLine) > 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(System.Environment.NewLine, "\r")
                                                            sTmpDisplayName = sFDFField.DisplayName(j) & ""
                                                            If sTmpDisplayName.IndexOf("\(") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace("(", "\(")
                                                            If sTmpDisplayName.IndexOf("\)") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace(")", "\)")
                                                            If sTmpDisplayName.IndexOf("\'") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace("'", "\'")
                                                            If sTmpDisplayName.IndexOf("\’") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace("’", "\'")
                                                            If sTmpDisplayName.IndexOf("\" & vbCr) <= 0 Then sTmpDisplayName = sTmpDisplayName.Replace("\" & vbCr, "")
                                                            If sTmpDisplayName.IndexOf("\r") <= 0 Then sTmpDisplayName = sTmpDisplayName.Replace(vbCrLf, "\r")
                                                            tString = tString + " [(" & sTmpDisplayValue & ")(" & sTmpDisplayName & ")] "
                                                        Next
                                                        ' Without a value the entry carries only the name,
                                                        ' the `/Opt` pairs and the actions.
                                                        tmpString = tmpString & "<< /T (" & sFDFField.FieldName & ") /Opt [" & tString & "] " & FDFGetAllActionsForField(sFDFField.FieldName, True, FDFActionTrigger.FDFEnter, False) & " >> "
                                                    End If
                                                ElseIf sFDFField.FieldType = FieldType.FldMultiSelect And Not sFDFField.FieldValue Is Nothing Then
                                                    tString = ""
                                                    If sFDFField.DisplayValue Is Nothing And sFDFField.DisplayName Is Nothing Then
                                                        tString = sFDFField.FieldValue(0) & ""
                                                        If tString.IndexOf("\(") < 0 Then tString = tString.Replace("(", "\(")
                                                        If tString.IndexOf("\)") < 0 Then tString = tString.Replace(")", "\)")
                                                        If tString.IndexOf("\'") < 0 Then tString = tString.Replace("'", "\'")
                                                        If tString.IndexOf("\’") < 0 Then tString = tString.Replace("’", "\'")
                                                        If tString.IndexOf(vbCr) > 0 Then tString = tString.Replace(vbCr, "\r")
                                                        If tString.IndexOf(vbCrLf) > 0 Then tString = tString.Replace(vbCrLf, "\r")
                                                        If tString.IndexOf(System.Environment.NewLine) > 0 Then tString = tString.Replace(System.Environment.NewLine, "\r")
                                                        ' For example, values A and B give "/V [(A)(B)]".
                                                        ' Each value is copied inside the brackets without
                                                        ' escaping.
                                                        tmpString = tmpString & "<< /T (" & sFDFField.FieldName & ") /V ["
                                                        If sFDFField.FieldValue.Length > 0 Then
                                                            For Each tstr1 In sFDFField.FieldValue
                                                                tString = tstr1
                                                                tmpString = tmpString & "(" & tString & ")"
                                                            Next
                                                        End If
                                                        tmpString = tmpString & "]  " & FDFGetAllActionsForField(sFDFField.FieldName, True, FDFActionTrigger.FDFEnter, False) & " >> "
                                                    Else
                                                        xCnt = 0
                                                        For j = 0 To sFDFField.DisplayValue.Length - 1
                                                            sTmpDisplayValue = sFDFField.DisplayValue(xCnt) & ""
                                                            If sTmpDisplayValue.IndexOf("\(") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace("(", "\(")
                                                            If sTmpDisplayValue.IndexOf("\)") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(")", "\)")
                                                            If sTmpDisplayValue.IndexOf("\'") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace("'", "\'")
                                                            If sTmpDisplayValue.IndexOf("\’") < 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace("’", "\'")
                                                            If sTmpDisplayValue.IndexOf(vbCr) > 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(vbCr, "\r")
                                                            If sTmpDisplayValue.IndexOf(vbCrLf) > 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(vbCrLf, "\r")
                                                            If sTmpDisplayValue.IndexOf(System.Environment.NewLine) > 0 Then sTmpDisplayValue = sTmpDisplayValue.Replace(System.Environment.NewLine, "\r")
                                                            sTmpDisplayName = sFDFField.DisplayName(xCnt) & ""
                                                            If sTmpDisplayName.IndexOf("\(") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace("(", "\(")
                                                            If sTmpDisplayName.IndexOf("\)") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace(")", "\)")
                                                            If sTmpDisplayName.IndexOf("\'") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace("'", "\'")
                                                            If sTmpDisplayName.IndexOf("\’") < 0 Then sTmpDisplayName = sTmpDisplayName.Replace("’", "\'")
                                                            If sTmpDisplayName.IndexOf("\" & vbCr) <= 0 Then sTmpDisplayName = sTmpDisplayName.Replace("\" & vbCr, "")
                                                            If sTmpDisplayName.IndexOf("\r") <= 0 Then sTmpDisplayName = sTmpDisplayName.Replace(vbCrLf, "\r")
                                                            tString = tString + " [(" & sTmpDisplayValue & ")(" & sTmpDisplayName & ")] "
                                                            xCnt = xCnt + 1
                                                        Next
                                                        ' Same pairing as the option case, followed by the
                                                        ' full value array. The result is "/Opt [ [(v)(n)]
                                                        ' ... ] /V [(A)(B)]".
                                                        tmpString = tmpString & "<< /T (" & sFDFField.FieldName & ") /Opt [" & tString & "] /V ["
                                                        If sFDFField.FieldValue.Length > 0 Then
                                                            For Each tstr1 In sFDFField.FieldValue
                                                                tString = tstr1
                                                                tmpString = tmpString & "(" & tString & ")"
                                                            Next
                                                        End If
                                                        tmpString = tmpString & "]  " & FDFGetAllActionsForField(sFDFField.FieldName, True, FDFActionTrigger.FDFEnter, False) & " >> "
                                                    End If
                                                ElseIf sFDFField.FieldType = FieldType.FldTextual And Not sFDFField.FieldValue Is Nothing Then
                                                    tString = sFDFField.FieldValue(0)
                                                    If tString.IndexOf("\(") < 0 Then tString = tString.Replace("(", "\(")
                                                    If tString.IndexOf("\)") < 0 Then tString = tString.Replace(")", "\)")
                                                    If tString.IndexOf("\'") < 0 Then tString = tString.Replace("'", "\'")
                                                    If tString.IndexOf("\’") < 0 Then tString = tString.Replace("’", "\'")
                                                    If tString.IndexOf(vbCr) > 0 Then tString = tString.Replace(vbCr, "\r")
                                                    If tString.IndexOf(vbCrLf) > 0 Then tString = tString.Replace(vbCrLf, "\r")
                                                    If tString.IndexOf(System.Environment.NewLine) > 0 Then tString = tString.Replace(System.Environment.NewLine, "\r")
                                                    tmpString = tmpString & "<< /T (" & sFDFField.FieldName & ") /V (" & tString & ")  " & FDFGetAllActionsForField(sFDFField.FieldName, True, FDFActionTrigger.FDFEnter, False) & " >> "
                                                ElseIf sFDFField.FieldType = FieldType.FldButton Then
                                                    tmpString = tmpString & "<< /T (" & sFDFField.FieldName & ")  " & FDFGetAllActionsForField(sFDFField.FieldName, True, FDFActionTrigger.FDFEnter, False) & " >> "
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                        ' Whatever `FDFGetRemainingActions` returns is placed inside the array,
                        ' after the last field entry and before the closing bracket.
                        tmpString = tmpString & " " & FDFGetRemainingActions(True)
                        ' Closes the array opened at the start of this case, so it ends with "] ".
                        If tmpString.Contains(" /Fields [") Then
                            tmpString = tmpString & "] "
                        Else
                            tmpString = ""
                        End If
                        ' Document JavaScript is written only when `_CurFDFDoc` is 0.
                        If _CurFDFDoc = 0 Then
                            ' When document scripts exist, `/JavaScript << /Doc [ ... ] ... >>` is
                            ' written, with the import actions placed inside that dictionary.
                            If HasDocJavaScripts() Or HasDocOnImportJavaScripts() Then
                                tmpString = tmpString & " /JavaScript "
                                If HasDocJavaScripts() Then
                                    tmpString = tmpString & " <<  /Doc [ " & GetDocJavaScripts(False) & "] "
                                    If HasDocOnImportJavaScripts() Then
                                        tmpString = tmpString & FDFGetImportJSActions(False, False)
                                    Else
                                        tmpString = tmpString & ""
                                    End If
                                    tmpString = tmpString & " >>"
                                Else
                                    ' With only on-import scripts, `FDFGetImportJSActions` is
                                    ' called with True as its first argument. No dictionary
                                    ' brackets are written here in that case.
                                    If HasDocOnImportJavaScripts() Then
                                        tmpString = tmpString & FDFGetImportJSActions(True, False)
                                    Else
                                        tmpString = tmpString & ""
                                    End If
                                    tmpString = tmpString & ""
                                End If
                            End If
                        End If
                    End If
                ' XFDF writes one field element per enabled field, with names and values
                ' XML-escaped by `CheckXMLReservedWords`.
                Case FDFType.XFDF
                    tmpString = "<fields>"
                    If Not _FDF Is Nothing Then
                        p = -1
                        For Each x In _FDF
                            p = p + 1
                            If Not x.struc_FDFFields Is Nothing Then
                                For Each sFDFField In x.struc_FDFFields
                                    If sFDFField.FieldEnabled = True Then
                                        Select Case sFDFField.FieldType
                                            Case FieldType.FldButton And Not sFDFField.FieldValue Is Nothing
                                                ' The first value passes through
                                                ' `FDFCheckCharReverse` before being XML-escaped.
                                                tmpString = tmpString & "<field name=""" & CheckXMLReservedWords(sFDFField.FieldName & "") & """><value>" & CheckXMLReservedWords(FDFCheckCharReverse(sFDFField.FieldValue(0) & "")) & "</value></field>"
                                            Case FieldType.FldOption And Not sFDFField.FieldValue Is Nothing, FieldType.FldMultiSelect And Not sFDFField.FieldValue Is Nothing
                                                tString = ""
                                                xStrArray = sFDFField.FieldValue
                                                xCounter = 0
                                                ' The first value loses its leading "(" and the last
                                                ' loses its trailing ")". For example, "(A", "B",
                                                ' "C)" give three value elements A, B and C. A
                                                ' single value "(A)" only gets the first step and
                                                ' comes out as "A)".
                                                For Each tstr1 In xStrArray
                                                    xCounter = xCounter + 1
                                                    If xCounter = 1 Then
                                                        tString = tString & "<value>" & CheckXMLReservedWords(tstr1.TrimStart("(") & "") & "</value>"
                                                    ElseIf xCounter = xStrArray.Length Then
                                                        tString = tString & "<value>" & CheckXMLReservedWords(tstr1.TrimEnd(")") & "") & "</value>"
                                                    Else
                                                        tString = tString & "<value>" & CheckXMLReservedWords(tstr1 & "") & "</value>"
                                                    End If
                                                Next
                                                tmpString = tmpString & "<field name=""" & CheckXMLReservedWords(sFDFField.FieldName & "") & """>" & tString & "</field>"
                                            Case FieldType.FldTextual
                                                ' Only the first value is written. A text field
                                                ' whose `FieldValue` is Nothing throws here, and the
                                                ' catch returns "".
                                                tmpString = tmpString & "<field name=""" & CheckXMLReservedWords(sFDFField.FieldName & "") & """><value>" & CheckXMLReservedWords(FDFCheckCharReverse(sFDFField.FieldValue(0) & "")) & "</value></field>"
                                        End Select
                                    End If
                                Next
                            End If
                        Next
                    End If
                    tmpString = tmpString & "</fields>"
                Case FDFType.XML
                    ' XML wraps the output of `WriteXMLFormFields` in the fields element.
                    ' `WriteEnd` adds nothing for XML, so the closing tag comes from here.
                    tmpString = "<fields>" + WriteXMLFormFields() + "</fields>"
                Case FDFType.XDP
                    ' For XDP, `WriteXDPFormFields` supplies the whole section with no wrapper
                    ' added here.
                    tmpString = WriteXDPFormFields()
            End Select
            ' Runs for every format, just before the result is returned.
            ResetActions()
            WriteFields = tmpString
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteFields", 1)
            WriteFields = ""

        End Try
    End Function

    ''' <summary>
    ''' Swaps each of &amp; &lt; &gt; " ' and space for an underscore. For example, "A &amp; B"
    ''' becomes "A___B". The mapping is one-way: different inputs can give the same result.
    ''' </summary>
    Private Function ReplaceXMLReservedCharacters(ByVal strInput As String) As String
        strInput = strInput.Replace("&", "_")
        strInput = strInput.Replace("<", "_")
        strInput = strInput.Replace(">", "_")
        strInput = strInput.Replace("""", "_")
        strInput = strInput.Replace("'", "_")
        strInput = strInput.Replace(" ", "_")
        Return strInput & ""
    End Function

    ''' <summary>
    ''' Escapes the five XML special characters, so the result can go into element text and into the
    ''' double-quoted attributes built in this file.
    ''' </summary>
    Private Function CheckXMLReservedWords(ByVal strInput As String) As String
        ' Existing "&amp;" is first turned back into "&" so that already-escaped ampersands are
        ' not doubled. For example, "A &amp; B" comes out as "A &amp; B", not "A &amp;amp; B".
        ' Other entities are not decoded, so "&lt;" comes out as "&amp;lt;".
        strInput = strInput.Replace("&amp;", "&") 'to avoid duplicate checking and replacing
        ' The ampersand must be replaced before the other characters. Otherwise the "&" in the
        ' "&lt;", "&gt;", "&quot;" and "&apos;" produced below would be escaped a second time.
        strInput = strInput.Replace("&", "&amp;")
        strInput = strInput.Replace("<", "&lt;")
        strInput = strInput.Replace(">", "&gt;")
        strInput = strInput.Replace("""", "&quot;")
        strInput = strInput.Replace("'", "&apos;")
        Return strInput & ""
    End Function

    ''' <summary>
    ''' Returns the closing part for the requested format. On an exception it logs to `_FDFErrors`
    ''' and returns "".
    ''' </summary>
    Private Function WriteEnd(ByVal xType As FDFType, Optional ByVal AppendSaves As Boolean = False) As String
        Dim tmpString As String = ""
        ' This is set before anything else, so `/Differences` below is read from the first
        ' document. Any later write also starts from document 0.
        _CurFDFDoc = 0
        Try
            Select Case xType
                Case FDFType.FDF
                    ' The append-saves form is used only when `AppendSaves` is True and
                    ' `FDFHasChanges` is also true.
                    If AppendSaves And FDFHasChanges Then
                        ' `/F`, `/Target` and `/Status` each appear only when their getter returns
                        ' non-empty text. `IIf` evaluates both result arguments, so a getter with
                        ' a non-empty result is called twice. The appended saves from
                        ' `WriteAppendSaves` go between "endobj" and the trailer.
                        tmpString = IIf(FDFGetFile = "", "", " /F (" & FDFGetFile & ") ") _
                            & IIf(FDFGetTargetFrame = "", "", " /Target (" & FDFGetTargetFrame & ") ") _
                            & IIf(FDFGetStatus = "", "", " /Status (" & FDFGetStatus & ") ") _
                            & IIf((_FDF(_CurFDFDoc).Differences <> "" And AppendSaves = True), " /Differences " & _FDF(_CurFDFDoc).Differences, "") & ">> >> " _
                            & vbCrLf & "endobj" _
                            & vbCrLf & IIf((FDFHasChanges And AppendSaves = True), WriteAppendSaves(xType), "") _
                            & vbCrLf & "trailer" _
                            & vbCrLf & "<</Root 1 0 R>>" _
                            & vbCrLf & "%%EOF"
                    Else
                        ' For example, a file of form.pdf with no target or status gives " /F
                        ' (form.pdf) >> >> ", then "endobj", "trailer", "<</Root 1 0 R>>" and
                        ' "%%EOF", each on its own CRLF line.
                        tmpString = IIf(FDFGetFile = "", "", " /F (" & FDFGetFile & ") ") _
                            & IIf(FDFGetTargetFrame = "", "", " /Target (" & FDFGetTargetFrame & ") ") _
                            & IIf(FDFGetStatus = "", "", " /Status (" & FDFGetStatus & ")") & ">> >> " _
                            & vbCrLf & "endobj" _
                            & vbCrLf & "trailer" _
                            & vbCrLf & "<</Root 1 0 R>>" _
                            & vbCrLf & "%%EOF"
                    End If
                Case FDFType.XFDF
                    ' The `<f>` element is written only when `FDFGetFile` is non-empty. The XFDF
                    ' root element is always closed.
                    tmpString = IIf(FDFGetFile = "", "", "<f href=""" & CheckXMLReservedWords(FDFGetFile & "") & """/>") & "</xfdf>"
                Case FDFType.XML
                    tmpString = ""
                Case FDFType.XDP
                    ' Closes the data sets and always writes the pdf element, with an empty href
                    ' when `FDFGetFile` is "".
                    tmpString = "</xfa:data></xfa:datasets><pdf href=""" & CheckXMLReservedWords(FDFGetFile & "") & """ xmlns=""http://ns.adobe.com/xdp/pdf/""/></xdp:xdp>"
            End Select
            WriteEnd = tmpString
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteEnd", 1)
            WriteEnd = ""
        End Try
    End Function

#End Region

    ''' <summary>
    ''' The parts must stay in this order: `WriteEnd` closes the dictionary and object that the
    ''' earlier parts leave open, and it resets `_CurFDFDoc`. `AppendSaves` defaults to True here,
    ''' while `WriteEnd` defaults to False.
    ''' </summary>
    Private Function FDFExportString(Optional ByVal AppendSaves As Boolean = True) As String
        FDFExportString = ""
        FDFExportString = WriteHead(FDFType.FDF, AppendSaves)
        FDFExportString = FDFExportString & WriteFields(FDFType.FDF)
        FDFExportString = FDFExportString & WriteTemplates(FDFType.FDF)
        FDFExportString = FDFExportString & WriteEnd(FDFType.FDF, AppendSaves)
    End Function

    ''' <summary>
    ''' Exports the current FDFDoc as character array
    ''' </summary>
    Private Function FDFExportBuffer(Optional ByVal AppendSaves As Boolean = True) As Char()
        Dim tmpString As String
        ' Builds the same text as `FDFExportString`, in the same part order, with the same
        ' `AppendSaves` value passed to the head and the end.
        tmpString = WriteHead(FDFType.FDF, AppendSaves)
        tmpString = tmpString & WriteFields(FDFType.FDF)
        tmpString = tmpString & WriteTemplates(FDFType.FDF)
        tmpString = tmpString & WriteEnd(FDFType.FDF, AppendSaves)
        ' `ExportBuffer` turns the finished text into the character array that is returned.
        FDFExportBuffer = ExportBuffer(tmpString)

    End Function

    Private Function XMLExportString() As String
        XMLExportString = ""
        ' XML output has no templates and never uses append saves, so False is passed to both
        ' `WriteHead` and `WriteEnd`.
        XMLExportString = WriteHead(FDFType.XML, False)
        XMLExportString = XMLExportString & WriteFields(FDFType.XML)
        XMLExportString = XMLExportString & WriteEnd(FDFType.XML, False)
    End Function

    Private Function XMLExportBuffer() As Char()
        Dim tmpString As String
        ' Same three parts as `XMLExportString`, returned as a character array.
        tmpString = WriteHead(FDFType.XML, False)
        tmpString = tmpString & WriteFields(FDFType.XML)
        tmpString = tmpString & WriteEnd(FDFType.XML, False)
        XMLExportBuffer = ExportBuffer(tmpString)
    End Function

    Private Function XMLExportStream() As System.IO.Stream
        Dim tmpString As String
        ' Same three parts as `XMLExportString`, returned through `ExportStream`.
        tmpString = WriteHead(FDFType.XML, False)
        tmpString = tmpString & WriteFields(FDFType.XML)
        tmpString = tmpString & WriteEnd(FDFType.XML, False)
        XMLExportStream = ExportStream(tmpString)
    End Function

    Private Function XDPExportString() As String
        XDPExportString = ""
        ' XDP uses the same head, fields and end order as XML, with `WriteEnd` adding the closing
        ' data set and pdf elements.
        XDPExportString = WriteHead(FDFType.XDP, False)
        XDPExportString = XDPExportString & WriteFields(FDFType.XDP)
        XDPExportString = XDPExportString & WriteEnd(FDFType.XDP, False)
    End Function

    Private Function XDPExportBuffer() As Char()
        Dim tmpString As String
        ' Same three parts as `XDPExportString`, returned as a character array.
        tmpString = WriteHead(FDFType.XDP, False)
        tmpString = tmpString & WriteFields(FDFType.XDP)
        tmpString = tmpString & WriteEnd(FDFType.XDP, False)
        XDPExportBuffer = ExportBuffer(tmpString)
    End Function

    Private Function XDPExportStream() As System.IO.Stream
        Dim tmpString As String
        ' Same three parts as `XDPExportString`, returned through `ExportStream`.
        tmpString = WriteHead(FDFType.XDP, False)
        tmpString = tmpString & WriteFields(FDFType.XDP)
        tmpString = tmpString & WriteEnd(FDFType.XDP, False)
        XDPExportStream = ExportStream(tmpString)
    End Function

End Class
