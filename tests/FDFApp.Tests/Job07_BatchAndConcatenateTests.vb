Imports System.Data
Imports iTextSharp.text.pdf

Public Class Job07_BatchAndConcatenateTests

    <Fact>
    Public Sub BatchMergesEachDataRowIntoItsOwnFile()
        ' The first row holds an apostrophe, parentheses, a period and a hyphen, so the file-name
        ' cleaning can be checked.
        Dim table As New DataTable("Lots")
        table.Columns.Add("Name")
        table.Columns.Add("City")
        table.Rows.Add("O'Brien (2)", "St. Paul-West")
        table.Rows.Add("Bob", "Minot")
        Dim ds As New DataSet()
        ds.Tables.Add(table)
        Dim template = TestForms.FormFile("Name", "City")
        ' The batch writes into the current directory, so the test switches to a new folder and
        ' restores the old directory in Finally, even if the merge throws.
        Dim folder = Directory.CreateDirectory(TestForms.TempPath("")).FullName
        Dim oldDir = Environment.CurrentDirectory
        Dim doc As New FDFDoc_Class()
        Try
            Environment.CurrentDirectory = folder
            ' The named columns build each file name, joined by an underscore: "O'Brien (2)" and
            ' "St. Paul-West" become "OBrien 2_St Paul_West.pdf". The apostrophe, parentheses and
            ' period are dropped, the hyphen becomes an underscore, and spaces stay.
            Assert.True(doc.PDFBatchMergeDataset2PDFFiles(ds, New String() {"Name", "City"}, template))
        Finally
            Environment.CurrentDirectory = oldDir
        End Try
        ' The file names lose the characters that do not belong in a name.
        Assert.Equal(New String() {"Bob_Minot.pdf", "OBrien 2_St Paul_West.pdf"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        ' Only the file name is cleaned; the field keeps the original value.
        Assert.Equal("St. Paul-West", TestForms.FieldValue(File.ReadAllBytes(Path.Combine(folder, "OBrien 2_St Paul_West.pdf")), "City"))
        Assert.Equal("Bob", TestForms.FieldValue(File.ReadAllBytes(Path.Combine(folder, "Bob_Minot.pdf")), "Name"))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub ConcatenatesFormsAndMergedForms()
        Dim first = TestForms.FormFile("Name")
        Dim second = TestForms.FormFile("City")
        Dim doc As New FDFDoc_Class()

        ' Forms given by path: two one-page templates give two pages.
        Dim joined = doc.PDFConcatenateForms2Buf(New String() {first, second})
        Assert.Equal(2, New PdfReader(joined).NumberOfPages)
        Dim outFile = TestForms.TempPath(".pdf")
        Assert.True(doc.PDFConcatenateForms2File(New Byte()() {File.ReadAllBytes(first), File.ReadAllBytes(second)}, outFile))
        Assert.Equal(2, New PdfReader(outFile).NumberOfPages)
        Assert.Equal(File.ReadAllBytes(outFile), doc.PDFData)
        Dim sealedFile = TestForms.TempPath(".pdf")
        ' With passwords and AllowPrinting the output is encrypted and opens only with the owner
        ' password bytes.
        Assert.True(doc.PDFConcatenateForms2File(New String() {first, second}, sealedFile, "open", "owner", PdfWriter.AllowPrinting), doc.FDFDocErrorsStr())
        Assert.Equal(2, New PdfReader(sealedFile, System.Text.Encoding.ASCII.GetBytes("owner")).NumberOfPages)
        Assert.Equal(File.ReadAllBytes(sealedFile), doc.PDFData)
        Dim sealedReader As New PdfReader(doc.PDFConcatenateForms2Buf(New String() {first, second}, "open", "owner", PdfWriter.AllowPrinting), System.Text.Encoding.ASCII.GetBytes("owner"))
        ' IsRebuilt False means iTextSharp read the encrypted buffer's cross-reference table
        ' without repairing it.
        Assert.False(sealedReader.IsRebuilt())
        Assert.Equal(2, sealedReader.NumberOfPages)

        ' Each document fills the template it names with its own data, not with the merging document's.
        Dim page1 As New FDFDoc_Class()
        page1.FDFSetFile(first)
        page1.FDFSetValue("Name", "Ann", False, True)
        Dim page2 As New FDFDoc_Class()
        page2.FDFSetFile(second)
        page2.FDFSetValue("City", "Fargo", False, True)
        doc.FDFSetValue("Name", "Bob", False, True)
        ' The Nothing entry adds no page: three entries give two pages.
        Dim merged = doc.PDFMergeFDFConcatenateForms2Buf(New FDFDoc_Class() {page1, Nothing, page2})
        Dim reader As New PdfReader(merged)
        Assert.Equal(2, reader.NumberOfPages)
        Assert.Equal("Ann", reader.AcroFields.GetField("Name"))
        Assert.Equal("Fargo", reader.AcroFields.GetField("City"))

        ' The XDP variant concatenates XFA templates the same way.
        Dim xfa1 As New FDFDoc_Class()
        xfa1.FDFSetFile(TestForms.XfaFormFile())
        Dim xdpDoc As New FDFDoc_Class()
        ' The XDP variant mixes an XFA template with an AcroForm one and also skips Nothing.
        Dim xdpMerged = xdpDoc.PDFMergeXDPConcatenateForms2Buf(New FDFDoc_Class() {xfa1, Nothing, page2})
        Assert.True(xdpMerged IsNot Nothing, xdpDoc.FDFDocErrorsStr())
        Assert.Equal(2, New PdfReader(xdpMerged).NumberOfPages)
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
        Assert.False(xdpDoc.FDFHasErrors(), xdpDoc.FDFDocErrorsStr())
    End Sub

End Class
