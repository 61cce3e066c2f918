/*
 * Shows the current inspection company's payments for a date range in a Telerik grid and prints
 * that grid. PopulateGrid fetches payments through the WCF client, matches each one to a customer
 * in the global customer list, and refills the shared list ps and the running totalAmount that the
 * grid binds to. PrintBtn_Click adds a blank row and a total row with sentinel customer numbers,
 * then builds a RadDocument from the grid through CreateDocument, AddGroupRow, AddDataRows and
 * AddCellValue. It adds a header from GetHeaderDocument, exports the document to a PDF in the
 * user's Personal folder, prints it, deletes it and removes the two added rows. The date pickers'
 * change handlers re-run PopulateGrid with the new range.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using BRIROTOR;
using System.ComponentModel;
using Telerik.Windows.Data;
using POCO_Entities;
using Telerik.Windows.Documents.Model;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using Telerik.Windows.Documents.Layout;
using System.IO;
using O2S.Components.PDFRender4NET.Printing;
using O2S.Components.PDFRender4NET;
using System.Windows.Media;
using Telerik.Windows.Controls;
using System.Drawing.Printing;
using Telerik.Windows.Controls.GridView;
using PrinterSettings = System.Drawing.Printing.PrinterSettings;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// Page that lists the customer payments for a date range and prints them.
    /// </summary>
    public partial class PaymentHistory : System.Windows.Controls.Page
    {
        #region Variable Declaration

        /// <summary>
        /// Rows bound to PaymentGrid. PopulateGrid rebuilds the list, and PrintBtn_Click adds two
        /// rows to it while printing.
        /// </summary>
        private List<PaymentHistoryData> ps = new List<PaymentHistoryData>();
        /// <summary>
        /// Sum of the amounts of the payments that PopulateGrid matched to a customer. It is reset
        /// on each load and is the value of the printed total row.
        /// </summary>
        private decimal totalAmount = 0;
        #endregion

        #region Constructors & Initialization

        public PaymentHistory()
        {
            this.InitializeComponent();

            #region Sets the initial starting and ending dates

            // The first range runs from 30 seconds before now up to now, so the first load asks
            // only for payments in that short window.
            TimeSpan thirtySeconds = new TimeSpan(0, 0, 30);

            //The start date is set to just before the present time
            StartDateSelector.SelectedDate = ((DateTime.Now).Subtract(thirtySeconds));

            //The end date should be automatically set to the peresent date
            EndDateSelector.SelectedDate = DateTime.Now;

            // Both pickers were set just above, so reading .Value cannot fail here.
            PopulateGrid((StartDateSelector.SelectedDate).Value, (EndDateSelector.SelectedDate).Value);
            #endregion
        }

        #endregion

        #region Methods

        #region Event Handlers
        /// <summary>
        /// If the start date selector's date chagne we are going to if ther is an 
        /// end date and call populate grid with the new info-rmation
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void StartDateSelector_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!StartDateSelector.SelectedDate.HasValue)
            {
                return;
            }
            // A cleared end picker falls back to the current time as the end of the range.
            PopulateGrid((StartDateSelector.SelectedDate).Value, (EndDateSelector.SelectedDate.HasValue ? EndDateSelector.SelectedDate.Value : DateTime.Now));
        }
        /// <summary>
        /// If the end date selector's date chagne we are going to if ther is an 
        /// start date and call populate grid with the new info-rmation
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void EndDateSelector_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!EndDateSelector.SelectedDate.HasValue)
            {
                return;
            }
            // A cleared start picker falls back to the current time as the start, even if the
            // chosen end is earlier.
            PopulateGrid((StartDateSelector.SelectedDate.HasValue ? StartDateSelector.SelectedDate.Value : DateTime.Now), (EndDateSelector.SelectedDate).Value);
        }
        #endregion

        /// <summary>
        /// Loads the payments of the date range and fills the grid with them.
        /// </summary>
        /// <param name="startdate"></param>
        /// <param name="enddate"></param>
        public void PopulateGrid(DateTime startdate, DateTime enddate)
        {
            try
            {


                List<Payment> payments = null;

                // The request is scoped by company id and session id. If the call throws, or
                // returns null so the foreach throws, the catch shows the network alert. Because
                // the clear comes after the call, a failed call keeps the earlier rows and total.
                payments = App.WCFClient.getAllPaymentsbyCompanyandDateRange(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, startdate, enddate, App.myGlobals.session.ActiveSessionId);
                ps.Clear();
                totalAmount = 0;
                foreach (Payment p in payments)
                {
                    PaymentHistoryData paymentHistData = new PaymentHistoryData();
                    paymentHistData.payment = p;
                    // This is a linear search of the customer list for each payment, and the first
                    // matching customer wins because of the break. A payment whose CustomerId
                    // matches no customer gets no row and adds nothing to totalAmount.
                    foreach (CustomerConfig custconfig in App.myGlobals.customerList)
                    {
                        if (p != null && custconfig != null && custconfig.Customer != null)
                        {
                            if (p.CustomerId == custconfig.Customer.CustomerId)
                            {
                                paymentHistData.custConfig = custconfig;
                                // A customer with no Number gets 0, so that row sorts ahead of all
                                // positive customer numbers.
                                paymentHistData.CustNumber = (custconfig.Number.HasValue ? custconfig.Number.GetValueOrDefault() : 0);
                                // The matched customer is also attached to the Payment object that
                                // the row holds in its payment field.
                                p.Customer = custconfig.Customer;
                                paymentHistData.Name = custconfig.Name;
                                paymentHistData.Date = p.Date;
                                paymentHistData.Check = p.CheckNumber;
                                // A null Amount is shown as 0 and adds 0 to the total below.
                                paymentHistData.Amount = (p.Amount.HasValue ? p.Amount.GetValueOrDefault() : 0);

                                ps.Add(paymentHistData);

                                // GetValueOrDefault adds the same value the row shows, so the
                                // printed total equals the sum of the Amount column.
                                totalAmount += p.Amount.GetValueOrDefault();
                                break;
                            }
                        }

                    }
                }

                // OrderBy is stable, so payments with the same customer number keep the order in
                // which the service returned them.
                PaymentGrid.ItemsSource = ps.OrderBy(x=>x.CustNumber);
                PaymentGrid.Rebind();
            }
            catch
            {

                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Network connection was lost -- Could Not Get Payment Information.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,


                });
            }
        }


        /// <summary>
        /// Hack to get the row height on the grid.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void GridHeightHack(object sender, RoutedEventArgs e)
        {
            // Setting MaxHeight and MinHeight to the same value fixes the grid height at
            // contentHeight - 97. For example, a contentHeight of 700 gives 603.
            this.PaymentGrid.MaxHeight = App.myGlobals.contentHeight - 124 + 27;
            this.PaymentGrid.MinHeight = App.myGlobals.contentHeight - 124 + 27;
        }

        private void PrintBtn_Click(object sender, RoutedEventArgs e)
        {
            // Spacer row. Its CustNumber of 999999998 sorts after any lower customer number.
            // AddCellValue blanks that number in the first printed cell and blanks an amount
            // rendered as "$0.00" in the fifth cell.
            PaymentHistoryData data = new PaymentHistoryData();
            data.Name = "";
            data.Date = null;
            data.Check = "";
            data.Amount = 0;
            data.CustNumber = 999999998;

            ps.Add(data);



            // Total row. The 999999999 sorts it after the spacer, the Check column carries the
            // "Total:" label, and Amount carries the accumulated totalAmount.
            PaymentHistoryData lastRow = new PaymentHistoryData();
            lastRow.Name = "";
            lastRow.Date = null;
            lastRow.Check = "Total:";
            lastRow.Amount = totalAmount;
            lastRow.CustNumber = 999999999;
            ps.Add(lastRow);
            // Rebinding puts the two extra rows into the grid's Items before CreateDocument reads
            // them.
            PaymentGrid.ItemsSource = ps.OrderBy(x => x.CustNumber);
            PaymentGrid.Rebind();

            RadDocument doc = this.CreateDocument(this.PaymentGrid);
            // Paged layout is measured and arranged before the header is attached. UpdateAllFields
            // with Result makes the page-number field in the header show its value.
            doc.LayoutMode = DocumentLayoutMode.Paged;
            doc.Measure(RadDocument.MAX_DOCUMENT_SIZE);
            doc.Arrange((new RectangleF(PointF.Empty, doc.DesiredSize)));
            doc.Sections.First.Headers.Default = GetHeaderDocument();
            doc.UpdateAllFields(FieldDisplayMode.Result);
            PdfFormatProvider provider = new PdfFormatProvider();

            // The file name ends in the day of the month, for example "PaymentHistory7.pdf" on the
            // 7th, and FileMode.Create overwrites an existing file. The same path expression is
            // rebuilt to open and to delete the file below, so all three must stay in step.
            using (Stream output = File.Open(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\PaymentHistory" + (DateTime.Now).Day + ".pdf", FileMode.Create))
            {
                // The export sits outside the try below, so an export failure is not swallowed by
                // its catch.
                provider.Export(doc, output);
            }


            try
            {

                PDFFile file = PDFFile.Open(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\PaymentHistory" + (DateTime.Now).Day + ".pdf");
                file.SerialNumber = "YOUR-PDFRENDER4NET-SERIAL";

                //configure printing settings

                PrinterSettings settings = new PrinterSettings();

                // ShowDialog blocks until the popup closes. A blank or whitespace PrinterName
                // leaves the new PrinterSettings on the system default printer.
                printerSelectPopup PrinterSelect = new printerSelectPopup();
                PrinterSelect.Owner = App.myGlobals.BRIROTORMainWindow;
                PrinterSelect.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                PrinterSelect.ShowDialog();

                if (!string.IsNullOrWhiteSpace(PrinterSelect.PrinterName))
                {
                    settings.PrinterName = PrinterSelect.PrinterName;
                }



                PDFPrintSettings printSettings = new PDFPrintSettings(settings);

                file.Print(printSettings);
                file.Dispose();
                File.Delete(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\PaymentHistory" + (DateTime.Now).Day + ".pdf");

                // ps still has the spacer and total rows as its last two entries in insertion
                // order, and in the sorted grid view they are the last two items, so each pair of
                // removals drops them. If anything in the try throws, the empty catch skips these
                // removals and the extra rows stay until the next PopulateGrid.
                ps.RemoveAt(ps.Count-1);
                PaymentGrid.Items.RemoveAt(PaymentGrid.Items.Count-1);
                ps.RemoveAt(ps.Count-1);
                PaymentGrid.Items.RemoveAt(PaymentGrid.Items.Count-1);
                PaymentGrid.Rebind();
            }
            catch
            {

            }
        }

        /// <summary>
        /// Builds the page header as a separate RadDocument with one right-aligned 10pt paragraph.
        /// The paragraph holds "Report Printed on " with today's short date, plus a page-count
        /// field.
        /// </summary>
        private Header GetHeaderDocument()
        {
            Header header = new Header();
            RadDocument rd = new RadDocument();
            Section sec = new Section();


            Paragraph headerParagraph = new Paragraph();
            headerParagraph.FontSize = 10;
            headerParagraph.TextAlignment = RadTextAlignment.Right;
            sec.Blocks.Add(headerParagraph);
            rd.Sections.Add(sec);

            Span reportText = new Span();
            reportText.FontSize = 10;
            reportText.Text = "Report Printed on " + System.DateTime.Now.ToShortDateString() + " ";
            headerParagraph.Inlines.Add(reportText);
            // The document must be measured and arranged before the span has layout boxes. The
            // caret is then placed on the span's last layout box so InsertField has a position to
            // write the PagesNumberField.
            rd.MeasureAndArrangeInDefaultSize();
            var inlineLayoutBox = headerParagraph.Inlines.First.GetAssociatedLayoutBoxes().Last() as InlineLayoutBox;

            rd.CaretPosition.MoveToInline(inlineLayoutBox, 0);
            rd.InsertField(new PagesNumberField(), FieldDisplayMode.Result);


            header.Body = rd;
            return header;
        }
        /// <summary>
        /// Converts the grid into a one-section RadDocument with 50-unit margins. The section holds
        /// an empty right-aligned 9pt paragraph, a centered title with the company name and the
        /// picker range, an empty 12pt paragraph, and then a table of the grid's bound columns in
        /// display order.
        /// </summary>
        RadDocument CreateDocument(RadGridView grid)
        {
            List<GridViewBoundColumnBase> columns = grid.Columns
                .OfType<GridViewBoundColumnBase>()
                .OrderBy(c => c.DisplayIndex)
                .ToList();


            Table table = new Table();

            RadDocument document = new RadDocument();
            Section section = new Section();
            document.SectionDefaultPageMargin = new Padding(50,50,50,50);
            Paragraph gradePara = new Paragraph();
            Paragraph customerPara = new Paragraph();
            Paragraph datePara = new Paragraph();

            gradePara.TextAlignment = RadTextAlignment.Right;
            customerPara.TextAlignment = RadTextAlignment.Center;

            gradePara.FontSize = 9;
            datePara.FontSize = 12;

            section.Blocks.Add(gradePara);
            section.Blocks.Add(customerPara);
            section.Blocks.Add(datePara);

            Span customerSpan = new Span();
            // A cleared picker prints an empty date in the title.
            customerSpan.Text= App.myGlobals.currentCompanyConfig.Name + System.Environment.NewLine + "Payment History for: " + (StartDateSelector.SelectedDate.HasValue ? StartDateSelector.SelectedDate.Value.ToShortDateString() : "") + " to " + (EndDateSelector.SelectedDate.HasValue ? EndDateSelector.SelectedDate.Value.ToShortDateString() : "");

            customerPara.Inlines.Add(customerSpan);

            section.Blocks.Add(table);
            document.Sections.Add(section);

            // Header cells get Dotted borders. AddCellValue uses that style to recognise header
            // cells, make them bold and rename known field names. Data and group cells use Single
            // borders.
            if (grid.ShowColumnHeaders)
            {
                TableRow headerRow = new TableRow();

                // When the grid is grouped, a blank leading cell 20 wide per group descriptor
                // keeps the header aligned with the indent cell of each data row. For example, two
                // descriptors give a width of 40.
                if (grid.GroupDescriptors.Count() > 0)
                {
                    TableCell indentCell = new TableCell();
                    indentCell.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    indentCell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
                    headerRow.Cells.Add(indentCell);
                }

                for (int i = 0; i < columns.Count(); i++)
                {
                    TableCell cell = new TableCell();
                    cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Dotted, new Color());

                    // The label is the column's UniqueName, which AddCellValue may rename. For the
                    // grid named "EndOfMonthServicePointGridVeltalin" the Header text is used
                    // instead.
                    if (grid.Name != "EndOfMonthServicePointGridVeltalin")
                    {
                        this.AddCellValue(cell, columns[i].UniqueName, 0);
                    }
                    else
                    {
                        this.AddCellValue(cell, columns[i].Header.ToString(), 0);
                    }

                    // Widths start from the on-screen column width and are adjusted by header
                    // text. For example, a 120-wide "Customer" column gets 200, while "Qty." is
                    // fixed at 75 whatever its screen width.
                    string headerText = columns[i].Header.ToString();
                    if (headerText == "Qty.")
                    {
                        cell.PreferredWidth = new TableWidthUnit(75);
                    }
                    else if (headerText == "Fee Description")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 45);
                    }
                    else if (headerText == "Customer")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 80);
                    }
                    else if (headerText == "Cert.#")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 20);
                    }
                    else if (headerText == "PT.#")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth - 10);
                    }
                    else if (headerText == "Grain")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 5);
                    }
                    else if (headerText == "Identification")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 70);
                    }
                    else
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth);
                    }

                    if (grid.Name == "EndOfMonthServicePointGridVeltalin" && headerText == "ServicePoint")
                    {
                        cell.PreferredWidth = new TableWidthUnit(150);
                    }

                    // The fifth bound column's header is right-aligned to match the data cells
                    // that AddCellValue right-aligns at position 4.
                    if (i == 4)
                    {
                        cell.TextAlignment = RadTextAlignment.Right;
                    }

                    headerRow.Cells.Add(cell);
                }

                table.Rows.Add(headerRow);
            }

            // "reportSummaryGrid" is read as it stands. Other grids are moved to page 0 and
            // rebound first, and the loop runs exactly once. Either way, grouped items go through
            // AddGroupRow and ungrouped ones through AddDataRows.
            if (grid.Name == "reportSummaryGrid")
            {
                if (grid.Items.Groups != null)
                {
                    for (int i = 0; i < grid.Items.Groups.Count(); i++)
                    {
                        this.AddGroupRow(table, grid.Items.Groups[i] as QueryableCollectionViewGroup, columns, grid);
                    }
                }
                else
                {
                    this.AddDataRows(table, grid.Items, columns, grid);
                }
            }
            else
            {
                for (int page = 0; page < 1; page++)
                {
                    grid.Items.MoveToPage(page);
                    grid.Rebind();
                    if (grid.Items.Groups != null)
                    {
                        for (int i = 0; i < grid.Items.Groups.Count(); i++)
                        {
                            this.AddGroupRow(table, grid.Items.Groups[i] as QueryableCollectionViewGroup, columns, grid);
                        }
                    }
                    else
                    {
                        this.AddDataRows(table, grid.Items, columns, grid);
                    }
                }
            }

            return document;
        }


        /// <summary>
        /// Writes one table row per item, with a leading indent cell when the grid is grouped. Each
        /// cell's text comes from the column's GetValueForItem, with null becoming an empty string.
        /// </summary>
        void AddDataRows(Table table, System.Collections.IList items, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            for (int i = 0; i < items.Count; i++)
            {
                TableRow row = new TableRow();



                if (grid.GroupDescriptors.Count() > 0)
                {
                    TableCell groupCell = new TableCell();
                    groupCell.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    groupCell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
                    row.Cells.Add(groupCell);
                }

                for (int j = 0; j < columns.Count(); j++)
                {
                    TableCell cell = new TableCell();
                    var value = columns[j].GetValueForItem(items[i]);
                    // count is the cell's position including any indent cell, so AddCellValue's
                    // rules follow print position rather than column index. With one group
                    // descriptor, the fourth bound column lands at position 4.
                    int count = row.Cells.Count;
                    this.AddCellValue(cell, value != null ? value.ToString() : string.Empty, count);
                    cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
                    cell.PreferredWidth = new TableWidthUnit((float)columns[j].ActualWidth);
                    row.Cells.Add(cell);
                }

                table.Rows.Add(row);
            }
        }

        /// <summary>
        /// Writes one row for the group, then recurses into subgroups or, for a leaf group, writes
        /// its items. Nested groups get an indent cell 20 wide per level, and the group cell spans
        /// the rest of the row.
        /// </summary>
        void AddGroupRow(Table table, QueryableCollectionViewGroup group, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            TableRow row = new TableRow();

            int level = this.GetGroupLevel(group);

            if (level > 0)
            {
                TableCell indetationCell = new TableCell();
                indetationCell.PreferredWidth = new TableWidthUnit(level * 20);
                indetationCell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
                row.Cells.Add(indetationCell);
            }

            TableCell cell = new TableCell();
            cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
            // Example: with 5 columns, one group descriptor and a top-level group, the span is 5 +
            // 1 - 0 = 6. A level-1 group has an indent cell and spans 5.
            cell.ColumnSpan = columns.Count() + (grid.GroupDescriptors.Count() > 0 ? 1 : 0) - (level > 0 ? 1 : 0);

            // Each AddCellValue call adds a new paragraph, so the key and each aggregate's
            // formatted value appear as stacked lines in the one spanning cell.
            this.AddCellValue(cell, group.Key != null ? group.Key.ToString() : string.Empty, 0);

            foreach (AggregateResult aggregate in group.AggregateResults)
            {
                this.AddCellValue(cell, aggregate.FormattedValue != null ? aggregate.FormattedValue.ToString() : string.Empty, 0);
            }

            row.Cells.Add(cell);
            table.Rows.Add(row);

            if (group.HasSubgroups)
            {
                for (int j = 0; j < group.Subgroups.Count(); j++)
                {
                    this.AddGroupRow(table, group.Subgroups[j] as QueryableCollectionViewGroup, columns, grid);
                }
            }
            else
            {
                // AddDataRows already writes every item of the group, so it is called once.
                this.AddDataRows(table, group.Items, columns, grid);
            }
        }

        /// <summary>
        /// Adds one 10pt paragraph holding value to the cell. count is the cell's position in its
        /// row: position 0 blanks the two sentinel customer numbers, and position 4 is
        /// right-aligned with "$0.00" shown as empty.
        /// </summary>
        void AddCellValue(TableCell cell, string value, int count)
        {
            Paragraph p = new Paragraph();
            p.FontSize = 10;
            if (count == 4)
            {
                p.TextAlignment = RadTextAlignment.Right;
            }
            cell.Blocks.Add(p);
            Span span = new Span();
            span.FontSize = 10;
            span.Text = value;

            if (count == 0)
            {
                if (span.Text == "999999999" || span.Text == "999999998")
                {
                    span.Text = "";
                }
            }
            if (count == 4 && span.Text == "$0.00")
            {
                span.Text = "";
            }
            // Only header cells have Dotted borders. For them, known field names are replaced with
            // spaced labels and the text is made bold.
            if (cell.Borders.All.Style == BorderStyle.Dotted)
            {
                if (span.Text == "CustomerNumber")
                {
                    span.Text = "Customer   Number";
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
                span.FontWeight = FontWeights.Bold;
            }


            // An exception from adding the span is ignored, which leaves an empty paragraph in the
            // cell.
            try
            {
                p.Inlines.Add(span);
            }
            catch
            {

            }
        }

        /// <summary>
        /// Counts parent links up to the root. A top-level group returns 0, its subgroups return 1,
        /// and so on.
        /// </summary>
        int GetGroupLevel(IGroup group)
        {
            int level = 0;
            IGroup temp = group.ParentGroup;

            while (temp != null)
            {
                level++;
                temp = temp.ParentGroup;
            }

            return level;
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            this.SetMaxHeightsOfGrid();
        }

        private void Page_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        /// <summary>
        /// This is the method that handles resizeing the contents of the data grid when this page
        /// is resized.
        /// </summary>
        private void SetMaxHeightsOfGrid()
        {
            // The grid may grow to the content frame's height minus the header bar, the date
            // selector panel and a 20-unit gap. For example, 800 - 60 - 40 - 20 = 680.
            double totalHeight = App.myGlobals.BRIROTORMainWindow.ContentFrame.ActualHeight;
            double heightOfHeaderBar = HeaderBar.ActualHeight;
            double heightOfDateSelectorPanel = DateSelectorPanel.ActualHeight;
            double heightMinusHeaderbarAndDateSelectorPanelHeight = totalHeight - heightOfHeaderBar - heightOfDateSelectorPanel - 20;

            this.PaymentGrid.MaxHeight = heightMinusHeaderbarAndDateSelectorPanelHeight;

        }

        #endregion
    }
}
