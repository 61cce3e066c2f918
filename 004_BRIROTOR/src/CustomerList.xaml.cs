/*
 * Searches the customer list held in the app globals, shows the matches in a Telerik grid, and
 * opens a double-clicked customer after loading its configuration through the WCF client. It also
 * writes the matches to a CSV file. It can build a table document from the grid by walking its
 * groups recursively, save it as a PDF and send that PDF to a printer picked in a popup. A
 * separate handler writes the grid rows to a CSV file and prints that file line by line with
 * System.Drawing printing. For that last path, Button_Print must open fileToPrint and set
 * printFont before printing starts, because doc_PrintPage reads both on every page. Several
 * handlers set the grid's page size to the total item count for the duration of the work and
 * restore the saved size afterwards.
 */
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using POCO_Entities;
using Telerik.Windows.Controls;
using System;
using System.Linq;
using Telerik.Windows.Controls.GridView;
using System.Windows.Media;
using System.Windows.Xps.Serialization;
using System.Printing;
using System.IO;
using Microsoft.Win32;
using System.Text;
using System.Windows.Xps;
using System.Windows.Input;
using Telerik.Windows.Documents.Model;
using Telerik.Windows.Documents.Layout;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using Telerik.Windows.Documents.FormatProviders;
using Telerik.Windows.Data;
using O2S.Components.PDFView4NET;
using O2S.Components.PDFRender4NET;
using O2S.Components.PDFRender4NET.Printing;
using Fdd = System.Windows.Documents;
using System.Windows.Xps.Packaging;
using WCFCommon;
using Nini.Config;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for CustomerList.xaml
    /// </summary>
    public partial class CustomerList : System.Windows.Controls.Page
    {
        /// <summary>
        /// Path of the CSV written most recently, either the one chosen in the export dialog or the
        /// generated one in Button_Print; Button_Print reopens this path for printing.
        /// </summary>
        public string filename;
        /// <summary>
        /// Opened in Button_Print just before printing and read by doc_PrintPage. Its read position
        /// carries over between PrintPage calls, so each page continues where the previous one
        /// stopped.
        /// </summary>
        private StreamReader fileToPrint;
        /// <summary>
        /// Set in Button_Print before printing starts; doc_PrintPage uses its height both to work
        /// out how many lines fit on a page and to space them.
        /// </summary>
        private System.Drawing.Font printFont;

        public CustomerList()
        {
            InitializeComponent();
            // Puts the cursor in the search box so the user can type a query as soon as the page
            // opens.
            SearchCustomersTextBox.Focus();
        }

        private void CustomerList_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            App.myGlobals.logger.LogDebug("CustomerSearch.xaml.cs: CustomerList_MouseDoubleClick()");
            // OriginalSource is usually a child element inside a row, such as a text block.
            // Walking up to the enclosing GridViewRow finds the clicked row; clicks on headers or
            // empty space find no row and do nothing.
            UIElement elem = e.OriginalSource as UIElement;
            if (elem != null)
            {
                GridViewRow row = elem.ParentOfType<GridViewRow>();
                if (row != null)
                {
                    // A row without a bound item has no customer to open, so the click is only
                    // logged.
                    if (row.Item == null)
                    {
                        App.myGlobals.logger.LogDebug("CustomerSearch.xaml.cs: CustomerList_MouseDoubleClick(): row.Item is null"); 
                        return;                 
                    }
                    // The cast relies on the grid being bound to CustomerSimpleDisplay objects, as
                    // set by SearchCustomersButton_Click.
                    CustomerSimpleDisplay item = (CustomerSimpleDisplay)row.Item;
                    try
                    {
                        // Fetches a fresh configuration for the row's CustId using the active
                        // session and stores it in the shared global, which the Customers page
                        // then receives.
                        App.myGlobals.currentCustomerConfig = App.WCFClient.getCustomerConfig(item.CustId, App.myGlobals.session.ActiveSessionId);
                    }
                    catch
                    {
                        // Any exception from the call is reported as a lost connection, and the
                        // user is sent to the home page instead of the customer page.
                        RadWindow.Alert(new DialogParameters
                        {
                            Content = "Network connection was lost -- Could Not Get Customer Information.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                        });
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Uri(@"/ContentPages/Home.xaml", UriKind.Relative));                        
                        return;
                    }
                    // Reached only after the fetch succeeded, so the Customers page always gets
                    // the configuration just loaded.
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Customers(App.myGlobals.currentCustomerConfig));
                }
            }
        }

        private void AddCustomerButton_Click(object sender, RoutedEventArgs e)
        {
            // A new empty configuration makes the Customers page start blank, ready for entering a
            // new customer.
            CustomerConfig currentCustomerConfig = new CustomerConfig();
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Customers(currentCustomerConfig));
        }

        private void SearchCustomersButton_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.logger.LogDebug("CustomerSearch.xaml.cs: SearchCustomersButton_Click()");
            List<CustomerSimpleDisplay> csd_list;
            try
            {
                csd_list = new List<CustomerSimpleDisplay>();
                List<CustomerConfig> customerList = App.myGlobals.customerList;
                // A customer matches when the search text appears in its number (as a string), or
                // appears case-insensitively in its name or its non-null location. Obsolete
                // customers and those without a loaded Customer record are excluded. For example,
                // "12" matches number 4123 and name "Route 12". Empty search text matches every
                // remaining customer, because Contains("") is true.
                IOrderedEnumerable<CustomerConfig> orderedCustomerList = customerList.Where(c => (c.Number.ToString().Contains(SearchCustomersTextBox.Text)
                    || c.Name.ToUpper().Contains(SearchCustomersTextBox.Text.ToUpper())
                    || (c.Location != null && c.Location.ToUpper().Contains(SearchCustomersTextBox.Text.ToUpper())))
                    && c.BoolObsolete == false && c.Customer != null)
                    .ToList().OrderBy(x => x.Name);
                foreach (CustomerConfig customerConfig in orderedCustomerList)
                {
                    CustomerSimpleDisplay csd = new CustomerSimpleDisplay();
                    csd.CustId = customerConfig.CustomerConfigId;
                    csd.Address = customerConfig.FullAddress.Address;
                    csd.Number = customerConfig.Number;
                    csd.Name = customerConfig.Name;
                    csd.Location = customerConfig.Location;

                    // The phone is cleaned and, when it is all digits, formatted as a North
                    // American number.
                    if (customerConfig.Customer.Phone != null)
                    {
                        string pn = customerConfig.Customer.Phone;
                        double newTelephoneNumber;
                        // The cleaned text parses as a number only when nothing but digits (and at
                        // most one dot) survives. Text that still holds letters fails and is shown
                        // in its cleaned form.
                        if (double.TryParse(RemoveSpecialCharacters(pn), out newTelephoneNumber))
                        {
                            string pn2 = RemoveSpecialCharacters(pn);
                            // With more than ten characters, only the first one is dropped. For
                            // example, "1-555-123-4567" cleans to "15551234567" (11 digits),
                            // becomes "5551234567" and is formatted as "(555) 123-4567".
                            if (pn2.Length > 10)
                            {
                                pn2 = pn2.Substring(1, pn2.Length - 1);
                            }
                            // The # placeholders fill from the right, so a seven-digit number such
                            // as 5551234 leaves the area code empty.
                            csd.Phone = String.Format("{0:(###) ###-####}", double.Parse(pn2));
                        }
                        else
                        {
                            csd.Phone = RemoveSpecialCharacters(pn);
                        }
                    }
                    else
                    {
                        // A missing phone is shown as an empty cell rather than null.
                        csd.Phone = "";
                    }

                    csd_list.Add(csd);
                }
                // Each search replaces the grid's whole item source with the new list.
                custRadGridView.ItemsSource = csd_list;
                
            }
            catch (Exception ex)
            {
                // Any failure while filtering or building rows is logged and shown in an alert;
                // the grid keeps whatever it showed before.
                App.myGlobals.logger.LogDebug("ERROR: Unable to connect to WCF service.", ex);
                RadWindow.Alert(new DialogParameters
                {
                    Content = "ERROR: Unable to Search Customers. ",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                });
            }
        }

        private void Button_Export(object sender, RoutedEventArgs e)
        {
            // Configure save file dialog box
            var dlg = new SaveFileDialog();
            // The default name carries the current month, day and year.
            dlg.FileName = "CustomerList_" + DateTime.Now.ToString("MM-dd-yyyy"); // Default file name
            dlg.DefaultExt = ".csv"; // Default file extension

            // Show save file dialog box
            Nullable<bool> result = dlg.ShowDialog();
            // Cancelling returns before the grid's page size is touched, so nothing needs
            // restoring.
            if (result == true)
            {
                // Save document
                FileInfo f = new FileInfo(dlg.FileName);
                filename = dlg.FileName;
            }
            else
            {
                return;
            }
            // The current page size is saved here and restored at the end of the method. The try
            // blocks below catch every error, so the restore is always reached.
            int pageSize = custRadGridView.Items.PageSize;
            custRadGridView.Items.PageSize = custRadGridView.Items.TotalItemCount;
            try
            {
                List<CustomerConfig> customerList2 = App.myGlobals.customerList;
                // Same filter as the search, except that customers without a loaded Customer
                // record are kept here; their record is loaded below.
                IOrderedEnumerable<CustomerConfig> orderedCustomerList = customerList2.Where(c => (c.Number.ToString().Contains(SearchCustomersTextBox.Text)
                    || c.Name.ToUpper().Contains(SearchCustomersTextBox.Text.ToUpper())
                    || (c.Location != null && c.Location.ToUpper().Contains(SearchCustomersTextBox.Text.ToUpper())))
                    && c.BoolObsolete == false)
                    .ToList().OrderBy(x => x.Name);
                // The header has nine columns, matching the nine quoted fields written for each
                // customer.
                string text = "Number,Customer,Address Line 1,Address Line 2,City,State,Zip Code,Fax Number,Telephone" + Environment.NewLine;
                foreach (CustomerConfig customerConfig in orderedCustomerList)
                {
                    if (customerConfig != null)
                    {
                        // Loads the missing customer record through the WCF client and stores it
                        // on the configuration. If it is still null afterwards, the customer is
                        // left out of the file.
                        if (customerConfig.Customer == null)
                            customerConfig.Customer = App.WCFClient.getCustomer(customerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                        if (customerConfig.Customer != null)
                        {
                            // Every field is wrapped in double quotes, so commas inside names or
                            // addresses stay within one field.
                            text = text + "\"" + customerConfig.Number + "\",\"" + customerConfig.Name + "\",\"" + customerConfig.FullAddress.Address + "\",\"" + customerConfig.FullAddress.Address2 + "\",\"" + customerConfig.FullAddress.City + "\",\"" + customerConfig.FullAddress.State + "\",\"" + customerConfig.FullAddress.Zip + "\",\"" + customerConfig.Customer.Fax + "\",\"" + customerConfig.Customer.Phone + "\"" + Environment.NewLine;
                        }
                    }
                }
                try
                {
                    // Writes the whole file in one call, replacing any existing file at the chosen
                    // path.
                    System.IO.File.WriteAllText(@filename, text);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogError("CustomerList - error writing to file " + ex.Message);
                    RadWindow.Alert(new DialogParameters
                    {
                        Content = "Error writing to file: ",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                    });
                }  
            }
            catch (Exception ex)
            {
                // Errors raised before writing, such as a failed WCF lookup, are only logged: no
                // alert is shown and no file is written.
                App.myGlobals.logger.LogError("CustomerList - error writing to file " + ex.Message);
            }  
            custRadGridView.Items.PageSize = pageSize;
        }

        /// <summary>
        /// Keeps digits, every character from 'A' through 'z' (which also includes the punctuation
        /// between the two letter ranges), '.' and '_'. For example, "(555) 123-4567" becomes
        /// "5551234567".
        /// </summary>
        public static string RemoveSpecialCharacters(string str)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char c in str)
            {
               if ((c >= '0' && c <= '9') || (c >= 'A' && c <= 'z' || (c == '.' || c == '_')))
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }     

        /// <summary>
        /// Builds a one-section document containing empty paragraphs around a table. The table gets
        /// an optional header row and then the grid's rows, either flat or grouped through
        /// AddGroupRow.
        /// </summary>
        private RadDocument CreateDocument(RadGridView grid)
        {
            bool isSummary = false;
            // Only bound columns are used, sorted by display position, so the table columns follow
            // the on-screen order.
            var columns = grid.Columns.OfType<GridViewBoundColumnBase>().OrderBy(c => c.DisplayIndex).ToList();
            Telerik.Windows.Documents.Model.Table table = new Telerik.Windows.Documents.Model.Table();
            RadDocument document = new RadDocument();
            Telerik.Windows.Documents.Model.Section section = new Telerik.Windows.Documents.Model.Section();
            Telerik.Windows.Documents.Model.Section section2 = new Telerik.Windows.Documents.Model.Section();
            Telerik.Windows.Documents.Model.Section section3 = new Telerik.Windows.Documents.Model.Section();
            // Every section gets a 50-unit margin on all four sides.
            document.SectionDefaultPageMargin = new Padding(50, 50, 50, 50);

            Telerik.Windows.Documents.Model.Paragraph paragraph = new Telerik.Windows.Documents.Model.Paragraph();
            Telerik.Windows.Documents.Model.Paragraph paragraph2 = new Telerik.Windows.Documents.Model.Paragraph();
            Telerik.Windows.Documents.Model.Paragraph paragraph3 = new Telerik.Windows.Documents.Model.Paragraph();
            Telerik.Windows.Documents.Model.Paragraph paragraph4 = new Telerik.Windows.Documents.Model.Paragraph();
            Telerik.Windows.Documents.Model.Paragraph paragraph5 = new Telerik.Windows.Documents.Model.Paragraph();

            paragraph.TextAlignment = RadTextAlignment.Center;
            paragraph4.TextAlignment = RadTextAlignment.Center;
            paragraph5.TextAlignment = RadTextAlignment.Center;

            paragraph.FontSize = 9;
            paragraph3.FontSize = 12;
            paragraph4.FontSize = 12;
            paragraph5.FontSize = 12;

            section.Blocks.Add(paragraph);
            section.Blocks.Add(paragraph2);
            section.Blocks.Add(paragraph3);
            Telerik.Windows.Documents.Model.Span spanOne = new Telerik.Windows.Documents.Model.Span();
            Telerik.Windows.Documents.Model.Span spanTwo = new Telerik.Windows.Documents.Model.Span();
            // The table sits between the paragraphs, which receive no text in this method.
            section.Blocks.Add(table);
            section.Blocks.Add(paragraph4);
            section.Blocks.Add(paragraph5);
            document.Sections.Add(section);

            if (grid.ShowColumnHeaders)
            {
                TableRow headerRow = new TableRow();
                // When the grid is grouped, an indent cell 20 units wide per group descriptor
                // keeps the header aligned with data rows, which AddDataRows indents the same way.
                if (grid.GroupDescriptors.Count() > 0)
                {

                    TableCell groupIndent = new TableCell();
                    groupIndent.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    groupIndent.Borders = new TableCellBorders(0, 0, 0, 0, Telerik.Windows.Documents.Model.BorderStyle.Single);
                    headerRow.Cells.Add(groupIndent);
                }
                for (int i = 0; i < columns.Count(); i++)
                {
                    TableCell headerCell = new TableCell();
                    // The Double border marks this as a header cell, which makes AddCellValue set
                    // it in bold. It must be assigned before AddCellValue is called.
                    headerCell.Borders = new TableCellBorders(0, 0, 0, 0, Telerik.Windows.Documents.Model.BorderStyle.Double);
                    // The header text is the column's UniqueName, not its display header.
                    AddCellValue(headerCell, columns[i].UniqueName, 0, isSummary);
                    headerCell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth);
                    headerRow.Cells.Add(headerCell);
                }
                table.Rows.Add(headerRow);
            }
            // The grid named reportSummaryGrid is exported from its current items. Any other grid
            // is walked page by page through radDataPager1.
            if (grid.Name == "reportSummaryGrid")
            {
                if (grid.Items.Groups != null)
                {
                    for (int i = 0; i < grid.Items.Groups.Count(); i++)
                    {
                        AddGroupRow(table, grid.Items.Groups[i] as QueryableCollectionViewGroup, columns, grid);
                    }

                }
                else
                {
                    AddDataRows(table, grid.Items, columns, grid);
                }
            }
            else
            {
                // Moves to each pager page, rebinds, and appends that page's rows, so the table
                // covers all pages. The grid is left on the last page afterwards.
                for (int p = 0; p < radDataPager1.PageCount; p++)
                {
                    grid.Items.MoveToPage(p);
                    grid.Rebind();
                    // Groups is null when the grid is not grouped, in which case the items are
                    // written as flat rows.
                    if (grid.Items.Groups != null)
                    {
                        for (int i = 0; i < grid.Items.Groups.Count(); i++)
                        {
                            AddGroupRow(table, grid.Items.Groups[i] as QueryableCollectionViewGroup, columns, grid);
                        }

                    }
                    else
                    {
                        AddDataRows(table, grid.Items, columns, grid);
                    }
                }
            }
            return document;
        }

        /// <summary>
        /// Writes one table row per item, reading each column's value for that item; a null value
        /// becomes an empty cell.
        /// </summary>
        private void AddDataRows(Telerik.Windows.Documents.Model.Table table, System.Collections.IList items, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            bool isSummary = false;
            // As AddCellValue is shown, it does not use the summary flag.
            if (grid.Name == "reportSummaryGrid")
            {
                isSummary = true;
            }
            for (int i = 0; i < items.Count; i++)
            {
                TableRow row = new TableRow();
                // Adds the same grouping indent cell as the header row, so the data cells line up
                // under the headers.
                if (grid.GroupDescriptors.Count() > 0)
                {

                    TableCell groupIndent = new TableCell();
                    groupIndent.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    groupIndent.Borders = new TableCellBorders(0, 0, 0, 0, Telerik.Windows.Documents.Model.BorderStyle.Single);
                    row.Cells.Add(groupIndent);
                }
                for (int j = 0; j < columns.Count(); j++)
                {
                    TableCell cell = new TableCell();
                    object value = columns[j].GetValueForItem(items[i]);
                    // The number of cells already in the row, indent included, is passed to
                    // AddCellValue, which does not use it as shown.
                    int count = row.Cells.Count;
                    AddCellValue(cell, value != null ? value.ToString() : string.Empty, count, isSummary);
                    // The border is set after AddCellValue, so the bold check there never applies
                    // to data cells.
                    cell.Borders = new TableCellBorders(0, 0, 0, 0, Telerik.Windows.Documents.Model.BorderStyle.Single);
                    cell.PreferredWidth = new TableWidthUnit((float)columns[j].ActualWidth);
                    row.Cells.Add(cell);
                }
                table.Rows.Add(row);
            }
        }

        /// <summary>
        /// Adds a header row for the group, then either recurses into its subgroups or writes its
        /// items. Groups therefore appear depth-first, each followed directly by its contents.
        /// </summary>
        private void AddGroupRow(Telerik.Windows.Documents.Model.Table table, QueryableCollectionViewGroup group, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            TableRow groupRow = new TableRow();
            bool isSummary = false;
            if (grid.Name == "reportSummaryGrid")
            {
                isSummary = true;
            }
            // The nesting depth is 0 for a top-level group; deeper groups get an indent cell of 20
            // units per level.
            int level = GetGroupLevel(group);
            if (level > 0)
            {
                TableCell groupLevelIndent = new TableCell();
                groupLevelIndent.PreferredWidth = new TableWidthUnit(level * 20);
                groupLevelIndent.Borders = new TableCellBorders(0, 0, 0, 0, Telerik.Windows.Documents.Model.BorderStyle.Single);

                groupRow.Cells.Add(groupLevelIndent);
            }

            TableCell groupHeaderCell = new TableCell();
            groupHeaderCell.Borders = new TableCellBorders(0, 0, 0, 0, Telerik.Windows.Documents.Model.BorderStyle.Single);
            // The span makes each group row as wide as a data row. For example, with 4 columns and
            // 2 group descriptors a top-level group spans 4 + 1 = 5 cells, and a level-1 group has
            // one indent cell plus a span of 4 + 1 - 1 = 4.
            groupHeaderCell.ColumnSpan = columns.Count() + (grid.GroupDescriptors.Count() > 0 ? 1 : 0) - (level > 0 ? 1 : 0);
            // The group key and then each aggregate value are added as separate paragraphs inside
            // the same header cell.
            AddCellValue(groupHeaderCell, group.Key != null ? group.Key.ToString() : string.Empty, 0, isSummary);
            foreach (AggregateResult item in group.AggregateResults)
            {
                AddCellValue(groupHeaderCell, item.FormattedValue != null ? item.FormattedValue.ToString() : string.Empty, 0, isSummary);
            }

            groupRow.Cells.Add(groupHeaderCell);

            table.Rows.Add(groupRow);

            // Only leaf groups hold data rows; groups with subgroups hold nothing but further
            // group rows.
            if (group.HasSubgroups)
            {
                for (int i = 0; i < group.Subgroups.Count(); i++)
                {
                    AddGroupRow(table, group.Subgroups[i] as QueryableCollectionViewGroup, columns, grid);
                }
            }
            else
            {
                AddDataRows(table, group.Items, columns, grid);
            }
        }

        //Adds the value as a paragraph inside the table cell; cells with a double border (headers) are bold
        private void AddCellValue(TableCell cell, string value, int count, bool isSummary)
        {
            // A new paragraph on each call lets several values stack inside one cell, as group
            // headers do with their aggregates.
            Telerik.Windows.Documents.Model.Paragraph textContainer = new Telerik.Windows.Documents.Model.Paragraph();
            textContainer.FontSize = 8;
            cell.Blocks.Add(textContainer);
            Telerik.Windows.Documents.Model.Span span = new Telerik.Windows.Documents.Model.Span();
            span.FontSize = 8;
            span.Text = value;
            // Checks the border as it stands when this method is called, so only cells given a
            // Double border beforehand come out bold.
            if (cell.Borders.All.Style == Telerik.Windows.Documents.Model.BorderStyle.Double)
            {
                span.FontWeight = FontWeights.Bold;
            }
            // If adding the span throws, the error is swallowed and the cell keeps an empty
            // paragraph.
            try
            {
                textContainer.Inlines.Add(span);
            }
            catch
            {
                ;
            }


        }

        /// <summary>
        /// Counts the ancestors of the group by following ParentGroup until it reaches null.
        /// </summary>
        private int GetGroupLevel(Telerik.Windows.Data.IGroup group)
        {
            int level = 0;
            for (Telerik.Windows.Data.IGroup currentGroup = group.ParentGroup; currentGroup != null; currentGroup = currentGroup.ParentGroup)
            {
                level += 1;
            }
            return level;
        }

        /// <summary>
        /// Saves the generated document as a PDF in the user's Personal folder, asks which printer
        /// to use, prints the PDF through PDFRender4NET and then deletes the file.
        /// </summary>
        private void PrintBtn_Click(object sender, RoutedEventArgs e)
        {
            RadDocument document = this.CreateDocument(custRadGridView);

            //Create PDF document ********************************************************************************
            document.LayoutMode = DocumentLayoutMode.Paged;
            // Measuring and arranging in paged mode gives the document its page layout before the
            // PDF export.
            document.Measure(RadDocument.MAX_DOCUMENT_SIZE);
            document.Arrange(new RectangleF(PointF.Empty, document.DesiredSize));

            PdfFormatProvider pdfFormatProvider = new PdfFormatProvider();

            // The file name uses only the day of the month, for example ReportSummary7.pdf on the
            // 7th. Runs on the same day of the month reuse the same file, and FileMode.Create
            // overwrites it.
            using (Stream output = File.Open(Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\ReportSummary" + DateTime.Now.Day + ".pdf", FileMode.Create))
            {
                pdfFormatProvider.Export(document, output);
            }
            //Create PDF document ********************************************************************************
            try
            {

                O2S.Components.PDFRender4NET.PDFFile file = O2S.Components.PDFRender4NET.PDFFile.Open(Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\ReportSummary" + DateTime.Now.Day + ".pdf");
                file.SerialNumber = "YOUR-PDFRENDER4NET-SERIAL-NUMBER";
                System.Drawing.Printing.PrinterSettings settings = new System.Drawing.Printing.PrinterSettings();

                BRIROTOR.ContentPages.printerSelectPopup printerPopup = new BRIROTOR.ContentPages.printerSelectPopup();
                printerPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                printerPopup.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                printerPopup.ShowDialog();
                // A blank selection keeps the default printer that a new PrinterSettings starts
                // with.
                if (!string.IsNullOrWhiteSpace(printerPopup.PrinterName))
                {
                    settings.PrinterName = printerPopup.PrinterName;
                }

                O2S.Components.PDFRender4NET.Printing.PDFPrintSettings printSettings = new O2S.Components.PDFRender4NET.Printing.PDFPrintSettings(settings);
                printSettings.PageScaling.CompareTo(O2S.Components.PDFRender4NET.Printing.PageScaling.FitToPrintableArea);
                // The file is disposed before it is deleted so that the delete can proceed.
                file.Print(printSettings);
                file.Dispose();
                File.Delete(Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\ReportSummary" + DateTime.Now.Day + ".pdf");
            }
            catch (Exception ex)
            {
                // Any failure while opening, choosing a printer, printing or deleting ends here
                // without a message. A failure before File.Delete leaves the PDF in place.
                ex.ToString();
            }
        }

        /// <summary>
        /// Shows the print dialog first, then writes the grid rows to a CSV file whatever the user
        /// chose, and prints that file only if the dialog was confirmed.
        /// </summary>
        private void Button_Print(object sender, RoutedEventArgs e)
        {

            PrintDialog printDialog = new PrintDialog();
            printDialog.PageRangeSelection = PageRangeSelection.AllPages;
            printDialog.UserPageRangeEnabled = true;
            Nullable<Boolean> print = printDialog.ShowDialog();

            // The page size is widened to the total item count so that the loop below can read
            // every row; the saved size is restored at the end of the method.
            int pageSize = custRadGridView.Items.PageSize;
            custRadGridView.Items.PageSize = custRadGridView.Items.TotalItemCount;

            // The CSV files go to a CSVFiles folder in the user's Personal folder, which is
            // created on first use.
            string csvFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\CSVFiles\\";

            if (!Directory.Exists(csvFolder))
            { Directory.CreateDirectory(csvFolder); }

            // The timestamp runs to the second, so each print run within a different second writes
            // a new file.
            filename = csvFolder + "CustomerList" + DateTime.Now.ToString("MMddyyyyHHmmss") + ".csv";                                               

            string text;
            text = "Number,Name,Location" + Environment.NewLine; 
                            
            // With the page size widened above, the grid holds every item on one page, so this loop sees all rows
            // rather than only the visible page.
            foreach (CustomerSimpleDisplay customerConfig in custRadGridView.Items)
            {
                // Writes three quoted columns per row; the cast relies on the grid holding
                // CustomerSimpleDisplay items.
                text = text + "\"" + customerConfig.Number + "\",\"" + customerConfig.Name + "\",\"" + customerConfig.Location + "\"" + Environment.NewLine;
            }

            try
            {
                System.IO.File.WriteAllText(@filename, text);
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("CustomerList.xaml: Error writing to file " + DateTime.Now + " " + ex.Message);
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Error writing to file.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                });

            }  
            //if the user clicked ok lets print the data
            if (print == true)
            {
                // The reader and font have to be set before Print, because the PrintPage handler
                // reads both.
                fileToPrint = new StreamReader(@filename);
                printFont = new System.Drawing.Font("Arial", 10);
                System.Drawing.Printing.PrintDocument pd = new System.Drawing.Printing.PrintDocument();
                // Copies the choices from the WPF dialog to the System.Drawing print job: the
                // queue's full name as the printer name, and the copy count, defaulting to 1 when
                // none is given.
                pd.PrinterSettings.PrinterName = printDialog.PrintQueue.FullName;
                pd.PrinterSettings.Copies = (short)(printDialog.PrintTicket.CopyCount ?? 1);
                pd.PrintPage += new System.Drawing.Printing.PrintPageEventHandler(this.doc_PrintPage);               
                // Print raises PrintPage again for as long as the handler sets HasMorePages, so
                // the reader is closed only after the last page.
                pd.Print();
                fileToPrint.Close();
            }
             custRadGridView.Items.PageSize = pageSize;

        }

        /// <summary>
        /// Prints as many lines from fileToPrint as fit inside the page margins, starting at the
        /// reader's current position.
        /// </summary>
        private void doc_PrintPage(object sender, System.Drawing.Printing.PrintPageEventArgs ev)
        {
            float linesPerPage = 0;
            float yPos = 0;
            int count = 0;
            float leftMargin = ev.MarginBounds.Left;
            float topMargin = ev.MarginBounds.Top;
            string line = null;

            // Calculate the number of lines per page.
            linesPerPage = ev.MarginBounds.Height / printFont.GetHeight(ev.Graphics);

            // Print each line of the file.
            while (count < linesPerPage)
            {
                line = fileToPrint.ReadLine();
                if (line == null)
                {
                    break;
                }
                // Each line is placed one font height below the previous one, measured from the
                // top margin.
                yPos = topMargin + (count * printFont.GetHeight(ev.Graphics));
                ev.Graphics.DrawString(line, printFont, System.Drawing.Brushes.Black,
                    leftMargin, yPos, new System.Drawing.StringFormat());
                count++;
            }

            // If more lines exist, print another page.
            if (line != null)
                ev.HasMorePages = true;
        }

        /// <summary>
        /// Treats the selected value as a RadComboBoxItem whose content is a number, makes that the
        /// pager's page size, and rebinds the grid. Content that is not a number makes
        /// Convert.ToInt32 throw.
        /// </summary>
        private void RadComboBox_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            if (RadComboBox1.SelectedValue != null)
            {
                int pageSize = System.Convert.ToInt32(((RadComboBoxItem)RadComboBox1.SelectedValue).Content.ToString());
                radDataPager1.PageSize = pageSize;                
                custRadGridView.Rebind();
                // Marking the event handled keeps the selection change from being handled again
                // further up the tree.
                e.Handled = true;
            }
        }

        /// <summary>
        /// Setting the minimum and maximum to the same value fixes the grid's height at the shared
        /// content height minus 101.
        /// </summary>
        private void GridHeightHack (object sender, RoutedEventArgs e)
        {
            custRadGridView.MaxHeight = App.myGlobals.contentHeight - 101;
            custRadGridView.MinHeight = App.myGlobals.contentHeight - 101;
        }

        /// <summary>
        /// Setting the frame's Source sends the user back to the home page.
        /// </summary>
        private void Button_Close(object sender, RoutedEventArgs e)
        {
            // Close
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri(@"/ContentPages/Home.xaml", UriKind.Relative);
        }



    }

    }
