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

    [Fact]
    public void SetImgOpacityKeepsSizeAndColourAndSetsTheAlpha()
    {
        using (var source = new Bitmap(3, 2))
        {
            using (var g = Graphics.FromImage(source)) g.Clear(Color.Red);

            var result = (Bitmap)PDFCreator.SetImgOpacity(source, 0.4f);

            Assert.Equal(new Size(3, 2), result.Size);
            var pixel = result.GetPixel(2, 1);
            Assert.InRange(pixel.A, 101, 103);
            Assert.Equal(new[] { 255, 0, 0 }, new int[] { pixel.R, pixel.G, pixel.B });
        }
    }
}
