Imports FDFType = FDFApp.FDFDoc_Class.FDFType

Public Class Job10_DownloadResponseTests

    <Fact>
    Public Sub SendsAFileToTheAspNetResponse()
        ' The worker captures the bytes and headers that the response writes.
        Dim worker As New TestWorkerRequest()
        Dim page = worker.NewPage()
        Dim doc As New FDFDoc_Class()
        Dim bytes = TestForms.FormBytes("Name")

        Assert.True(doc.PDFForceDownload(page, bytes, "lot.pdf"), doc.FDFDocErrorsStr())
        ' What the page writes afterwards does not reach the file.
        page.Response.Write("<html>")
        page.Response.Flush()
        ' Output holds exactly the PDF bytes; the later "<html>" never arrives.
        Assert.Equal(bytes, worker.Output.ToArray())
        Assert.Equal("application/pdf", page.Response.ContentType)
        Assert.Equal("attachment; filename=""lot.pdf""", worker.Headers("Content-Disposition"))
    End Sub

    ''' <summary>
    ''' The extension is matched without regard to case (.XFDF works like .xfdf), and an unknown
    ''' extension falls back to application/octet-stream.
    ''' </summary>
    <Theory>
    <InlineData("data.fdf", "application/vnd.fdf")>
    <InlineData("data.XFDF", "application/vnd.adobe.xfdf")>
    <InlineData("data.xdp", "application/vnd.adobe.xdp+xml")>
    <InlineData("data.xml", "text/xml")>
    <InlineData("data.bin", "application/octet-stream")>
    Public Sub ForceDownloadTakesTheContentTypeFromTheExtension(fileName As String, contentType As String)
        Dim worker As New TestWorkerRequest()
        Dim page = worker.NewPage()
        Assert.True(New FDFDoc_Class().ForceDownload(page, New Byte() {1}, fileName))
        Assert.Equal(contentType, page.Response.ContentType)
        page.Response.Write("<html>")
        page.Response.Flush()
        Assert.Equal(New Byte() {1}, worker.Output.ToArray())
    End Sub

    <Fact>
    Public Sub ForceDownloadByTypeAddsTheExtensionAndSendsNothingEmpty()
        Dim worker As New TestWorkerRequest()
        Dim page = worker.NewPage()
        Dim doc As New FDFDoc_Class()
        ' An empty array returns False and writes nothing, so the output afterward holds only the
        ' second call's bytes.
        Assert.False(doc.ForceDownload(page, New Byte() {}, FDFType.FDF, "data"))
        ' The by-type overload adds the extension: XPDF gives data.pdf with application/pdf.
        Assert.True(doc.ForceDownload(page, New Byte() {1, 2}, FDFType.XPDF, "data"))
        page.Response.Write("<html>")
        page.Response.Flush()
        Assert.Equal(New Byte() {1, 2}, worker.Output.ToArray())
        Assert.Equal("application/pdf", page.Response.ContentType)
        Assert.Equal("attachment; filename=""data.pdf""", worker.Headers("Content-Disposition"))
    End Sub

End Class
