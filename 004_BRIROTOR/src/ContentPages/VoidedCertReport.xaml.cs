/*
 * Lists voided certificates for a date range and prints that list. Changing either date picker
 * calls PopulateGrid, which fetches the certificates for the current inspection company from the
 * service and binds them to PaymentGrid. The print button turns the grid's first page into a
 * Telerik RadDocument table, adds a header with the print date and page count, and writes it to a
 * PDF in the user's Personal folder. It then prints that PDF with PDFRender4NET to a printer
 * picked in a popup and deletes the file. Grouped grids become nested group header rows, with
 * indent cells in front of each row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Telerik.Windows.Controls;
using Telerik.Windows.Documents.Layout;
using System.IO;
using Telerik.Windows.Documents.Model;
using POCO_Entities;
using O2S.Components.PDFRender4NET.Printing;
using O2S.Components.PDFRender4NET;
using System.Drawing.Printing;
using Telerik.Windows.Documents;
using Telerik.Windows.Data;
using Telerik.Windows.Documents.FormatProviders;
using Telerik.Windows.Documents.FormatProviders.Pdf;

namespace BRIROTOR.ContentPages
{
    public partial class VoidedCertReport
    {
        /// <summary>
        /// Emptied on every PopulateGrid and trimmed by two entries after a print; it is never
        /// bound to the grid.
        /// </summary>
        private List<PaymentHistoryData> ps = new List<PaymentHistoryData>();

        /// <summary>
        /// The selector defaults below are set after InitializeComponent, so the pickers exist when
        /// they are assigned.
        /// </summary>
        public VoidedCertReport()
        {
            InitializeComponent();

            // A TimeSpan built from 300000000 ticks of 100 ns is 30 seconds, so the default range
            // runs from 30 seconds ago to now.
            StartDateSelector.SelectedDate = DateTime.Now.Subtract(new TimeSpan(300000000));
            EndDateSelector.SelectedDate = DateTime.Now;
            DateTime dtSelectedStart = StartDateSelector.SelectedDate.Value;
            DateTime dtSelectedEnd = EndDateSelector.SelectedDate.Value;


        }

        private void StartDateSelector_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // A cleared start date falls back to now. A missing end date falls back
            // to now.
            DateTime selectedDateStart = StartDateSelector.SelectedDate ?? DateTime.Now;

            // The start date is whatever the start picker holds; this handler only supplies a
            // fallback for the other picker.
            DateTime selectedDateEnd;
            if (EndDateSelector.SelectedDate == null)
            {
                selectedDateEnd = DateTime.Now;
            }
            else
            {
                selectedDateEnd = EndDateSelector.SelectedDate.Value;
            }
            PopulateGrid(selectedDateStart, selectedDateEnd);
        }

        /// <summary>
        /// Mirrors the start handler: a cleared picker on either side falls back to now before the
        /// grid is reloaded.
        /// </summary>
        private void EndDateSelector_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            DateTime selectedDateEnd = EndDateSelector.SelectedDate ?? DateTime.Now;
            DateTime selectedDateStart;
            if (StartDateSelector.SelectedDate == null)
            {
                selectedDateStart = DateTime.Now;
            }
            else
            {
                selectedDateStart = StartDateSelector.SelectedDate.Value;
            }


            PopulateGrid(selectedDateStart, selectedDateEnd);
        }

        decimal totalAmount = 0.0m;
        /// <summary>
        /// Reloads the grid from the service for the given range. Each record without a loaded
        /// CertificateTypeServiceType costs one extra service call by id, so a range of 50 such
        /// records makes 51 calls.
        /// </summary>
        public void PopulateGrid(DateTime startdate, DateTime enddate)
        {
            try
            {
                // Equal bounds would make an empty window, so the end moves one day on. For
                // example, 3 May 10:00 to 3 May 10:00 becomes 3 May 10:00 to 4 May 10:00.
                if (startdate == enddate)
                    enddate = enddate.AddDays(1);
                List<POCO_Entities.Inspection> reports = App.WCFClient.getAllVoidedCertificatesByDateRange(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, startdate, enddate, App.myGlobals.session.ActiveSessionId);
                foreach(POCO_Entities.Inspection record in reports)
                {
                    if (record.CertificateTypeServiceType == null)
                        record.CertificateTypeServiceType = App.WCFClient.getCertificateTypeServiceType(record.CertificateTypeServiceTypeId, App.myGlobals.session.ActiveSessionId);
                }
                ps.Clear();
                // Binding happens only after every record's service type is filled, so the grid
                // never shows a half-loaded row set.
                PaymentGrid.ItemsSource = reports;
                PaymentGrid.Rebind();
            }
            catch
            {
                // Any exception from the fetch, the per-record lookups or the binding ends here
                // and shows this alert. The grid then keeps its previous contents.
                DialogParameters p = new DialogParameters();
                p.Content = "Network connection was lost -- Could Not Get Payment Information.";
                p.Owner = App.myGlobals.BRIROTORMainWindow;
                p.DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                RadWindow.Alert(p);
            }
        }

        /// <summary>
        /// Setting MaxHeight and MinHeight to the same value pins the grid to the shared content
        /// height less 97.
        /// </summary>
        private void GridHeightHack(object sender, System.Windows.RoutedEventArgs e)
        {
            PaymentGrid.MaxHeight = App.myGlobals.contentHeight - 97;
            PaymentGrid.MinHeight = App.myGlobals.contentHeight - 97;
        }

        ///////////////////////////////PDF Exporting///////////////////////////////
        private void PrintBtn_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // The grid is turned into a table and laid out in paged mode before the header is
            // attached. The later UpdateAllFields call then gives the page-number field in the
            // header its result text.
            RadDocument document = this.CreateDocument(this.PaymentGrid);
            document.LayoutMode = DocumentLayoutMode.Paged;
            document.Measure(RadDocument.MAX_DOCUMENT_SIZE);
            document.Arrange(new RectangleF(PointF.Empty, document.DesiredSize));

            document.Sections.First().Headers.Default = GetHeaderDocument();


            document.UpdateAllFields(FieldDisplayMode.Result);
            PdfFormatProvider provider = new PdfFormatProvider();

            // The file name ends with the day of the month, so a print on the 7th writes
            // PaymentHistory7.pdf in the Personal folder. Any existing file of that name is
            // overwritten. This export runs outside the try below, so a failure here is not caught
            // by it.
            using (Stream output = File.Open(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\PaymentHistory" + DateTime.Now.Day + ".pdf", FileMode.Create))
            {
                provider.Export(document, output);
            }

            try
            {
                // The PDF is reopened by the same computed path for printing.
                PDFFile pdfDoc = PDFFile.Open(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\PaymentHistory" + DateTime.Now.Day + ".pdf");
                pdfDoc.SerialNumber = "YOUR-PDFRENDER4NET-SERIAL-NUMBER";
                System.Drawing.Printing.PrinterSettings settings = new System.Drawing.Printing.PrinterSettings();
                printerSelectPopup printerSelect = new printerSelectPopup();
                printerSelect.Owner = App.myGlobals.BRIROTORMainWindow;
                printerSelect.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                printerSelect.ShowDialog();
                // A blank name from the popup leaves PrinterSettings on its default printer.
                if (!string.IsNullOrWhiteSpace(printerSelect.PrinterName))
                {
                    settings.PrinterName = printerSelect.PrinterName;
                }

                PDFPrintSettings st = new PDFPrintSettings(settings);

                //Prints pdf to the selected printer, or the default printer if none was chosen.
                pdfDoc.Print(st);
                // The PDF is disposed before File.Delete so that the file is released first.
                pdfDoc.Dispose();
                File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\PaymentHistory" + DateTime.Now.Day + ".pdf");

                // Two trailing entries are removed from both ps and the grid's items, then the
                // grid is rebound. Any exception in this block, including these removals, is
                // swallowed without a message.
                ps.RemoveAt(ps.Count - 1);
                PaymentGrid.Items.RemoveAt(PaymentGrid.Items.Count - 1);
                ps.RemoveAt(ps.Count - 1);
                PaymentGrid.Items.RemoveAt(PaymentGrid.Items.Count - 1);
                PaymentGrid.Rebind();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Builds the page header as its own small RadDocument: one centered 10-point paragraph
        /// holding the print date, followed by a page-number field.
        /// </summary>
        private Header GetHeaderDocument()
        {
            Header header = new Header();
            RadDocument identityDocument = new RadDocument();
            Section identitySection = new Section();
            Paragraph identityParagraph = new Paragraph();
            identityParagraph.FontSize = 10;
            identityParagraph.TextAlignment = RadTextAlignment.Center;
            identitySection.Blocks.Add(identityParagraph);
            identityDocument.Sections.Add(identitySection);
            Span identitySpan = new Span();
            identitySpan.FontSize = 10;
            identitySpan.Text = "Report Printed on " + DateTime.Now.ToShortDateString() + " ";
            identityParagraph.Inlines.Add(identitySpan);
            // Layout has to run before GetAssociatedLayoutBoxes can return boxes for the span; the
            // caret is then placed by layout box.
            identityDocument.MeasureAndArrangeInDefaultSize();
            InlineLayoutBox lineLayoutBox = identityParagraph.Inlines.First.GetAssociatedLayoutBoxes().Last() as InlineLayoutBox;
            // The caret goes to offset 0 of the span's last layout box, and InsertField puts the
            // page-number field at that caret.
            identityDocument.CaretPosition.MoveToInline(lineLayoutBox, 0);
            identityDocument.InsertField(new PagesNumberField(), FieldDisplayMode.Result);

            header.Body = identityDocument;

            return header;
        }

        /// <summary>
        /// Builds the report body. Bound columns are ordered by DisplayIndex, and one table follows
        /// a title paragraph with the company name and the picked date range. Rows come from the
        /// grid's current items, grouped or flat.
        /// </summary>
        private RadDocument CreateDocument(RadGridView grid)
        {
            List<GridViewBoundColumnBase> visibleColumns = grid.Columns.OfType<GridViewBoundColumnBase>().OrderBy(c => c.DisplayIndex).ToList();
            Telerik.Windows.Documents.Model.Table table = new Telerik.Windows.Documents.Model.Table();
            RadDocument document = new RadDocument();
            Section section = new Section();
            Section firstSection = new Section();
            Section secondSection = new Section();


            // All sections created after this setting get 50-unit margins on every side.
            document.SectionDefaultPageMargin = new Padding(50, 50, 50, 50);


            Paragraph paragraph = new Telerik.Windows.Documents.Model.Paragraph();
            Paragraph headerParagraph = new Telerik.Windows.Documents.Model.Paragraph();
            Paragraph headerParagraph2 = new Telerik.Windows.Documents.Model.Paragraph();
            Paragraph headerParagraph3 = new Telerik.Windows.Documents.Model.Paragraph();
            Paragraph headerParagraph4 = new Telerik.Windows.Documents.Model.Paragraph();

            paragraph.TextAlignment = RadTextAlignment.Center;
            headerParagraph.TextAlignment = RadTextAlignment.Left;
            headerParagraph3.TextAlignment = RadTextAlignment.Center;
            headerParagraph4.TextAlignment = RadTextAlignment.Center;
            paragraph.FontSize = 9;
            headerParagraph2.FontSize = 12;
            headerParagraph3.FontSize = 9;
            headerParagraph4.FontSize = 12;


            // Block order sets the printed order: an empty centered paragraph, the title
            // paragraph, another empty paragraph, then the table added below.
            section.Blocks.Add(paragraph);
            section.Blocks.Add(headerParagraph);
            section.Blocks.Add(headerParagraph2);

            Span headerSpan3 = new Span();
            // An empty picker prints as a blank date.
            headerSpan3.Text = App.myGlobals.currentCompanyConfig.Name + Environment.NewLine + "Voided Certificates for: " + string.Format("{0:d}", StartDateSelector.SelectedDate) + " to " + string.Format("{0:d}", EndDateSelector.SelectedDate); 
            headerParagraph.Inlines.Add(headerSpan3);

            Span span2 = new Span();

            section.Blocks.Add(table);
            document.Sections.Add(section);

            // Header cells get a Double border, and AddCellValue relies on that to bold the text
            // and rename known column keys.
            if (grid.ShowColumnHeaders)
            {
                TableRow headerRow = new TableRow();
                // In a grouped grid, each row starts with an indent cell 20 units wide per group
                // descriptor, so two descriptors give a 40-unit cell. This keeps header columns
                // aligned with data rows.
                if (grid.GroupDescriptors.Count() > 0)
                {
                    TableCell cell = new TableCell();
                    cell.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    cell.Borders = new TableCellBorders(0f, 0f, 0f, 0f, BorderStyle.Single, default(System.Windows.Media.Color));
                    headerRow.Cells.Add(cell);
                }

                for (int i = 0; i < visibleColumns.Count(); i++)
                {
                    TableCell cell = new TableCell();
                    cell.Borders = new TableCellBorders(0f, 0f, 0f, 0f, BorderStyle.Double, default(System.Windows.Media.Color));

                    // Only the grid with this exact name prints its header captions. Every other
                    // grid prints each column's UniqueName, which AddCellValue may then rename.
                    if (grid.Name != "EndOfMonthServicePointGridVeltalin")
                        this.AddCellValue(cell, visibleColumns[i].UniqueName, 0);
                    else
                        this.AddCellValue(cell, visibleColumns[i].Header.ToString(), 0);


                    // Width tweaks are chosen by the column's header caption, and unmatched
                    // captions keep their on-screen ActualWidth. For example, a Customer column
                    // 120 wide prints 200 wide, and PT.# at 60 prints 50.
                    if (visibleColumns[i].Header.ToString() == "Qty.")
                    {
                        cell.PreferredWidth = new TableWidthUnit(75);
                    }
                    else if (visibleColumns[i].Header.ToString() == "Fee Description")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)visibleColumns[i].ActualWidth + 45);
                    }
                    else if (visibleColumns[i].Header.ToString() == "Customer")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)visibleColumns[i].ActualWidth + 80);
                    }
                    else if (visibleColumns[i].Header.ToString() == "Cert.#")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)visibleColumns[i].ActualWidth + 20);
                    }
                    else if (visibleColumns[i].Header.ToString() == "PT.#")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)visibleColumns[i].ActualWidth - 10);
                    }
                    else if (visibleColumns[i].Header.ToString() == "Grain")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)visibleColumns[i].ActualWidth + 5);
                    }
                    else if (visibleColumns[i].Header.ToString() == "Identification")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)visibleColumns[i].ActualWidth + 70);
                    }
                    else
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)visibleColumns[i].ActualWidth);
                    }

                    // Runs after the caption checks, so in that named grid the ServicePoint column
                    // always ends up 150 wide.
                    if (grid.Name == "EndOfMonthServicePointGridVeltalin" && visibleColumns[i].Header.ToString() == "ServicePoint")
                    {
                        cell.PreferredWidth = new TableWidthUnit(150);
                    }

                    headerRow.Cells.Add(cell);
                }

                table.Rows.Add(headerRow);
            }

            // The grid with this name is read from its current items as they stand. Every other
            // grid is first moved to page 0 and rebound.
            if (grid.Name == "reportSummaryGrid")
            {
                if (grid.Items.Groups != null)
                {
                    for (int i = 0; i < grid.Items.Groups.Count(); i++)
                    {
                        this.AddGroupRow(table, grid.Items.Groups[i] as QueryableCollectionViewGroup, visibleColumns, grid);
                    }
                }
                else
                {
                    this.AddDataRows(table, grid.Items, visibleColumns, grid);
                }
            }
            else
            {
                // This loop runs only for i = 0, so only the first page of items reaches the
                // document.
                for (int i = 0; i < 1; i++)
                {

                    grid.Items.MoveToPage(i);
                    grid.Rebind();

                    // A non-null Groups collection sends each top-level group through AddGroupRow,
                    // which recurses. Otherwise the items become plain rows.
                    if (grid.Items.Groups != null)
                    {
                        for (int j = 0; j < grid.Items.Groups.Count(); j++)
                        {
                            this.AddGroupRow(table, grid.Items.Groups[j] as QueryableCollectionViewGroup, visibleColumns, grid);
                        }
                    }
                    else
                    {
                        this.AddDataRows(table, grid.Items, visibleColumns, grid);
                    }
                }
            }
            return document;
        }

        /// <summary>
        /// Writes one table row per item. Each cell gets its value from GetValueForItem, and null
        /// values print as an empty string.
        /// </summary>
        private void AddDataRows(Telerik.Windows.Documents.Model.Table table, System.Collections.IList items, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            for (int i = 0; i < items.Count; i++)
            {
                var dataRow = new TableRow();

                if (grid.GroupDescriptors.Count() > 0)
                {
                    TableCell cell = new TableCell();
                    cell.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    cell.Borders = new TableCellBorders(0f, 0f, 0f, 0f, BorderStyle.Single, default(System.Windows.Media.Color));
                    dataRow.Cells.Add(cell);
                }

                for (int j = 0; j < columns.Count(); j++)
                {
                    TableCell cell = new TableCell();
                    object value = columns[j].GetValueForItem(items[i]);
                    // The position passed to AddCellValue counts cells already in the row,
                    // including any indent cell. In an ungrouped grid the fifth column gets 4; in
                    // a grouped grid the first column gets 1, not 0.
                    int cellCount = dataRow.Cells.Count;
                    this.AddCellValue(cell, value != null ? value.ToString() : string.Empty, cellCount);
                    cell.Borders = new TableCellBorders(0f, 0f, 0f, 0f, BorderStyle.Single, default(System.Windows.Media.Color));
                    // Data cells use the plain ActualWidth without the header's per-caption
                    // tweaks.
                    cell.PreferredWidth = new TableWidthUnit((float)columns[j].ActualWidth);
                    dataRow.Cells.Add(cell);
                }

                table.Rows.Add(dataRow);
            }
        }


        /// <summary>
        /// Writes one header row per group and then recurses into subgroups, or writes the group's
        /// items once no subgroups remain.
        /// </summary>
        private void AddGroupRow(Telerik.Windows.Documents.Model.Table table, QueryableCollectionViewGroup group, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            var groupHeaderRow = new TableRow();
            int groupLevel = GetGroupLevel(group);

            // Only nested groups get an indent cell, 20 units per ancestor level.
            if (groupLevel > 0)
            {
                TableCell cell = new TableCell();
                cell.PreferredWidth = new TableWidthUnit(groupLevel * 20);
                cell.Borders = new TableCellBorders(0f, 0f, 0f, 0f, BorderStyle.Single, default(System.Windows.Media.Color));
                groupHeaderRow.Cells.Add(cell);
            }

            TableCell groupHeaderCell = new TableCell();
            groupHeaderCell.Borders = new TableCellBorders(0f, 0f, 0f, 0f, BorderStyle.Single, default(System.Windows.Media.Color));
            // The header cell spans every data column, plus the descriptor indent column, minus
            // any indent cell already in the row. With 3 columns and one descriptor, a top-level
            // group spans 4 and a level-1 group spans 3 beside its indent cell.
            groupHeaderCell.ColumnSpan = columns.Count() + (grid.GroupDescriptors.Count() > 0 ? 1 : 0) - (groupLevel > 0 ? 1 : 0);
            // The group key and each aggregate's formatted value are added to the same cell, one
            // paragraph each.
            this.AddCellValue(groupHeaderCell, group.Key != null ? group.Key.ToString() : string.Empty, 0); ;

            foreach (var aggregateResult in group.AggregateResults)
            {
                this.AddCellValue(groupHeaderCell, aggregateResult.FormattedValue != null ? aggregateResult.FormattedValue.ToString() : string.Empty, 0);
            }

            groupHeaderRow.Cells.Add(groupHeaderCell);
            table.Rows.Add(groupHeaderRow);

            if (@group.HasSubgroups)
            {
                for (int i = 0; i < group.Subgroups.Count(); i++)
                {
                    this.AddGroupRow(table, group.Subgroups[i] as QueryableCollectionViewGroup, columns, grid);
                }
            }
            else
            {
                this.AddDataRows(table, group.Items, columns, grid);
            }
        }

        /// <summary>
        /// Adds one 10-point paragraph holding the value to the cell. Some text is rewritten by
        /// position and border style first.
        /// </summary>
        private void AddCellValue(TableCell cell, string value, int count)
        {
            Paragraph paragraph = new Paragraph();
            paragraph.FontSize = 10;
            cell.Blocks.Add(paragraph);

            Span span = new Span();
            span.FontSize = 10;
            span.Text = value;

            // Only at position 0 are these two exact strings blanked.
            if (count == 0)//first column, used to remove hidden num outout from first column.
            {
                if (span.Text == "999999999" || span.Text == "999999998")
                {
                    span.Text = "";
                }
            }
            // Position 4 is the fifth cell in the row, counting any indent cell; there a value of
            // exactly $0.00 prints blank.
            if (count == 4 && span.Text == "$0.00")//fee amount column
            {
                span.Text = "";
            }
            // Header cells have their Double border set before this call, so they match here. Data
            // cells get their borders only after this call.
            if (cell.Borders.All.Style.Equals(BorderStyle.Double))
            {
                if (span.Text == "CertNum")
                {
                    span.Text = "Cert. #";
                }
                if (span.Text == "TaxSales")
                {
                    span.Text = "Taxable Sales";
                }
                if (span.Text == "CertNumber")
                {
                    span.Text = "Cert    Number";
                }
                if (span.Text == "grainType")
                {
                    span.Text = "Grain  Type";
                }
                if (span.Text == "feeAmount")
                {
                    span.Text = "Fee    Amount";
                }
                span.FontWeight = System.Windows.FontWeights.Bold;
            }
            // If adding the span throws, the error is swallowed and the cell keeps an empty
            // paragraph.
            try
            {
                paragraph.Inlines.Add(span);
            }
            catch { }
        }

        /// <summary>
        /// Counts ancestors through ParentGroup, so a top-level group is 0 and its child is 1.
        /// </summary>
        private int GetGroupLevel(Telerik.Windows.Data.IGroup group)
        {
            int groupLevel = 0;
            IGroup parentGroup = group.ParentGroup;
            while (parentGroup != null)
            {
                groupLevel++;
                parentGroup = parentGroup.ParentGroup;
            }
            return groupLevel;
        }

    }

}
