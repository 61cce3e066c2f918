''' <summary>Rules the code's comments state, which the jobs rest on.</summary>
Public Class RulesTests

    <Fact>
    Public Sub ReadingAnXdpFormMakesItTheCurrentDocument()
        Dim doc As New FDFDoc_Class()
        doc.XDPAddForm("form1", "form.pdf")
        doc.XDPAddField("Name", "Ann", "form1")
        doc.XDPAddSubForm(New String() {"form1"}, "lot", "form.pdf")
        doc.XDPAddField("Weight", "60", "lot")

        Assert.Equal("form1", doc.XDPForm(0).FormName)
        Assert.Equal("Ann", doc.FDFGetValue("Name"))
        Assert.Null(doc.FDFGetValue("Weight"))
        ' An index out of range gives the first form and leaves the current one as it was.
        doc.XDPForm("lot").ToString()
        Assert.Equal("form1", doc.XDPForm(9).FormName)
        Assert.Equal("60", doc.FDFGetValue("Weight"))
    End Sub

    <Fact>
    Public Sub MergeFallsBackToTheFirstDocumentsTemplateAndThrowsWhenItCannotOpenIt()
        Dim template = TestForms.FormFile("Name")
        Dim doc As New FDFDoc_Class()
        Assert.Null(doc.PDFMergeFDF2Buf(""))
        Assert.False(doc.PDFMergeFDF2File(TestForms.TempPath(".pdf")))

        doc.XDPAddForm("form1", template)
        doc.FDFSetValue("Name", "Ann", False, True)
        Assert.Equal("Ann", TestForms.FieldValue(doc.PDFMergeFDF2Buf(""), "Name"))

        ' The template is opened outside the recorded Try: a missing file reaches the caller.
        Assert.ThrowsAny(Of IOException)(Function() doc.PDFMergeFDF2Buf(TestForms.TempPath(".pdf")))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

End Class
