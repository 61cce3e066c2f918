' Serialises the form entries held in _FDF into the XML body of XDP form data. WriteXDPFormFields
' walks the entries in array order and wraps each written entry's fields in an element named after
' its FormName, except for an entry named "root". It then appends the output of WriteXDPSubforms,
' which recurses through entries whose slash-separated FormLevel extends the current one and nests
' them as child elements. The WrittenXDP flag on each entry is the shared state: it is cleared at
' the start and set as entries are emitted, and both methods test it before writing. Failures are
' logged to _FDFErrors and yield an empty string.
Imports System.Web

Partial Public Class FDFDoc_Class
    Implements IDisposable

    ''' <summary>
    ''' Builds the data XML in outStr1 by visiting _FDF in order. formLevel remembers the level of
    ''' the last entry written, and each entry is compared with it to decide whether it is written
    ''' and whether a new element is opened.
    ''' </summary>
    Private Function WriteXDPFormFields() As String

        Dim i, count, j As Integer
        Dim outstr, formLevel, formName As String

        count = 0
        Dim fdfsubform As FDFDoc_Class.FDFDocument
        outstr = ""

        Try

            ' Clears the flag on every entry so that output from an earlier call does not suppress
            ' this one. WriteXDPSubforms relies on these flags to skip entries that have already
            ' been placed.
            For count = 0 To _FDF.Length - 1
                _FDF(count).WrittenXDP = False
            Next

            ' Starting empty makes the first entry pass the level test below, and its wrapper
            ' element is opened.
            formLevel = ""
            formName = ""

            Dim outStr1 = ""
            If Not _FDF Is Nothing Then
                For Each fdfsubform In _FDF

                    ' An entry passes when nothing has been written yet, when its FormLevel
                    ' differs case-sensitively from the last written level, or when its FormLevel
                    ' is Nothing. VB's Or evaluates all three operands. Example: with levels "a",
                    ' "a", "b", the first passes, the second is skipped because formLevel is "a",
                    ' and the third passes.
                    If formLevel = "" Or formLevel <> fdfsubform.FormLevel Or fdfsubform.FormLevel = Nothing Then

                        ' Needs a field array and an unwritten entry at index i. Here i is a
                        ' running index that advances only for entries passing the level test
                        ' above. The flag is set before any output so the recursive subform call
                        ' treats this entry as done.
                        If Not fdfsubform.struc_FDFFields Is Nothing And Not _FDF(i).WrittenXDP Then
                            _FDF(i).WrittenXDP = True
                            ' An unnamed entry gets a positional name, so i = 0 gives "form1". An
                            ' empty level then defaults to that name, making the entry its own top
                            ' level. Appending "" turns Nothing into "" before the test.
                            If String_IsNullOrEmpty(fdfsubform.FormName & "") Then fdfsubform.FormName = "form" & i + 1
                            If String_IsNullOrEmpty(fdfsubform.FormLevel & "") Then fdfsubform.FormLevel = fdfsubform.FormName & ""
                            Try
                                ' This check ignores case, so an element opens only when this
                                ' entry's level differs from the previous written level apart from
                                ' case. The Finally block repeats the same test to emit the
                                ' matching close tag.
                                If fdfsubform.FormLevel.ToLower() <> formLevel.ToLower() Then
                                    If fdfsubform.FormName <> "root" Then outStr1 = outStr1 & "<" & fdfsubform.FormName & ">"
                                End If
                                formName = fdfsubform.FormName

                                If fdfsubform.struc_FDFFields.Length > 0 Then
                                    For Each fdffld In fdfsubform.struc_FDFFields
                                        If Not fdffld.FieldName Is Nothing Then
                                            ' An image field is written only when ImageBase64 is
                                            ' set. The first value supplies the contentType
                                            ' attribute, defaulting to "image/jpg" when empty, and
                                            ' SecurityElement.Escape makes it attribute-safe. The
                                            ' Base64 text becomes the element body, with an empty
                                            ' href.
                                            If fdffld.FieldType = FieldType.FldLiveCycleImage Then
                                                If fdffld.ImageBase64 IsNot Nothing Then
                                                    outStr1 &= "<" & fdffld.FieldName + " xfa:contentType=""" & System.Security.SecurityElement.Escape(CStr(IIf(String_IsNullOrEmpty(fdffld.FieldValue(0)), "image/jpg", fdffld.FieldValue(0)))) & """ href="""">"
                                                    outStr1 &= fdffld.ImageBase64
                                                    outStr1 &= "</" & fdffld.FieldName & ">"
                                                End If
                                            Else
                                                If fdffld.FieldValue.Length > 0 Then
                                                    ' A field whose first value is empty still produces
                                                    ' an empty element pair. A field with an empty
                                                    ' FieldValue array produces nothing at all.
                                                    If String_IsNullOrEmpty(fdffld.FieldValue(0)) Then
                                                        outStr1 = outStr1 & "<" & fdffld.FieldName & "></" & fdffld.FieldName & ">"   'we need to do this because we have fields that are blank in acrobat and adobedocbroker will generate an error if the field does not exist
                                                    Else
                                                        ' Only the first value is written. It passes through
                                                        ' FDFCheckCharReverse and then XDPCheckChar before
                                                        ' being placed between the tags.
                                                        outStr1 = outStr1 & "<" & fdffld.FieldName & ">" & XDPCheckChar(FDFCheckCharReverse(fdffld.FieldValue(0))) & "</" & fdffld.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If fdffld.FieldType = FieldType.FldLiveCycleImage Then
                                                If fdffld.ImageBase64 IsNot Nothing AndAlso fdffld.FieldName IsNot Nothing Then
                                                    outStr1 &= "<" & fdffld.FieldName + " xfa:contentType=""" & System.Security.SecurityElement.Escape(CStr(IIf(String_IsNullOrEmpty(fdffld.FieldValue(0)), "image/jpg", fdffld.FieldValue(0)))) & """ href="""">"
                                                    outStr1 &= fdffld.ImageBase64
                                                    outStr1 &= "</" & fdffld.FieldName & ">"
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                'if exists subforms need to call sub routine that writes the subform
                                outStr1 &= WriteXDPSubforms(fdfsubform.FormLevel)

                            Catch excp As Exception
                                ' An inner failure is rewrapped with the same message and the
                                ' original as inner exception. Finally still runs and writes the
                                ' close tag, then the outer Catch discards everything built so
                                ' far.
                                Throw New Exception(excp.Message, excp)
                            Finally
                                _FDF(i).WrittenXDP = True
                                ' The close tag follows the nested subform output, so child forms
                                ' end up inside this element. The test mirrors the opening one and
                                ' runs before formLevel is updated, so the open and close tags
                                ' pair up.
                                If fdfsubform.FormLevel.ToLower() <> formLevel.ToLower() Then
                                    If fdfsubform.FormName <> "root" Then outStr1 = outStr1 & "</" & fdfsubform.FormName & ">"
                                End If
                                ' The level is stored with its original case. The next entry's
                                ' level test compares against it case-sensitively, while the open
                                ' and close tests ignore case.
                                formLevel = fdfsubform.FormLevel
                            End Try

                        End If
                        i = i + 1

                    End If
                Next
            End If
            WriteXDPFormFields = outStr1 & ""

        Catch excp As Exception
            ' Any failure, including rethrown inner ones, is logged as FDFErcInternalError under
            ' the source "FDFApp.WriteTemplates". The partial XML is dropped, so callers get
            ' either the full output or an empty string.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " + excp.Message, "FDFApp.WriteTemplates", 1)
            WriteXDPFormFields = ""
        End Try

    End Function

    ''' <summary>
    ''' Follows the same traversal as WriteXDPFormFields, with three differences. An entry is
    ''' considered only at the start or when its FormLevel equals the last written level. Fields are
    ''' written only when an entry has more than one. Values go to XDPCheckChar without
    ''' FDFCheckCharReverse.
    ''' </summary>
    Private Function WriteXDPFormFields_3D_Works_Good() As String

        Dim i, count, j As Integer
        Dim outstr, formLevel, formName As String

        count = 0
        Dim fdfsubform As FDFDoc_Class.FDFDocument
        outstr = ""

        Try

            For count = 0 To _FDF.Length - 1
                _FDF(count).WrittenXDP = False
            Next

            formLevel = ""
            formName = ""

            Dim outStr1 = ""
            If Not _FDF Is Nothing Then
                For Each fdfsubform In _FDF

                    ' formLevel is stored lowercased, so this case-sensitive equality matches only
                    ' entries whose FormLevel is already lowercase. Example: with levels "a", "a",
                    ' "b", the first opens its element and writes its fields. The second passes
                    ' but its level equals formLevel, so its fields are written with no wrapper.
                    ' "b" is skipped.
                    If formLevel = "" Or formLevel = fdfsubform.FormLevel Then

                        If Not fdfsubform.struc_FDFFields Is Nothing And Not _FDF(i).WrittenXDP Then
                            _FDF(i).WrittenXDP = True
                            If String_IsNullOrEmpty(fdfsubform.FormName & "") Then fdfsubform.FormName = "form" & i + 1
                            If String_IsNullOrEmpty(fdfsubform.FormLevel & "") Then fdfsubform.FormLevel = fdfsubform.FormName & ""
                            Try
                                If fdfsubform.FormLevel.ToLower() <> formLevel.ToLower() Then
                                    If fdfsubform.FormName <> "root" Then outStr1 = outStr1 & "<" & fdfsubform.FormName & ">"
                                End If
                                formName = fdfsubform.FormName

                                ' An entry with exactly one field still gets its wrapper element
                                ' and its subforms, but no field elements.
                                If fdfsubform.struc_FDFFields.Length > 1 Then
                                    For Each fdffld In fdfsubform.struc_FDFFields
                                        If Not fdffld.FieldName Is Nothing Then
                                            If fdffld.FieldType = FieldType.FldLiveCycleImage Then
                                                If fdffld.ImageBase64 IsNot Nothing Then
                                                    outStr1 &= "<" & fdffld.FieldName + " xfa:contentType=""" & System.Security.SecurityElement.Escape(CStr(IIf(String_IsNullOrEmpty(fdffld.FieldValue(0)), "image/jpg", fdffld.FieldValue(0)))) & """ href="""">"
                                                    outStr1 &= fdffld.ImageBase64
                                                    outStr1 &= "</" & fdffld.FieldName & ">"
                                                End If
                                            Else
                                                If fdffld.FieldValue.Length > 0 Then
                                                    If String_IsNullOrEmpty(fdffld.FieldValue(0).ToString()) Then
                                                        outStr1 = outStr1 & "<" & fdffld.FieldName & "></" & fdffld.FieldName & ">"   'we need to do this because we have fields that are blank in acrobat and adobedocbroker will generate an error if the field does not exist
                                                    Else
                                                        outStr1 = outStr1 & "<" & fdffld.FieldName & ">" & XDPCheckChar(fdffld.FieldValue(0)) & "</" & fdffld.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If fdffld.FieldType = FieldType.FldLiveCycleImage Then
                                                If fdffld.ImageBase64 IsNot Nothing AndAlso fdffld.FieldName IsNot Nothing Then
                                                    outStr1 &= "<" & fdffld.FieldName + " xfa:contentType=""" & System.Security.SecurityElement.Escape(CStr(IIf(String_IsNullOrEmpty(fdffld.FieldValue(0)), "image/jpg", fdffld.FieldValue(0)))) & """ href="""">"
                                                    outStr1 &= fdffld.ImageBase64
                                                    outStr1 &= "</" & fdffld.FieldName & ">"
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                'if exists subforms need to call sub routine that writes the subform
                                outStr1 &= WriteXDPSubforms(fdfsubform.FormLevel)

                            Catch excp As Exception
                                Throw New Exception(excp.Message, excp)
                            Finally
                                _FDF(i).WrittenXDP = True
                                If fdfsubform.FormLevel.ToLower() <> formLevel.ToLower() Then
                                    If fdfsubform.FormName <> "root" Then outStr1 = outStr1 & "</" & fdfsubform.FormName & ">"
                                End If
                                ' Lowercased here, unlike WriteXDPFormFields, which keeps the
                                ' original case.
                                formLevel = fdfsubform.FormLevel.ToLower
                            End Try

                        End If
                        i = i + 1

                    End If
                Next
            End If
            WriteXDPFormFields_3D_Works_Good = outStr1 & ""

        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " + excp.Message, "FDFApp.WriteTemplates", 1)
            WriteXDPFormFields_3D_Works_Good = ""
        End Try

    End Function


    ''' <summary>
    ''' Returns the XML for entries nested below formLevel. It recurses once per written entry with
    ''' that entry's own level, so deeper descendants land inside their parent's element. Each entry
    ''' is flagged before the recursive call and only unflagged entries qualify, so recursion depth
    ''' cannot exceed the number of entries.
    ''' </summary>
    Private Function WriteXDPSubforms(ByVal formLevel As String) As String

        Dim i, k, count, pos, j, level As Integer
        Dim outstr1, outstr, formName, oldFrmLvl As String

        count = 0
        outstr = ""

        Dim fdfsubform As FDFDoc_Class.FDFDocument
        Dim fdffld As FDFDoc_Class.FDFField
        Dim formLevelParts() As String
        Dim subformLevelParts() As String


        Try

            ' Each pass rescans all of _FDF. This lets a nested call find children anywhere in the
            ' array, not only after their parent.
            For Each fdfsubform In _FDF

                ' Any unnamed entry is named "subform1" here, before any level test. This changes
                ' _FDF even for entries this call does not write.
                If String_IsNullOrEmpty(fdfsubform.FormName & "") Then fdfsubform.FormName = "subform1"
                If formLevel = fdfsubform.FormLevel And i = -100 Then
                    If Not _FDF(i).WrittenXDP Then
                        _FDF(i).WrittenXDP = True
                        If Not fdfsubform.struc_FDFFields Is Nothing Then
                            If String_IsNullOrEmpty(fdfsubform.FormName & "") Then fdfsubform.FormName = "subform" & count + 1
                            If String_IsNullOrEmpty(fdfsubform.FormLevel & "") Then fdfsubform.FormLevel = fdfsubform.FormName & ""
                            If Not _FDF(i).WrittenXDP Then
                                _FDF(i).WrittenXDP = True
                                If formLevel.ToLower <> fdfsubform.FormLevel.ToLower Then
                                    outstr = outstr & "<" & fdfsubform.FormName & ">"
                                End If
                                Try
                                    For Each fdffld In fdfsubform.struc_FDFFields
                                        If Not fdffld.FieldName Is Nothing Then
                                            If fdffld.FieldType = FieldType.FldLiveCycleImage Then
                                                If fdffld.ImageBase64 IsNot Nothing Then
                                                    outstr &= "<" & fdffld.FieldName + " xfa:contentType=""" & System.Security.SecurityElement.Escape(CStr(IIf(String_IsNullOrEmpty(fdffld.FieldValue(0)), "image/jpg", fdffld.FieldValue(0)))) & """ href="""">"
                                                    outstr &= fdffld.ImageBase64
                                                    outstr &= "</" & fdffld.FieldName & ">"
                                                End If
                                            Else
                                                If fdffld.FieldValue.Length > 0 Then
                                                    If String_IsNullOrEmpty(fdffld.FieldValue(0).ToString()) Then
                                                        outstr = outstr & "<" & fdffld.FieldName & "></" & fdffld.FieldName & ">"   'we need to do this because we have fields that are blank in acrobat and adobedocbroker will generate an error if the field does not exist
                                                    Else
                                                        outstr = outstr & "<" & fdffld.FieldName & ">" & XDPCheckChar(fdffld.FieldValue(0)) & "</" & fdffld.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If fdffld.FieldType = FieldType.FldLiveCycleImage Then
                                                If fdffld.ImageBase64 IsNot Nothing AndAlso fdffld.FieldName IsNot Nothing Then
                                                    outstr &= "<" & fdffld.FieldName + " xfa:contentType=""" & System.Security.SecurityElement.Escape(CStr(IIf(String_IsNullOrEmpty(fdffld.FieldValue(0)), "image/jpg", fdffld.FieldValue(0)))) & """ href="""">"
                                                    outstr &= fdffld.ImageBase64
                                                    outstr &= "</" & fdffld.FieldName & ">"
                                                End If
                                            End If
                                        End If
                                    Next

                                    outstr &= WriteXDPSubforms(fdfsubform.FormLevel)

                                Catch excp As Exception
                                    Throw New Exception(excp.Message, excp)
                                Finally
                                    If formLevel.ToLower <> fdfsubform.FormLevel.ToLower Then
                                        outstr = outstr & "</" & fdfsubform.FormName & ">"
                                    End If
                                End Try

                            End If
                        End If
                        count = count + 1
                    End If

                Else

                    'the code below writes subforms located in parent folder, but, it does not write deeply nested sub forms
                    'then we have an issue!  We are going to add code to write said form.
                    If Not String_IsNullOrEmpty(fdfsubform.FormLevel & "") And fdfsubform.FormLevel <> "" And Not fdfsubform.WrittenXDP Then
                        'If we haven't written the fdfsubform, then we will write it.
                        'but, we need to make sure that if we haven't written the parent-parent of the form we're going to write
                        'that we go ahead and write those out as well. 
                        'store the current form level in a local array
                        subformLevelParts = fdfsubform.FormLevel.Split("/")
                        'store the function request form level in a local array
                        formLevelParts = formLevel.Split("/")
                        'find how far the fdfSubForm equals the formLevel

                        pos = -1
                        ' pos ends as the index of the last leading segment the two paths share,
                        ' or -1 when even the first differs. The loop runs to
                        ' formLevelParts.Length inclusive, so it stops on the first mismatch or
                        ' when indexing past either array throws, which the empty Catch absorbs
                        ' with pos kept. Example: formLevel "a/b", entry "a/b/c": j = 0 and 1
                        ' match (pos 1), then j = 2 reads past formLevelParts and throws, leaving
                        ' pos = Length - 1.
                        Try
                            For j = 0 To formLevelParts.Length
                                If subformLevelParts(j) = formLevelParts(j) Then
                                    pos = pos + 1
                                Else
                                    Exit For
                                End If
                            Next
                        Catch e As Exception

                        End Try
                        ' formLevel must be a full prefix of this subform's path, and the path
                        ' must be longer. Under "a/b", "a/b/c" qualifies, and "a/b/c/d" only when
                        ' no entry holds "a/b/c", which otherwise writes it inside its own element.
                        ' Segments are compared with their case.
                        If pos = formLevelParts.Length - 1 And subformLevelParts.Length > formLevelParts.Length And Not fdfsubform.WrittenXDP AndAlso (subformLevelParts.Length = formLevelParts.Length + 1 OrElse Array.FindIndex(_FDF, Function(f) f.FormLevel = String.Join("/", subformLevelParts, 0, formLevelParts.Length + 1)) < 0) Then
                            ' An eligible entry without a field array writes nothing but still
                            ' advances count below.
                            If Not fdfsubform.struc_FDFFields Is Nothing Then
                                If String_IsNullOrEmpty(fdfsubform.FormName & "") Then fdfsubform.FormName = "subform" & count + 1
                                If String_IsNullOrEmpty(fdfsubform.FormLevel & "") Then fdfsubform.FormLevel = fdfsubform.FormName & ""

                                ' The flag is set before fields and recursion so the recursive
                                ' call, which rescans the whole array, does not pick this entry up
                                ' again at its own level.
                                If Not _FDF(i).WrittenXDP Then
                                    _FDF(i).WrittenXDP = True
                                    ' This entry's path has more segments than formLevel, so the
                                    ' two strings always differ and every entry written here gets
                                    ' its own element. The element is named by FormName, not by
                                    ' the last path segment.
                                    If formLevel.ToLower <> fdfsubform.FormLevel.ToLower Then
                                        outstr = outstr & "<" & fdfsubform.FormName & ">"
                                    End If
                                    Try
                                        For Each fdffld In fdfsubform.struc_FDFFields
                                            If Not fdffld.FieldName Is Nothing Then
                                                If fdffld.FieldType = FieldType.FldLiveCycleImage Then
                                                    If fdffld.ImageBase64 IsNot Nothing Then
                                                        outstr &= "<" & fdffld.FieldName + " xfa:contentType=""" & System.Security.SecurityElement.Escape(CStr(IIf(String_IsNullOrEmpty(fdffld.FieldValue(0)), "image/jpg", fdffld.FieldValue(0)))) & """ href="""">"
                                                        outstr &= fdffld.ImageBase64
                                                        outstr &= "</" & fdffld.FieldName & ">"
                                                    End If
                                                Else
                                                    If fdffld.FieldValue.Length > 0 Then
                                                        If String_IsNullOrEmpty(fdffld.FieldValue(0).ToString()) Then
                                                            outstr = outstr & "<" & fdffld.FieldName & "></" & fdffld.FieldName & ">"  'we need to do this because we have fields that are blank in acrobat and adobedocbroker will generate an error if the field does not exist
                                                        Else
                                                            outstr = outstr & "<" & fdffld.FieldName & ">" & XDPCheckChar(fdffld.FieldValue(0)) & "</" & fdffld.FieldName & ">"
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                If fdffld.FieldType = FieldType.FldLiveCycleImage Then
                                                    If fdffld.ImageBase64 IsNot Nothing AndAlso fdffld.FieldName IsNot Nothing Then
                                                        ' Image output follows the same rule as at top
                                                        ' level: the first value or "image/jpg" becomes the
                                                        ' escaped contentType attribute and the Base64 data
                                                        ' becomes the body.
                                                        outstr &= "<" & fdffld.FieldName + " xfa:contentType=""" & System.Security.SecurityElement.Escape(CStr(IIf(String_IsNullOrEmpty(fdffld.FieldValue(0)), "image/jpg", fdffld.FieldValue(0)))) & """ href="""">"
                                                        outstr &= fdffld.ImageBase64
                                                        outstr &= "</" & fdffld.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' Recursing with this entry's level writes its children
                                        ' before the Finally block closes the element, so each
                                        ' child sits inside its parent's tags.
                                        outstr &= WriteXDPSubforms(fdfsubform.FormLevel)

                                    Catch excp As Exception
                                        ' Rethrowing sends a field-writing failure to this call's
                                        ' outer Catch, which drops everything this call has built.
                                        Throw New Exception(excp.Message, excp)
                                    Finally
                                        If formLevel.ToLower <> fdfsubform.FormLevel.ToLower Then
                                            outstr = outstr & "</" & fdfsubform.FormName & ">"
                                        End If
                                    End Try
                                End If
                            End If
                            ' count advances for every eligible entry, whether or not it was
                            ' written, and only feeds the fallback subform names.
                            count = count + 1
                        End If
                    End If
                End If

                ' i advances on every iteration here, keeping _FDF(i) aligned with the entry being
                ' visited.
                i = i + 1
            Next

            WriteXDPSubforms = outstr & ""

        Catch excp As Exception
            ' A failure at any depth is logged and replaces only that call's output with "".
            ' Because the recursive call returns rather than throws, the calling level keeps its
            ' own elements and continues.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " + excp.Message, "FDFApp.WriteTemplates", 1)
            WriteXDPSubforms = ""
        End Try

    End Function


End Class
