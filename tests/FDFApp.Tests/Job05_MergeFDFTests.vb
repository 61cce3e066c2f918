Imports iTextSharp.text.pdf

''' <summary>
''' Merges form data into AcroForm templates and reads the results back with iTextSharp: field
''' values, document JavaScript, flattening, submit URLs and encryption.
''' </summary>
Public Class Job05_MergeFDFTests

    <Fact>
    Public Sub MergesFormDataIntoAPdfFormToBytesStreamAndFile()
        Dim template = TestForms.FormFile("Name", "City")
        ' The document comes from FDFApp_Class.FDFCreate, and FDFSetFile records the template that
        ' the data belongs to.
        Dim doc = New FDFApp_Class().FDFCreate()
        doc.FDFSetFile(template)
        doc.FDFSetValue("Name", "Ann (North)", False, True)
        doc.FDFSetValue("City", "Fargo", False, True)
        doc.FDFAddDocJavaScript("Init", "var x = 1;")

        Dim buf = doc.PDFMergeFDF2Buf(template)
        Assert.Equal("Ann (North)", TestForms.FieldValue(buf, "Name"))
        Assert.Contains("var x = 1;", New PdfReader(buf).JavaScript)
        ' A merge returns its output and also keeps it in PDFData.
        Assert.Equal(buf, doc.PDFData)
        ' Saving the form data as FDF leaves the merged PDF in PDFData.
        Assert.True(doc.FDFSavetoFile(TestForms.TempPath(".fdf")))
        Assert.Equal(buf, doc.PDFData)

        Dim stream = doc.PDFMergeFDF2Stream(template, True)
        Dim flat = New MemoryStream()
        ' CopyTo reads from the stream's current position, so a readable PDF arrives here only if
        ' the stream comes back rewound.
        stream.CopyTo(flat)
        Assert.Equal(0, TestForms.FieldCount(flat.ToArray()))

        ' As PDFCreation calls it: the template is also the output file.
        Assert.True(doc.PDFMergeFDF2File(template, template))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
        doc.FDFClose()
        Dim merged = File.ReadAllBytes(template)
        Assert.Equal("Fargo", TestForms.FieldValue(merged, "City"))
        ' The file is read only after FDFClose; the trailing %%EOF shows that a complete PDF
        ' replaced the template.
        Assert.EndsWith("%%EOF", System.Text.Encoding.ASCII.GetString(merged).TrimEnd())
    End Sub

    <Fact>
    Public Sub PointsSubmitButtonsAtTheirActionsUrl()
        Dim template = TestForms.SubmitFormFile("http://localhost/old")
        Dim doc As New FDFDoc_Class()
        doc.FDFSetValue("Name", "Ann", False, True)
        doc.FDFSetSubmitFormAction("Send", FDFDoc_Class.FDFActionTrigger.FDFUp, "http://localhost/new")
        Dim merged = doc.PDFMergeFDF2Buf(template)
        Assert.Equal("http://localhost/new", TestForms.SubmitUrl(merged, "Send"))
        Assert.Equal("Ann", TestForms.FieldValue(merged, "Name"))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub FieldsWithSeveralValuesOrOnlyChoicesDoNotStopTheLaterFields()
        ' City comes last, so finding its value proves that the earlier multi-value, option-only
        ' and display-name fields did not end the merge.
        Dim template = TestForms.FormFile("Name", "Grade", "Lot", "City")
        Dim doc As New FDFDoc_Class()
        doc.FDFSetValues("Name", New String() {"Ann", "Bob"})
        doc.FDFAddOptField("Grade", New String() {"1", "2"}, New String() {"One", "Two"})
        ' Lot is built directly and appended to FDFFields, without going through the setters.
        Dim lot As New FDFDoc_Class.FDFField With {.FieldName = "Lot", .FieldValue = {"7"}, .DisplayName = {"Seven"}}
        doc.FDFFields = doc.FDFFields.Concat({lot}).ToArray()
        doc.FDFSetValue("City", "Fargo", False, True)

        Dim flat As New MemoryStream()
        ' Takes empty open and owner passwords and permission 0; the buffer and this stream are
        ' checked the same way in the loop.
        doc.PDFMergeFDF2Stream("", "", 0, template).CopyTo(flat)
        For Each merged In {doc.PDFMergeFDF2Buf(template), flat.ToArray()}
            Assert.Equal("Ann", TestForms.FieldValue(merged, "Name"))
            Assert.Equal("Fargo", TestForms.FieldValue(merged, "City"))
        Next
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub EncryptsWithOpenAndOwnerPasswords()
        Dim template = TestForms.FormFile("Name")
        Dim doc As New FDFDoc_Class()
        doc.FDFSetValue("Name", "Ann", False, True)
        ' Open and owner passwords together with AllowPrinting produce an encrypted PDF.
        Dim buf = doc.PDFMergeFDF2Buf("open", "owner", PdfWriter.AllowPrinting, template)
        Assert.True(buf IsNot Nothing, doc.FDFDocErrorsStr())
        Assert.ThrowsAny(Of Exception)(Function() New PdfReader(buf))
        Dim reader As New PdfReader(buf, System.Text.Encoding.ASCII.GetBytes("owner"))
        Assert.Equal("Ann", reader.AcroFields.GetField("Name"))
    End Sub

End Class
