/*
 * Searches the consignee list held in App.myGlobals and shows the matches in a Telerik grid, from
 * which the user can open, add, remove, export or print consignees. A search first wraps each
 * match in dataList with an editable flag, then flattens those into displayList rows, sorts them
 * by name and binds them to the grid. Export and print walk the grid rows and look each one up
 * again in dataList by ConId, so both depend on the lists built by the latest search. Both also
 * widen the grid's page size to the total item count so every row is enumerated, then restore it.
 * Print writes the CSV to disk and then streams it back through the fileToPrint and printFont
 * fields, which doc_PrintPage reads across successive pages.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using POCO_Entities;

using System.IO;
using Microsoft.Win32;
using WCFCommon;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using System.Printing;

using System.Drawing;
using System.Drawing.Printing;



namespace BRIROTOR
{
    public partial class ConsigneeList : Page
    {
        /// <summary>
        /// Path of the last CSV written by export or print; Button_Print reopens this same path for
        /// reading.
        /// </summary>
        public String filename;
        /// <summary>
        /// Shared across doc_PrintPage calls, so each page continues reading where the previous
        /// page stopped; opened before pd.Print and closed after it returns.
        /// </summary>
        private StreamReader fileToPrint;
        private Font printFont;
        /// <summary>
        /// Flattened grid rows, rebuilt on every search.
        /// </summary>
        public List<ConsigneeSimpleDisplay> displayList;
        /// <summary>
        /// Consignees from the latest search with their editable flag; export and print find rows
        /// here by ConId.
        /// </summary>
        private List<ConsigneeMaintenanceData> dataList;
        public ConsigneeList()
        {
            displayList = new List<ConsigneeSimpleDisplay>();
            dataList = new List<ConsigneeMaintenanceData>();
            InitializeComponent();
            // Focus is set after InitializeComponent because the text box only exists once the
            // XAML has loaded.
            SearchConsigneesTextBox.Focus();
        }

        private void ConsigneeList_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            App.myGlobals.logger.LogDebug("ConsigneeSearch.xaml.cs: ConsigneeList_MouseDoubleClick()");
            // OriginalSource is the innermost element clicked, such as a cell's text; walking up
            // to a GridViewRow ignores double-clicks on headers or empty grid space.
            UIElement element = e.OriginalSource as UIElement;
            if (element != null)
            {
                GridViewRow row = element.ParentOfType<GridViewRow>();

                if (row != null)
                {
                    if (row.Item == null)
                    {
                        App.myGlobals.logger.LogDebug("ConsigneeSearch.xaml.cs: ConsigneeList_MouseDoubleClick(): row.Item is null");
                        return;
                    }
                    ConsigneeSimpleDisplay conDisplay = (ConsigneeSimpleDisplay)row.Item;
                    // Grid rows carry only display fields, so the full Consignee is fetched from
                    // the global list by id.
                    Consignee consignee = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == conDisplay.ConId).FirstOrDefault();

                    // A consignee with no InspectionCompanyId is treated as global and read-only;
                    // the search uses the same rule to set isEditable.
                    if (consignee.InspectionCompanyId != null)
                    {
                        // currentConsignee is set before navigating so the editor page and the
                        // globals refer to the same object.
                        App.myGlobals.currentConsignee = consignee;
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Consignees(App.myGlobals.currentConsignee));
                    }
                    else
                    {
                        RadWindow.Alert(new DialogParameters
                        {
                            Content = "This is a global consignee and you do not have privileges to edit it.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner
                        });
                    }
                }
            }
        }

        private void AddConsigneeButton_Click(object sender, RoutedEventArgs e)
        {
            // An empty Consignee sends the editor page into create mode.
            Consignee newConsignee = new Consignee();
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Consignees(newConsignee));
        }
        private void SearchConsigneesButton_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.logger.LogDebug("ConsigneeSearch.xaml.cs: SearchConsigneesButton_Click()");
            try
            {
                
                // Name is matched case-sensitively, while Code and Email are compared upper-cased
                // and so match regardless of case. For example, "abc" matches Code "XABC1" but not
                // Name "ABC Corp". Empty search text matches every consignee with at least one of
                // these fields non-null, because Contains("") is true.
                List<Consignee> consigneeList = App.myGlobals.consigneeList.Where(c => (c.Name != null && c.Name.ToString().Contains(SearchConsigneesTextBox.Text)) || (c.Code != null && c.Code.ToUpper().Contains(SearchConsigneesTextBox.Text.ToUpper())) || (c.Email != null && c.Email.ToUpper().Contains(SearchConsigneesTextBox.Text.ToUpper()))).ToList();

                dataList = new List<ConsigneeMaintenanceData>();
                foreach (Consignee c in consigneeList)
                {
                    ConsigneeMaintenanceData ccs = new ConsigneeMaintenanceData();
                    ccs.consignee = c;

                    // Same rule as the double-click handler: a null InspectionCompanyId marks a
                    // global, non-editable consignee.
                    if (c.InspectionCompanyId == null)
                    {
                        ccs.isEditable = false;
                    }
                    else
                    {
                        ccs.isEditable = true;
                    }

                    dataList.Add(ccs);
                }
                displayList = new List<ConsigneeSimpleDisplay>();

                foreach (var x in dataList)
                {
                    ConsigneeSimpleDisplay csd = new ConsigneeSimpleDisplay();
                    csd.ConId = x.consignee.ConsigneeId;
                    csd.InspectionCompanyId = x.consignee.InspectionCompanyId;
                    csd.Code = x.consignee.Code;
                    csd.Name = x.consignee.Name;
                    // Comma-separated addresses are shown one per line in the grid cell.
                    csd.Email = string.IsNullOrWhiteSpace(x.consignee.Email) ? "" : x.consignee.Email.Replace(",", "\r\n");
   

                    // The fax number comes from the matching entry in consigneeConfigList, not
                    // from the consignee itself.
                    String fax = App.myGlobals.consigneeConfigList.Where(z => z.ConsigneeId == x.consignee.ConsigneeId).FirstOrDefault().ResultsFaxNumber;
                    
                    if (!string.IsNullOrWhiteSpace(fax))
                    {
                        double fnum;
                        // Only values that parse as numbers are reformatted; anything else is
                        // shown as stored.
                        if (double.TryParse(fax, out fnum))
                        {
                            String fnum2 = fax;
                            // Anything longer than ten characters loses only its first character.
                            // For example, "12223334444" becomes "2223334444", which is formatted
                            // as "(222) 333-4444".
                            if (fax.Length > 10)
                            {
                                fnum2 = fnum2.Substring(1, fnum2.Length - 1);
                            }
                            csd.Fax = String.Format("{0:(###) ###-####}", double.Parse(fnum2));
                        }
                        else
                        {
                            csd.Fax = fax;
                        }
                    }

                    csd.PreferredResults = x.consignee.PreferredResults;
                    csd.CertEmail = string.IsNullOrWhiteSpace(x.consignee.CertEmail) ? "" : x.consignee.CertEmail.Replace(",", "\r\n");
                    displayList.Add(csd);
                }

                // The grid receives the rows sorted by Name, not displayList in its built order.
                this.consigneeRadGridView.ItemsSource = displayList.OrderBy(x => x.Name);
            }
            catch (Exception ex)
            {
                // Any exception during the search, including a failed lookup, ends up here with
                // one generic alert.
                App.myGlobals.logger.LogDebug("ERROR: Unable to connect to WCF service.", ex);
                RadWindow.Alert(new DialogParameters
                {
                    Content = "ERROR: Unable to Search Consignees. ",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }

        }
        /// <summary>
        /// Keeps digits, '.', '_' and every character from 'A' to 'z'. That range also includes
        /// '[', '\\', ']', '^' and '`', so "a-b[c]" becomes "ab[c]".
        /// </summary>
        public static String RemoveSpecialCharacters(String str)
        {
            StringBuilder sb = new StringBuilder();
            foreach (var c in str)
                if ((c >= '0' && c <= '9') || (c >= 'A' && c <= 'z' || (c == '.' || c == '_')))
                    sb.Append(c);
            return sb.ToString();
        }
        private void Button_Export(object sender, RoutedEventArgs e)
        {
            Microsoft.Win32.SaveFileDialog dlg = new Microsoft.Win32.SaveFileDialog();
            // The suggested file name carries today's date, for example ConsigneeList_03-15-2024.
            dlg.FileName = "ConsigneeList_"+DateTime.Now.ToString("MM-dd-yyyy");
            dlg.DefaultExt = ".csv";


            Nullable<bool> result = dlg.ShowDialog();
            // A cancelled dialog returns before the page size is changed, so there is nothing to
            // restore.
            if (result != true)
            {
                return;
            }
            // Items yields only the current page; setting PageSize to TotalItemCount lets the loop
            // below see every row. The original size is restored at the end of the method.
            int pageSize = consigneeRadGridView.Items.PageSize;
            consigneeRadGridView.Items.PageSize = consigneeRadGridView.Items.TotalItemCount;

            if (result == true)
            {
                FileInfo exportFile = new FileInfo(dlg.FileName);

                filename = dlg.FileName;

            }

            // Every field is wrapped in double quotes. The ID column holds InspectionCompanyId,
            // and a null value becomes an empty quoted field.
            var list = "ID,Name,Code,Email,Fax Number" + Environment.NewLine;
            foreach (ConsigneeSimpleDisplay consignee in consigneeRadGridView.Items)
            {
                // Row values are taken from the underlying Consignee in dataList, so the Fax
                // column is consignee.Fax and not the formatted config fax shown in the grid.
                var cnr = dataList.Where(x => x.consignee.ConsigneeId == consignee.ConId).FirstOrDefault();
                list += "\"" + (cnr.consignee.InspectionCompanyId ) + "\",\"" + (cnr.consignee.Name) + "\",\"" + (cnr.consignee.Code) + "\",\""
                    + (cnr.consignee.Email) + "\",\"" + (cnr.consignee.Fax) + "\"" +  Environment.NewLine;
            }

            try
            {
                // Write failures are logged and reported, but the method still continues and
                // restores the page size.
                System.IO.File.WriteAllText(filename, list);
            }
            catch (Exception er)
            {
                App.myGlobals.logger.LogError("Consignee List = Unable to write file " + er.ToString());
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Error writing to file.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }

            consigneeRadGridView.Items.PageSize = pageSize;
        }
        private void Button_Print(object sender, RoutedEventArgs e)
        {
            PrintDialog printDialog = new PrintDialog();
            // The dialog starts on all pages, though the user may enter a range.
            printDialog.PageRangeSelection = System.Windows.Controls.PageRangeSelection.AllPages;
            printDialog.UserPageRangeEnabled = true;


            // Display the dialog. This returns true if the user presses the Print button.
            Nullable<System.Boolean> print = printDialog.ShowDialog();

            // The page size is widened and the CSV is written whether or not the print dialog was
            // confirmed; only the printing below depends on the result.
            int pageSize = consigneeRadGridView.Items.PageSize;
            consigneeRadGridView.Items.PageSize = consigneeRadGridView.Items.TotalItemCount;

            // CSV files go to a CSVFiles folder under the user's Personal folder, which is created
            // if missing.
            String directory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\CSVFiles\\";

            if (!System.IO.Directory.Exists(directory))
            {
                System.IO.Directory.CreateDirectory(directory);
            }
            // The timestamp goes down to seconds, for example ConsigneeList03152024142530.csv, so
            // separate runs get separate files.
            filename = directory +"ConsigneeList" + DateTime.Now.ToString("MMddyyyyHHmmss") + ".csv";

            var list = "ID,Name,Code,Email,Fax Number" + Environment.NewLine;

            foreach (ConsigneeSimpleDisplay consignee in consigneeRadGridView.Items)
            {
                var cnr = dataList.Where(x => x.consignee.ConsigneeId == consignee.ConId).FirstOrDefault();
                list += "\"" + (cnr.consignee.InspectionCompanyId ) + "\",\"" + (cnr.consignee.Name) + "\",\"" + (cnr.consignee.Code) + "\",\""
                    + (cnr.consignee.Email) + "\",\"" + (cnr.consignee.Fax) + "\"" +  Environment.NewLine;
            }


            try
            {
                System.IO.File.WriteAllText(filename, list);
            }
            catch (Exception er)
            {
                App.myGlobals.logger.LogError("Consignee List = Unable to write file " + er.ToString());
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Error writing to file.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }


            if (print == true)
            {
                // The CSV just written is read back and printed as plain text lines.
                fileToPrint = new System.IO.StreamReader(filename);

                // Create a Font object for the text we will be printing.                
                printFont = new Font("Arial", 10);

                // Create the Pringingdocument to do printing operation
                PrintDocument pd = new PrintDocument();
                // The WPF dialog's queue and copy count are carried over to the System.Drawing
                // PrintDocument; a null CopyCount falls back to one copy.
                pd.PrinterSettings.PrinterName = printDialog.PrintQueue.FullName;
                pd.PrinterSettings.Copies = (short)(printDialog.PrintTicket.CopyCount ?? 1);

                // Provide the handler for the print process
                pd.PrintPage += new PrintPageEventHandler(doc_PrintPage);

                // Start printing
                pd.Print();

                // Clean up file resource            
                fileToPrint.Close();

            }
            consigneeRadGridView.Items.PageSize = pageSize;
        }
        /// <summary>
        /// Called once per page by PrintDocument. It draws lines from fileToPrint until the page's
        /// margin height is full, then asks for another page if the last read returned text.
        /// </summary>
        private void doc_PrintPage(object sender, PrintPageEventArgs e)
        {
            Single yPosition = 0;
            int count = 0;
            Single leftMargin = e.MarginBounds.Left;
            Single topMargin = e.MarginBounds.Top;

            string line = null;

            // Calculate the number of lines per page.
            Single linesPerPage = e.MarginBounds.Height /
               printFont.GetHeight(e.Graphics);


            // Print each line of the file.
            while (count < linesPerPage)
            {
                line = fileToPrint.ReadLine();
                // End of file stops the page early and leaves line null, so no further page is
                // requested.
                if (line == null)
                {
                    break;
                }
                // Lines are stacked downward from the top margin at the font's line height.
                yPosition = topMargin +
                   (count * printFont.GetHeight(e.Graphics));
                e.Graphics.DrawString(line, printFont, System.Drawing.Brushes.Black,
                   leftMargin, yPosition, new StringFormat());
                count++;
            }

            // If more lines exist, print another page.
            if (line != null)
            {
                // Reached only when the page filled up before the reader returned null.
                e.HasMorePages = true;
            }
        }
        private void RadComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.RadComboBox1.SelectedValue != null)
            {
                // The selected item's content text is parsed as the page size, for example "50";
                // Rebind refreshes the grid with the new paging.
                Int32 PageSize = Convert.ToInt32(((RadComboBoxItem)this.RadComboBox1.SelectedValue).Content.ToString());
                this.radDataPager1.PageSize = PageSize;
                this.consigneeRadGridView.Rebind();
                e.Handled = true; // we need to prevent the event so we don't process this event twice
            }
        }
        private void GridHeightHack(object sender, RoutedEventArgs e)
        {
            // Min and max height are both pinned to the available content height minus 101, which
            // fixes the grid height.
            this.consigneeRadGridView.MaxHeight = App.myGlobals.contentHeight - 101;
            this.consigneeRadGridView.MinHeight = App.myGlobals.contentHeight - 101;
        }
        private void Button_Close(object sender, RoutedEventArgs e)
        {
            // Close leaves the list by sending the main frame back to the home page.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }

        private void RemoveBtn_Click(object sender, RoutedEventArgs e)
        {
            UIElement element = e.OriginalSource as UIElement;
            if (element != null)
            {
                GridViewRow row = element.ParentOfType<GridViewRow>();
                
                if (row != null)
                {
                    if (row.Item == null)
                    {
                        return;
                    }

                    // As with double-click, the row supplies only the id, and the full Consignee
                    // is fetched from the global list.
                    ConsigneeSimpleDisplay crd = (ConsigneeSimpleDisplay)row.Item;
                    Consignee con = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == crd.ConId).FirstOrDefault();

                    if (con != null)
                    {
                        try
                        {
                            // The server call runs first. The consignee is dropped from the local
                            // list only if that call does not throw, and the search is then rerun
                            // with the current text to refresh the grid.
                            App.WCFClient.RemoveConsigneeFromAgency(App.myGlobals.currentCompanyConfig.InspectionCompanyId, con.ConsigneeId, App.myGlobals.session.ActiveSessionId);
                            App.myGlobals.consigneeList.Remove(con);
                            SearchConsigneesButton_Click(sender, e);                            
                        }
                        catch (Exception exc)
                        {
                            App.myGlobals.logger.LogError("Error removing consignee from agency: " + exc.ToString());
                            RadWindow.Alert(new DialogParameters
                            {
                                Content = "There was an error removing this consignee, please try again later.",
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                DialogStartupLocation = WindowStartupLocation.CenterOwner
                            });
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Flat row type bound to the grid; ConId links a row back to its Consignee in the global list
    /// and in dataList.
    /// </summary>
    public class ConsigneeSimpleDisplay
    {
        public int ConId { get; set; }
        public Nullable<int> InspectionCompanyId { get; set; }
        public string Code { get; set; }
        public string Name { get; set; }
        public string Email { get; set; }
        public string Fax { get; set; }
        public string PreferredResults { get; set; }
        public string CertEmail { get; set; }
    }
}
