// Stand-in for O2S.Components.PDFRender4NET, the PDF renderer and printer. A plain stand-in: it reads a file's
// pages and their sizes (with iTextSharp) but draws no page content - each page is rendered as a blank sheet of its size.
using System;
using System.Drawing;
using System.Drawing.Printing;
using iTextSharp.text.pdf;
using O2S.Components.PDFRender4NET.Printing;

namespace O2S.Components.PDFRender4NET
{
    public class PDFFile : IDisposable
    {
        private PdfReader reader;

        private PDFFile(PdfReader reader)
        {
            this.reader = reader;
        }

        public static PDFFile Open(string fileName)
        {
            return new PDFFile(new PdfReader(fileName));
        }

        /// <summary>Kept as given; this stand-in has no licensed and unlicensed modes.</summary>
        public string SerialNumber { get; set; }

        public int PageCount
        {
            get { return reader.NumberOfPages; }
        }

        /// <summary>Page size in points (1/72 inch); pageIndex counts from 0.</summary>
        private SizeF GetPageSize(int pageIndex)
        {
            iTextSharp.text.Rectangle size = reader.GetPageSizeWithRotation(pageIndex + 1);
            return new SizeF(size.Width, size.Height);
        }

        /// <summary>The page as an image at the given resolution: a white sheet of the page's size.</summary>
        public Bitmap GetPageImage(int pageIndex, int dpi)
        {
            SizeF size = GetPageSize(pageIndex);
            var bitmap = new Bitmap(Math.Max(1, (int)(size.Width * dpi / 72f)), Math.Max(1, (int)(size.Height * dpi / 72f)));
            bitmap.SetResolution(dpi, dpi);
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                g.Clear(Color.White);
            }
            return bitmap;
        }

        /// <summary>Prints every page on the printer the settings name, scaled as they say.</summary>
        public void Print(PDFPrintSettings settings)
        {
            int page = 0;
            using (var document = new PrintDocument())
            {
                document.PrinterSettings = settings.PrinterSettings;
                document.DocumentName = "PDF";
                document.PrintPage += (s, e) =>
                {
                    using (Bitmap image = GetPageImage(page, 150))
                    {
                        Rectangle target = settings.PageScaling == PageScaling.PrintSize
                            ? new Rectangle(e.MarginBounds.Left, e.MarginBounds.Top, (int)(GetPageSize(page).Width * 100 / 72f), (int)(GetPageSize(page).Height * 100 / 72f))
                            : e.MarginBounds;
                        e.Graphics.DrawImage(image, target);
                    }
                    page++;
                    e.HasMorePages = page < PageCount;
                };
                document.Print();
            }
        }

        public void Dispose()
        {
            if (reader != null)
            {
                reader.Close();
                reader = null;
            }
        }
    }
}

namespace O2S.Components.PDFRender4NET.Printing
{
    public enum PageScaling
    {
        FitToPrintableArea,
        PageToPrintableArea,
        PrintSize
    }

    public class PDFPrintSettings
    {
        public PDFPrintSettings(PrinterSettings printerSettings)
        {
            PrinterSettings = printerSettings;
            PageScaling = PageScaling.FitToPrintableArea;
        }

        public PrinterSettings PrinterSettings { get; private set; }
        public PageScaling PageScaling { get; set; }
    }
}
