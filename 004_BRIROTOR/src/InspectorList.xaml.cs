using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Printing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using POCO_Entities;

namespace BRIROTOR
{
    public partial class InspectorList : Page
    {
        //Add variables needed
        public string filename;
        StreamReader fileToPrint;
        System.Drawing.Font printFont;

        public InspectorList()
        {
            this.InitializeComponent();
            SearchInspectorsTextBox.Focus();
        }


        private void InspectorList_MouseDoubleClick(object sender,
                                System.Windows.Input.MouseButtonEventArgs e)
        {
            // ParentOfType walks up from the clicked element. Clicks on headers or on empty space
            // find no row and do nothing.
            if (e.OriginalSource is UIElement element)
            {
                var row = element.ParentOfType<GridViewRow>();
                if (row != null)
                {
                    if (row.Item == null)
                    {
                        App.myGlobals.logger.LogDebug(
                            "InspectorList.xaml.cs: InspectorList_MouseDoubleClick(): row.Item is null" + e);
                        return;
                    }
                    // The chosen inspector is stored globally before the detail page opens, so
                    // other pages can reach it.
                    App.myGlobals.currentInspector = (Inspector)row.Item;
                    //Go on to see details
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new ContentPages.Inspectors(App.myGlobals.currentInspector));
                }
            }
        }

        /// <summary>
        /// Create new Inspector
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void AddInspectorButton_Click(object sender, RoutedEventArgs e)
        {

            Inspector i = new Inspector();
            // A fresh Inspector opens the detail page in add mode rather than editing an existing
            // row.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new ContentPages.Inspectors(i));
        }

