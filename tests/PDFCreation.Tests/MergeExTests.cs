/*
 * Merges generated PDFs with MergeEx and checks the page order and which source files are deleted.
 * Every page of a generated PDF has the same width, so the list of page widths identifies the
 * source of each merged page. The first merged file then feeds a second merge.
 */
using System.IO;
using System.Linq;
using iTextSharp.text;
using iTextSharp.text.pdf;
using PDFCreation;
using Xunit;

public class MergeExTests : PdfTest
{
    // a PDF of the given number of pages, each the given width, so pages can be told apart
    private string Pdf(string name, int pages, int width)
    {
        string file = Folder + name;
        var document = new Document(new Rectangle(width, 400));
        using (var stream = new FileStream(file, FileMode.Create))
        {
            PdfWriter.GetInstance(document, stream);
            document.Open();
            // Every page, the first included, is started with NewPage; iText does not add a page
            // for NewPage on an empty page, so the count matches.
            for (int page = 0; page < pages; page++)
            {
                document.NewPage();
                document.Add(new Paragraph(name + " " + page));
            }
            document.Close();
        }
        return file;
    }

    private static int[] PageWidths(string pdf)
    {
        var reader = new PdfReader(pdf);
        var widths = Enumerable.Range(1, reader.NumberOfPages).Select(page => (int)reader.GetPageSize(page).Width).ToArray();
        reader.Close();
        return widths;
    }

    [Fact]
    public void MergesPagesInTheOrderAddedAndDeletesOnlyTheAddedFiles()
    {
        Directory.CreateDirectory(Folder);
        string a = Pdf("a.pdf", 1, 200), b = Pdf("b.pdf", 2, 300), c = Pdf("c.pdf", 1, 400);
        var first = new MergeEx { DestinationFile = Folder + "first.pdf" };
        first.AddFile(b);
        first.AddFile(a);

        first.Execute();
        first.DeleteTempFiles();

        Assert.False(File.Exists(a));
        Assert.False(File.Exists(b));
        // Pages follow the order of AddFile calls: b's two 300-wide pages, then a's single
        // 200-wide page.
        Assert.Equal(new[] { 300, 300, 200 }, PageWidths(first.DestinationFile));
        // as the statements do: the merged file goes on into another merge
        var second = new MergeEx { DestinationFile = Folder + "second.pdf" };
        second.AddFile(c);
        second.AddFile(first.DestinationFile);
        second.Execute();
        Assert.Equal(new[] { 400, 300, 300, 200 }, PageWidths(second.DestinationFile));
    }
}
