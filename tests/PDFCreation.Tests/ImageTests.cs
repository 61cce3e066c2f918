/*
 * Stamps a 90 by 120 PNG onto a copy of a template with StampImageOnBlankPDF, and checks that the
 * copy is written into the test folder under a "temp" name and carries that one image.
 */
using System.Drawing;
using System.IO;
using System.Linq;
using PDFCreation;
using Xunit;

public class ImageTests : PdfTest
{
    [Fact]
    public void StampImageOnBlankPdfStampsTheImageOnACopyOfTheTemplate()
    {
        var creator = new PDFCreator(Templates, Images, Folder);
        File.WriteAllBytes(Folder + "page.png", Png(90, 120, Color.SteelBlue));

        string pdf = creator.StampImageOnBlankPDF("DetailStatement.pdf", Folder + "page.png");

        Assert.Equal(Folder, Path.GetDirectoryName(pdf) + Path.DirectorySeparatorChar);
        Assert.StartsWith("temp", Path.GetFileName(pdf));
        Assert.Equal(new[] { 90 }, StampedImages(pdf).Select(i => i.Item1));
    }
}
