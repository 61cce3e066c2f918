// Stand-in for Telerik.Windows.Documents.FormatProviders.Pdf (Telerik UI for WPF): writes a RadDocument as PDF,
// rendered with iTextSharp (the PDF library the program's PDFCreation part uses).
using System;
using System.IO;
using System.Linq;
using System.Windows;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Telerik.Windows.Documents.Layout;
using Model = Telerik.Windows.Documents.Model;

namespace Telerik.Windows.Documents.FormatProviders.Pdf
{
    /// <summary>
    /// Writes the document's sections (paragraphs and tables) page after page, with each section's
    /// default header and footer on every page and page-dependent fields worked out per page.
    /// Sizes are in device-independent pixels (1/96 inch) and become points (1/72 inch).
    /// </summary>
    public class PdfFormatProvider
    {
        private const float PointsPerPixel = 72f / 96f;

        public void Export(Model.RadDocument document, Stream output)
        {
            Padding margin = document.SectionDefaultPageMargin;
            var pageSize = new iTextSharp.text.Rectangle(Model.RadDocument.PageSize.Width * PointsPerPixel, Model.RadDocument.PageSize.Height * PointsPerPixel);
            Model.Section first = document.Sections.First;
            // Only the first section's default header and footer are used, and they are drawn on
            // every page of every section. The library gives each section's pages that section's
            // own headers and footers.
            Model.Header header = first != null ? first.Headers.Default : null;
            Model.Footer footer = first != null ? first.Footers.Default : null;

            float top = margin.Top * PointsPerPixel + HeightOf(header);
            float bottom = margin.Bottom * PointsPerPixel + HeightOf(footer);
            var pdf = new Document(pageSize, margin.Left * PointsPerPixel, margin.Right * PointsPerPixel, top, bottom);
            var stream = new NonClosingStream(output);
            PdfWriter writer = PdfWriter.GetInstance(pdf, stream);
            writer.PageEvent = new HeaderFooterWriter(document, header, footer);
            pdf.Open();
            document.CurrentPageNumber = 1;
            bool wroteAny = false;
            foreach (Model.Section section in document.Sections)
            {
                if (wroteAny) pdf.NewPage();
                foreach (Model.Block block in section.Blocks)
                {
                    IElement element = ToElement(block, pdf.PageSize.Width - pdf.LeftMargin - pdf.RightMargin);
                    if (element != null)
                    {
                        document.CurrentPageNumber = writer.PageNumber;
                        pdf.Add(element);
                        wroteAny = true;
                    }
                }
            }
            if (!wroteAny) pdf.Add(new Chunk(" "));
            pdf.Close();
            document.CurrentPageNumber = 0;
        }

        private static float HeightOf(Model.HeaderFooterBase part)
        {
            if (part == null || part.Body == null) return 0;
            float height = 0;
            foreach (Model.Paragraph paragraph in part.Body.AllParagraphs())
            {
                height += (float)(LargestFont(paragraph) * 1.2 + paragraph.SpacingBefore + paragraph.SpacingAfter) * PointsPerPixel;
            }
            return height;
        }

        private static double LargestFont(Model.Paragraph paragraph)
        {
            double size = paragraph.FontSize;
            foreach (Model.Inline inline in paragraph.Inlines)
            {
                if (inline.OwnFontSize.HasValue) size = Math.Max(size, inline.OwnFontSize.Value);
            }
            return size;
        }

        internal static IElement ToElement(Model.Block block, float availableWidth)
        {
            var paragraph = block as Model.Paragraph;
            if (paragraph != null) return ToParagraph(paragraph);
            var table = block as Model.Table;
            if (table != null) return ToTable(table, availableWidth);
            return null;
        }

        internal static iTextSharp.text.Paragraph ToParagraph(Model.Paragraph paragraph)
        {
            var result = new iTextSharp.text.Paragraph
            {
                Alignment = Align(paragraph.TextAlignment),
                SpacingBefore = (float)paragraph.SpacingBefore * PointsPerPixel,
                SpacingAfter = (float)paragraph.SpacingAfter * PointsPerPixel,
                IndentationRight = (float)paragraph.RightIndent * PointsPerPixel
            };
            float leading = 0;
            foreach (Model.Inline inline in paragraph.Inlines)
            {
                float size = (float)(inline.OwnFontSize ?? paragraph.FontSize) * PointsPerPixel;
                int style = inline.OwnFontWeight.ToOpenTypeWeight() >= FontWeights.SemiBold.ToOpenTypeWeight() ? iTextSharp.text.Font.BOLD : iTextSharp.text.Font.NORMAL;
                // Every inline is written in Helvetica, whatever font it has in the document. The
                // library's PDF export uses the document's own fonts.
                result.Add(new Chunk(inline.DisplayText, FontFactory.GetFont(FontFactory.HELVETICA, size, style)));
                leading = Math.Max(leading, size * 1.2f);
            }
            result.Leading = leading > 0 ? leading : (float)paragraph.FontSize * PointsPerPixel * 1.2f;
            if (paragraph.Inlines.Count == 0) result.Add(new Chunk(" ", FontFactory.GetFont(FontFactory.HELVETICA, (float)paragraph.FontSize * PointsPerPixel)));
            return result;
        }

