Imports iTextSharp.text.pdf

Public Class Job06_MergeXDPTests

    <Fact>
    Public Sub MergesXdpDataIntoAnXfaFormToBytesStreamAndFile()
        Dim template = TestForms.XfaFormFile()
        Dim doc As New FDFDoc_Class()
        ' XDPAddForm registers form1 with its template path, and XDPAddField places Name under
        ' that form.
        doc.XDPAddForm("form1", template)
        doc.XDPAddField("Name", "Ann", "form1")

        Dim buf = doc.PDFMergeXDP2Buf(template)
        Assert.True(buf IsNot Nothing, doc.FDFDocErrorsStr())
        Assert.Equal("Ann", TestForms.XfaValue(buf, "form1/Name"))
        ' With passwords and no strength, the form is sealed with 128-bit keys.
        Dim sealedPdf = doc.PDFMergeXDP2Buf(template, "open", "owner")
        Assert.True(New PdfReader(sealedPdf, System.Text.Encoding.ASCII.GetBytes("owner")).Is128Key())

        ' The value changes to Bob before the stream and file merges, showing that each merge
        ' reads the current data.
        doc.XDPSetValue("Name", "Bob", "form1")
        ' The document passes itself as the data source for the stream merge.
        Dim stream = doc.PDFMergeXDP2Stream(doc, template)
        Dim ms As New MemoryStream()
        stream.CopyTo(ms)
        Assert.Equal("Bob", TestForms.XfaValue(ms.ToArray(), "form1/Name"))

        Dim outFile = TestForms.TempPath(".pdf")
        Assert.True(doc.PDFMergeXDP2File(outFile, template))
        Assert.Equal("Bob", TestForms.XfaValue(File.ReadAllBytes(outFile), "form1/Name"))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

End Class
