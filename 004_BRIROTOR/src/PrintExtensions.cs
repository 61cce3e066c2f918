using System;
using System.Printing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Shapes;
using Telerik.Windows.Controls;

namespace BRIROTOR
{
    /// <summary>
    /// Prints a grid as it is shown on screen through WPF printing. The grid is scaled down to fit
    /// the number of pages wide that the zoom names and cut into as many pages as it needs.
    /// </summary>
    public static class PrintExtensions
    {
        /// <summary>
        /// How many pages wide the printout may be; the value is the page count.
        /// </summary>
        public enum ZoomType
        {
            TwoWide = 2
        }

        // Half an inch of margin on every side, in device independent units (1/96 inch).
        private const double PageMargin = 48;

        public static void Print(this RadGridView grid, bool showDialog, PageOrientation orientation, ZoomType zoom)
        {
            PrintDialog printDialog = new PrintDialog();
            printDialog.PrintTicket.PageOrientation = orientation;
            if (showDialog && printDialog.ShowDialog() != true)
            {
                return;
            }

            double paperWidth = printDialog.PrintableAreaWidth;
            double paperHeight = printDialog.PrintableAreaHeight;
            // The printable area follows the paper; the orientation decides which side is longer.
            if ((orientation == PageOrientation.Landscape && paperWidth < paperHeight) ||
                (orientation == PageOrientation.Portrait && paperWidth > paperHeight))
            {
                double swap = paperWidth;
                paperWidth = paperHeight;
                paperHeight = swap;
            }
            double areaWidth = paperWidth - 2 * PageMargin;
            double areaHeight = paperHeight - 2 * PageMargin;

            grid.UpdateLayout();
            double gridWidth = grid.ActualWidth;
            double gridHeight = grid.ActualHeight;
            if (gridWidth <= 0 || gridHeight <= 0 || areaWidth <= 0 || areaHeight <= 0)
            {
                return;
            }

            // Shrink only: a grid narrower than the pages allowed is printed at its own size.
            double scale = Math.Min(1.0, ((int)zoom * areaWidth) / gridWidth);
            int pagesWide = (int)Math.Ceiling(gridWidth * scale / areaWidth);
            int pagesTall = (int)Math.Ceiling(gridHeight * scale / areaHeight);

            FixedDocument document = new FixedDocument();
            document.DocumentPaginator.PageSize = new Size(paperWidth, paperHeight);
            for (int row = 0; row < pagesTall; row++)
            {
                for (int column = 0; column < pagesWide; column++)
                {
                    // The part of the grid, in its own units, that falls on this page.
                    double left = column * areaWidth / scale;
                    double top = row * areaHeight / scale;
                    double width = Math.Min(areaWidth / scale, gridWidth - left);
                    double height = Math.Min(areaHeight / scale, gridHeight - top);

                    VisualBrush brush = new VisualBrush(grid);
                    brush.ViewboxUnits = BrushMappingMode.Absolute;
                    brush.Viewbox = new Rect(left, top, width, height);
                    brush.Stretch = Stretch.Fill;

                    Rectangle part = new Rectangle();
                    part.Width = width * scale;
                    part.Height = height * scale;
                    part.Fill = brush;

                    FixedPage page = new FixedPage();
                    page.Width = paperWidth;
                    page.Height = paperHeight;
                    FixedPage.SetLeft(part, PageMargin);
                    FixedPage.SetTop(part, PageMargin);
                    page.Children.Add(part);

                    PageContent content = new PageContent();
                    ((System.Windows.Markup.IAddChild)content).AddChild(page);
                    document.Pages.Add(content);
                }
            }

            string title = string.IsNullOrEmpty(grid.Name) ? "Grid" : grid.Name;
            printDialog.PrintDocument(document.DocumentPaginator, title);
        }
    }
}
