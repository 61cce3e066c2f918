/*
 * Shared support for the PDF tests. EnUs pins the thread's culture around each test. PdfTest gives
 * each test instance its own output folder, runs registered cleanup actions in Dispose and makes
 * solid-colour PNGs. It also reads back form fields, page-1 images, their drawing positions and
 * field boxes with iTextSharp. Each reader is closed before its method returns, so the file is not
 * left open.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using iTextSharp.text.pdf;
using Xunit.Sdk;

// Dates, times and numbers in the PDFs follow the current culture: pin it.
public class EnUsAttribute : BeforeAfterTestAttribute
{
    private CultureInfo culture, uiCulture;

    public override void Before(MethodInfo methodUnderTest)
    {
        culture = Thread.CurrentThread.CurrentCulture;
        uiCulture = Thread.CurrentThread.CurrentUICulture;
        Thread.CurrentThread.CurrentCulture = Thread.CurrentThread.CurrentUICulture = new CultureInfo("en-US");
    }

    public override void After(MethodInfo methodUnderTest)
    {
        Thread.CurrentThread.CurrentCulture = culture;
        Thread.CurrentThread.CurrentUICulture = uiCulture;
    }
}

// A report folder of its own for each test, and the program's folders joined as its callers join them.
public abstract class PdfTest : IDisposable
{
    /// <summary>
    /// The program's folders, joined to the base directory with backslash separators, as its
    /// callers write them.
    /// </summary>
    protected static readonly string Templates = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".\\Templates\\");
    protected static readonly string Images = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".\\images\\");
    /// <summary>
    /// Ends in a separator because tests and the code under test append file names directly; the
    /// folder itself is not created here.
    /// </summary>
    protected readonly string Folder = Path.Combine(Path.GetTempPath(), "pdfcreation_" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
    private readonly List<Action> cleanup = new List<Action>();

    public void Dispose()
    {
        // Registered actions run before the folder is removed, so files restored outside the
        // folder are also handled.
        foreach (var action in cleanup) action();
        if (Directory.Exists(Folder)) Directory.Delete(Folder, true);
    }

    protected static byte[] Png(int width, int height, Color color)
    {
        using (var bitmap = new Bitmap(width, height))
        using (var stream = new MemoryStream())
        {
            using (var g = Graphics.FromImage(bitmap)) g.Clear(color);
            bitmap.Save(stream, ImageFormat.Png);
            return stream.ToArray();
        }
    }

    protected void DeleteAfter(string path)
    {
        cleanup.Add(() => File.Delete(path));
    }

    // Puts an image where the code reads one, and puts back what was there after the test. The
    // path is given as the code writes it; with MONO_IOMAP its backslashes name folders.
    protected void PlaceImage(string path, int width, int height)
    {
        // Where the separator is '/', the backslashes become folders; a path starting "C:" then
        // has no root and resolves under the current directory.
        string file = Path.GetFullPath(Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path);
        string created = null;
        // Walks up to the highest missing ancestor. If /t exists but /t/a and /t/a/b do not, a
        // file in /t/a/b leaves created as /t/a, and deleting that later removes both folders.
        for (string f = Path.GetDirectoryName(file); !Directory.Exists(f); f = Path.GetDirectoryName(f)) created = f;
        // The previous bytes are kept so cleanup restores an existing file instead of deleting it.
        byte[] before = File.Exists(file) ? File.ReadAllBytes(file) : null;
        Directory.CreateDirectory(Path.GetDirectoryName(file));
        File.WriteAllBytes(file, Png(width, height, Color.SteelBlue));
        cleanup.Add(() =>
        {
            if (before != null) File.WriteAllBytes(file, before); else File.Delete(file);
            if (created != null) Directory.Delete(created, true);
        });
    }

    protected static Dictionary<string, string> Fields(string pdf)
    {
        var reader = new PdfReader(pdf);
        var fields = reader.AcroFields.Fields.Keys.Cast<string>().ToDictionary(k => k, k => reader.AcroFields.GetField(k));
        reader.Close();
        return fields;
    }

    // The images stamped on page 1 (their soft masks aside): width, height and the soft mask's bytes (null when opaque).
    protected static List<Tuple<int, int, byte[]>> StampedImages(string pdf)
    {
        var reader = new PdfReader(pdf);
        // A page without Resources or XObject entries gives null here, which the ?? below turns
        // into an empty list.
        var xobjects = reader.GetPageN(1).GetAsDict(PdfName.Resources)?.GetAsDict(PdfName.Xobject);
        var images = (xobjects?.Keys.Cast<PdfName>() ?? Enumerable.Empty<PdfName>())
            .Select(name => xobjects.Get(name)).OfType<PdfIndirectReference>()
            .Select(reference => Tuple.Create(reference.Number, (PrStream)PdfReader.GetPdfObject(reference)))
            .Where(i => PdfName.Image.Equals(i.Item2.Get(PdfName.Subtype))).ToList();
        // These are the object numbers of images that serve as another image's soft mask; they are
        // dropped below so each stamped image counts once.
        var masks = images.Select(i => i.Item2.Get(PdfName.Smask)).OfType<PdfIndirectReference>().Select(r => r.Number).ToList();
        var result = images.Where(i => !masks.Contains(i.Item1)).Select(i =>
        {
            var mask = i.Item2.Get(PdfName.Smask);
            return Tuple.Create(((PdfNumber)i.Item2.Get(PdfName.Width)).IntValue, ((PdfNumber)i.Item2.Get(PdfName.Height)).IntValue,
                mask == null ? null : PdfReader.GetStreamBytes((PrStream)PdfReader.GetPdfObject(mask)));
        }).OrderBy(i => i.Item1).ToList();
        reader.Close();
        return result;
    }

    // Where page 1 draws its images (left, bottom, width, height), and the box of a field.
    protected static List<float[]> ImagePlacements(string pdf)
    {
        var reader = new PdfReader(pdf);
        string content = System.Text.Encoding.ASCII.GetString(reader.GetPageContent(1));
        reader.Close();
        // Matches an unrotated "a 0 0 d e f cm /Name Do" pair and reorders its groups to e, f, a,
        // d. For example, "60 0 0 20 100 50 cm /Im0 Do" gives {100, 50, 60, 20}. Results follow
        // content-stream order.
        return System.Text.RegularExpressions.Regex.Matches(content, @"(\S+) 0 0 (\S+) (\S+) (\S+) cm /\w+ Do").Cast<System.Text.RegularExpressions.Match>()
            .Select(m => new[] { 3, 4, 1, 2 }.Select(g => float.Parse(m.Groups[g].Value, CultureInfo.InvariantCulture)).ToArray()).ToList();
    }

    protected static float[] FieldBox(string pdf, string field)
    {
        var reader = new PdfReader(pdf);
        float[] positions = reader.AcroFields.GetFieldPositions(field);
        reader.Close();
        // GetFieldPositions returns the page number followed by llx, lly, urx, ury for each
        // widget, so dropping the first entry puts the first widget's box at indices 0 to 3.
        return positions.Skip(1).ToArray();
    }
}