        /// <summary>
        /// Search inspectors based on text in search box, shows all if nothing. Check name 
        /// initials and gipsa for terms searched.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SearchInspectorsButton_Click(object sender, RoutedEventArgs e)
        {
            //Delete any temp signature files
            try
            {
                // Leftover signature images from earlier edits are removed on each search. A
                // failure here is only logged and does not stop the search.
                var localAppFolder = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SignaturePad\\Temp\\new.jpg");
                var localAppFolder1 = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SignaturePad\\Temp\\new1.jpg");
                if (File.Exists(localAppFolder)) File.Delete(localAppFolder);
                if (File.Exists(localAppFolder1)) File.Delete(localAppFolder1);
            }
            catch (Exception er)
            {
                App.myGlobals.logger.LogDebug("Unable to delete file.", er);
            }

            App.myGlobals.logger.LogDebug("InspectorSearch.xaml.cs: SearchInspectorsButton_Click()");
            try
            {
                // The null checks keep ToUpper from throwing on missing fields. An empty search
                // box matches every inspector with at least one non-null field, because
                // Contains("") is true. Matches are sorted by Name.
                inspRadGridView.ItemsSource = App.myGlobals.inspectorList.Where(
                    c => (c.Name     != null && c.Name.ToUpper().Contains(SearchInspectorsTextBox.Text.ToUpper())) ||
                         (c.Initials != null && c.Initials.ToUpper().Contains(SearchInspectorsTextBox.Text.ToUpper())) ||
                         (c.GIPSA    != null && c.GIPSA.ToUpper().Contains(SearchInspectorsTextBox.Text.ToUpper()))).ToList().OrderBy(x => x.Name);
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogDebug("ERROR: Unable to connect to WCF service.", ex);
                // Any exception during filtering is shown as a server connection error.
                RadWindow.Alert(new DialogParameters
                {
                    Content = "ERROR: Unable to connect to server. Please try again.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
        }


        private void Button_Export(object sender, RoutedEventArgs e)
        {
            // Configure save file dialog box
            var dialog = new SaveFileDialog
            {
                FileName = "InspectorList_" + DateTime.Now.ToString("MM-dd-yyyy"),
                DefaultExt = ".csv" // Default file extension
            };
            // Show save file dialog box
            bool? result = dialog.ShowDialog();

            // Process save file dialog box results
            if (result == true)
            {
                // Create the filename            
                var file = new FileInfo(dialog.FileName);
                // filename is a page-level field that the print path also writes.
                filename = dialog.FileName;
            }
            else
            {
                return;
            }
            //Do export of radgrid - first save the current page size.

            int pageSize = inspRadGridView.Items.PageSize;
            // Setting the page size to the total item count makes Items hold every filtered
            // inspector, not just the current page. The old size is saved first and restored at
            // the end, after the write succeeds or fails.
            inspRadGridView.Items.PageSize = inspRadGridView.Items.TotalItemCount;
            //Go through all the items (inspector) in the grid and export them
            string exportText = "Name,Initials,GIPSA" + Environment.NewLine;

            foreach (Inspector r in inspRadGridView.Items)
            {
                // Each field is wrapped in double quotes so commas inside names stay in one
                // column. The header row is written unquoted.
                exportText += "\"" + r.Name + "\",\"" + r.Initials + "\",\"" + r.GIPSA + "\"" + Environment.NewLine; ;
            }
            //Write all the text to the file.
            try
            {
                File.WriteAllText(filename, exportText);
            }
            catch (Exception ex)
            {
                var alert = new DialogParameters();
                App.myGlobals.logger.LogError(" Inspector List Error writing to file: " + ex);
                alert.Content = "Error writing to file.";
                alert.Owner = App.myGlobals.BRIROTORMainWindow;
                alert.DialogStartupLocation = WindowStartupLocation.CenterOwner;
                RadWindow.Alert(alert);
            }
            //Restore the page size to what it was before the print.
            inspRadGridView.Items.PageSize = pageSize;
        }

        private void PrintBtn_Click(object sender, RoutedEventArgs e)
        {
            inspRadGridView.Print(true, PageOrientation.Portrait, PrintExtensions.ZoomType.TwoWide);

        }

        /// <summary>
        /// Print - this will print by saving a simple textfile of contents of the current grid and then
        /// printing the file you just saved.  It does not export or print the images for signatures.
        /// I tried other print methods but they would not work.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Print(object sender, RoutedEventArgs e)
        {
            //Print - first show the print dialog.
            PrintDialog printDlg = new PrintDialog();
            printDlg.PageRangeSelection = PageRangeSelection.AllPages;
            printDlg.UserPageRangeEnabled = true;
            // The dialog result is checked only later. The text file is written whether or not the
            // user confirmed, and printing happens only on OK.
            bool? result = printDlg.ShowDialog();

            //Create a txt file we can print from - first save the current page size.
            int pageSize = inspRadGridView.Items.PageSize;
            // This is the same widening as in export, so the text file covers all rows rather than
            // only the visible page.
            inspRadGridView.Items.PageSize = inspRadGridView.Items.TotalItemCount;
            //Set File path
            string dir = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\CSVFiles\\";
            if (!Directory.Exists(dir))
            {
                Directory.CreateDirectory(dir);
            }
            // The timestamp goes down to the second, so prints in different seconds get separate
            // files in the CSVFiles folder.
            filename = dir + "InspectorList" + DateTime.Now.ToString("MMddyyyyHHmmss") + ".csv";

            //Go through all the items (inspector) in the grid and export them
            string exportText = "Name,Initials,GIPSA" + Environment.NewLine;

            foreach (Inspector r in inspRadGridView.Items)
            {
                exportText += "\"" + r.Name + "\",\"" + r.Initials + "\",\"" + r.GIPSA + "\"" + Environment.NewLine; ;
            }
            //Write all the text to the file.
            try
            {
                File.WriteAllText(filename, exportText);
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError($"Inspector List file write error - {ex}");
                result = false;
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Error writing to file. ",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
            // Print the file - If they pushed okay.
            if (result == true)
            {
                //Show the opened file to print
                fileToPrint = new StreamReader(filename);
                printFont = new System.Drawing.Font("Arial", 10);
                System.Drawing.Printing.PrintDocument pd = new System.Drawing.Printing.PrintDocument();
                pd.PrinterSettings.PrinterName = printDlg.PrintQueue.FullName;
                pd.PrinterSettings.Copies = (short)(printDlg.PrintTicket.CopyCount ?? 1);
                pd.PrintPage += new System.Drawing.Printing.PrintPageEventHandler
                    (this.doc_PrintPage);

                // Print raises doc_PrintPage once per page before it returns.
                pd.Print();
                //Close the txt file.
                fileToPrint.Close();

            }
            //Restore the page size to what it was before the print.
            inspRadGridView.Items.PageSize = pageSize;

        }

        private void doc_PrintPage(object sender, System.Drawing.Printing.PrintPageEventArgs ev)
        {
            float linesPerPage;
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
                // fileToPrint is read across every PrintPage call. Each page continues from where
                // the previous one stopped, so the reader must be opened before pd.Print() and
                // closed only after it returns.
                line = fileToPrint.ReadLine();
                if (line == null)
                {
                    break;
                }
                // Each line sits one font height below the last. For example, a 900-unit margin
                // height and a 16-unit font give linesPerPage = 56.25. The loop then runs for
                // count 0 through 56, which is 57 lines.
                yPos = topMargin + (count * printFont.GetHeight(ev.Graphics));
                ev.Graphics.DrawString(line, printFont, System.Drawing.Brushes.Black,
                   leftMargin, yPos, new System.Drawing.StringFormat());
                count++;
            }
            // If more lines remain, print another page.
            if (line != null)
            {
                // HasMorePages makes PrintDocument call this handler again for a new page. A null
                // line means the file is exhausted, so printing stops there.
                ev.HasMorePages = true;
            }
        }

        private void RadComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

            if (this.RadComboBox1.SelectedValue != null)
            {
                // SelectedValue here is the RadComboBoxItem itself, so its Content text is parsed
                // as the new page size.
                int newPageSize = Convert.ToInt32(((RadComboBoxItem)this.RadComboBox1.SelectedValue).Content.ToString());
                radDataPager1.PageSize = newPageSize;
                inspRadGridView.Rebind();
                e.Handled = true;
            }
        }

        private void GridHeightHack(object sender, RoutedEventArgs e)
        {
            // Min and max are set to the same value, which pins the grid to one height. That
            // height comes from the shared contentHeight and is recalculated on every size change
            // of the page.
            inspRadGridView.MaxHeight = App.myGlobals.contentHeight - 101;
            inspRadGridView.MinHeight = App.myGlobals.contentHeight - 101;
        }

        private void Button_Close(object sender, RoutedEventArgs e)
        {
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }
    }
}
