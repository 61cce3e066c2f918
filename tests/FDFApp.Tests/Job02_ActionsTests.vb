''' <summary>
''' Checks that actions set through FDFDoc_Class appear as FDF dictionary text in the saved output.
''' These include field triggers, document JavaScript and import scripts. The output is matched by
''' exact substrings, so a changed space in the writer's output breaks these checks. One test also
''' parses the saved bytes with iTextSharp's FdfReader.
''' </summary>
Public Class Job02_ActionsTests

    <Fact>
    Public Sub FieldAndDocumentActionsAreWrittenToTheSavedFDF()
        Dim doc As New FDFDoc_Class()
        doc.FDFSetValue("Name", "Ann", False, True)
        doc.FDFSetJavaScriptAction("Name", FDFDoc_Class.FDFActionTrigger.FDFExit, "app.alert(1);")
        doc.FDFSetSubmitFormAction("Send", FDFDoc_Class.FDFActionTrigger.FDFUp, "http://localhost/submit")
        ' The hide action goes on "Name" under the focus trigger. It therefore lands in the same
        ' /AA dictionary as the exit script from 281, keyed /Fo beside /X.
        doc.FDFSetHideAction("Name", FDFDoc_Class.FDFActionTrigger.FDFOnFocus, "Secret", False)
        doc.FDFSetImportDataAction("Load", FDFDoc_Class.FDFActionTrigger.FDFUp, "data.fdf")
        doc.FDFSetNamedAction("Next", FDFDoc_Class.FDFActionTrigger.FDFUp, "NextPage")
        doc.FDFSetResetFormAction("Clear", FDFDoc_Class.FDFActionTrigger.FDFUp)
        doc.FDFSetURIAction("Help", FDFDoc_Class.FDFActionTrigger.FDFUp, "http://localhost/help")
        doc.FDFAddDocJavaScript("Init", "var x = 1;")

        Dim fdf = doc.FDFSavetoStr(FDFDoc_Class.FDFType.FDF, False)

        Assert.Contains("<< /T (Name) /V (Ann)", fdf)
        ' The parentheses inside the script are escaped as \( and \) because FDF strings are
        ' delimited by parentheses.
        Assert.Contains("/AA << /X << /S /JavaScript /JS (app.alert\(1\);) >>  /Fo << /S /Hide /T (Secret) /H false >> >>", fdf)
        ' A field that only has an action, such as "Send", is written with /A and no /V.
        Assert.Contains("<< /T (Send)  /A << /S /SubmitForm /F (http://localhost/submit) >>", fdf)
        Assert.Contains("<< /T (Load)  /A << /S /ImportData /F (data.fdf) >>", fdf)
        Assert.Contains("<< /T (Next)  /A << /S /Named /N /NextPage >>", fdf)
        Assert.Contains("<< /T (Clear)  /A << /S /ResetForm >>", fdf)
        Assert.Contains("<< /T (Help)  /A << /S /URI /URI (http://localhost/help) >>", fdf)
        Assert.Contains("/JavaScript  <<  /Doc [ (Init) (var x = 1;)]", fdf)
        ' iTextSharp reads the saved FDF back.
        Dim reader As New iTextSharp.text.pdf.FdfReader(doc.FDFSavetoBuf(FDFDoc_Class.FDFType.FDF, False))
        Assert.Equal("Ann", reader.GetFieldValue("Name"))
        ' Saving again writes every action once more: the export flags are reset first.
        Assert.Equal(fdf, doc.FDFSavetoStr(FDFDoc_Class.FDFType.FDF, False))
        ' The error text is passed as the failure message, so a failing check shows what the
        ' document recorded.
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub AnActionOnAnotherTriggerIsAddedBesideTheFieldsEarlierOne()
        Dim doc As New FDFDoc_Class()
        doc.FDFSetValue("Name", "Ann", False, True)
        doc.FDFSetJavaScriptAction("Name", FDFDoc_Class.FDFActionTrigger.FDFOnFocus, "app.alert(1);")
        ' An action on a different trigger of the same field is kept beside the first action and
        ' does not replace it.
        doc.FDFSetSubmitFormAction("Name", FDFDoc_Class.FDFActionTrigger.FDFExit, "http://localhost/submit")
        doc.FDFSetOnImportJavaScript("b1", True)
        doc.FDFSetOnImportJavaScript("a1", False)
        doc.FDFSetOnImportJavaScript("a2", False)

        Dim fdf = doc.FDFSavetoStr(FDFDoc_Class.FDFType.FDF, False)

        ' A later script of the same timing replaces the earlier one.
        Assert.Contains("/JavaScript <<  /Before(b1)  /After(a2)  >>", fdf)
        ' The focus trigger is written as /Fo and the exit trigger as /X, both inside the field's
        ' /AA dictionary.
        Assert.Contains("/Fo << /S /JavaScript /JS (app.alert\(1\);) >>", fdf)
        Assert.Contains("/X << /S /SubmitForm /F (http://localhost/submit) >>", fdf)
    End Sub

End Class