        private static PdfPTable ToTable(Model.Table table, float availableWidth)
        {
            int columns = table.Rows.Count == 0 ? 1 : Math.Max(1, table.Rows.Max(r => r.Cells.Sum(c => Math.Max(1, c.ColumnSpan))));
            // Column widths come from the first row that gives every column its own cell.
            var widths = Enumerable.Repeat(1f, columns).ToArray();
            Model.TableRow model = table.Rows.FirstOrDefault(r => r.Cells.Count == columns);
            if (model != null)
            {
                for (int i = 0; i < columns; i++)
                {
                    Model.TableWidthUnit unit = model.Cells[i].PreferredWidth;
                    widths[i] = unit != null && unit.Value > 0 ? unit.Value : 1f;
                }
            }
            var result = new PdfPTable(widths) { HeaderRows = 0, SplitLate = false };
            float total = widths.Sum() * PointsPerPixel;
            if (total < availableWidth)
            {
                result.TotalWidth = total;
                result.LockedWidth = true;
                result.HorizontalAlignment = Element.ALIGN_LEFT;
            }
            else
            {
                result.WidthPercentage = 100;
            }
            foreach (Model.TableRow row in table.Rows)
            {
                int used = 0;
                foreach (Model.TableCell cell in row.Cells)
                {
                    var pdfCell = new PdfPCell
                    {
                        Colspan = Math.Max(1, cell.ColumnSpan),
                        PaddingLeft = table.CellPadding.Left * PointsPerPixel,
                        PaddingTop = table.CellPadding.Top * PointsPerPixel,
                        PaddingRight = table.CellPadding.Right * PointsPerPixel,
                        PaddingBottom = table.CellPadding.Bottom * PointsPerPixel + 1,
                        BorderWidthLeft = BorderWidth(cell.Borders.Left),
                        BorderWidthTop = BorderWidth(cell.Borders.Top),
                        BorderWidthRight = BorderWidth(cell.Borders.Right),
                        BorderWidthBottom = BorderWidth(cell.Borders.Bottom)
                    };
                    foreach (Model.Block block in cell.Blocks)
                    {
                        IElement element = ToElement(block, availableWidth);
                        if (element != null) pdfCell.AddElement(element);
                    }
                    result.AddCell(pdfCell);
                    used += pdfCell.Colspan;
                }
                if (used < columns)
                {
                    result.AddCell(new PdfPCell { Colspan = columns - used, Border = iTextSharp.text.Rectangle.NO_BORDER });
                }
            }
            return result;
        }

        private static float BorderWidth(Model.Border border)
        {
            if (border == null || border.Style == Model.BorderStyle.None) return 0;
            // A double border is drawn as one solid line of twice the thickness, and a dotted
            // border as a solid line. The library draws a double border as two lines and a dotted
            // border as dots.
            return border.Thickness * PointsPerPixel * (border.Style == Model.BorderStyle.Double ? 2 : 1);
        }

        private static int Align(RadTextAlignment alignment)
        {
            switch (alignment)
            {
                case RadTextAlignment.Center: return Element.ALIGN_CENTER;
                case RadTextAlignment.Right: return Element.ALIGN_RIGHT;
                default: return Element.ALIGN_LEFT;
            }
        }

        /// <summary>Writes the header above and the footer below the page's margins, with that page's number.</summary>
        private class HeaderFooterWriter : PdfPageEventHelper
        {
            private readonly Model.RadDocument document;
            private readonly Model.Header header;
            private readonly Model.Footer footer;

            public HeaderFooterWriter(Model.RadDocument document, Model.Header header, Model.Footer footer)
            {
                this.document = document;
                this.header = header;
                this.footer = footer;
            }

            public override void OnEndPage(PdfWriter writer, Document pdf)
            {
                Padding margin = document.SectionDefaultPageMargin;
                float left = pdf.LeftMargin;
                float right = pdf.PageSize.Width - pdf.RightMargin;
                if (header != null && header.Body != null)
                {
                    float top = pdf.PageSize.Height - margin.Top * PointsPerPixel;
                    Write(writer, header.Body, left, pdf.PageSize.Height - pdf.TopMargin, right, top);
                }
                if (footer != null && footer.Body != null)
                {
                    Write(writer, footer.Body, left, margin.Bottom * PointsPerPixel, right, pdf.BottomMargin);
                }
            }

            private static void Write(PdfWriter writer, Model.RadDocument part, float llx, float lly, float urx, float ury)
            {
                part.CurrentPageNumber = writer.PageNumber;
                var column = new ColumnText(writer.DirectContent);
                column.SetSimpleColumn(llx, lly, urx, ury);
                foreach (Model.Paragraph paragraph in part.AllParagraphs())
                {
                    column.AddElement(ToParagraph(paragraph));
                }
                column.Go();
                part.CurrentPageNumber = 0;
            }
        }

        /// <summary>Keeps the caller's stream open when the PDF writer closes.</summary>
        private class NonClosingStream : Stream
        {
            private readonly Stream inner;

            public NonClosingStream(Stream inner)
            {
                this.inner = inner;
            }

            public override bool CanRead { get { return inner.CanRead; } }
            public override bool CanSeek { get { return inner.CanSeek; } }
            public override bool CanWrite { get { return inner.CanWrite; } }
            public override long Length { get { return inner.Length; } }
            public override long Position { get { return inner.Position; } set { inner.Position = value; } }
            public override void Flush() { inner.Flush(); }
            public override int Read(byte[] buffer, int offset, int count) { return inner.Read(buffer, offset, count); }
            public override long Seek(long offset, SeekOrigin origin) { return inner.Seek(offset, origin); }
            public override void SetLength(long value) { inner.SetLength(value); }
            public override void Write(byte[] buffer, int offset, int count) { inner.Write(buffer, offset, count); }

            protected override void Dispose(bool disposing)
            {
                inner.Flush();
            }
        }
    }
}
