/*
 * Lists a company's active fee definitions in a Telerik grid, lets the user add, edit or
 * deactivate them through the remote service, and prints the list as a PDF. Loading fetches every
 * fee into the shared App.myGlobals.feeList cache, and the grid, the search filter and new rule
 * numbers are all worked out from that cache. The page switches between a list view and an edit
 * view. The selectedFee field decides whether Save updates a fee picked by double-click or creates
 * a new one when it is null. After each successful save or deactivation the form is cleared, the
 * list view returns and the fees are fetched again. Printing builds a RadDocument table from the
 * grid's columns, rows and groups, exports it to a PDF in the user's documents folder, prints it
 * to the chosen printer and then deletes the file.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using Telerik.Windows.Documents.Layout;
using Telerik.Windows.Documents.Model;
using POCO_Entities;


namespace BRIROTOR.ContentPages
{
    public partial class FeeAdmin : Page
    {
        /// <summary>
        /// Fee being edited. It is set by double-clicking a row and reset to null by ClearAll. Null
        /// means Save creates a new fee. Otherwise Save writes onto this object, which is the same
        /// instance held in feeList.
        /// </summary>
        public FeeDefinition selectedFee;
        public string filename;
        private System.IO.StreamReader fileToPrint;
        private System.Drawing.Font printFont;

        public FeeAdmin()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Fetches all fee definitions for the current inspection company and session, then shows a
        /// filtered, sorted view of them. feeList is only replaced when the call succeeds, so after
        /// a failure it keeps its earlier contents.
        /// </summary>
        private void PopulateFeeGrid()
        {
            try
            {
                App.myGlobals.feeList = App.WCFClient.getFeeDefinitionsByCompany(
                                      App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                // Only active fees with a non-empty Type are shown, ordered by Type and then by
                // FeeName. The cache itself keeps inactive fees too.
                FeeGrid.ItemsSource = App.myGlobals.feeList.Where(x => x.BoolActive == true && x.Type != "").OrderBy(x => x.Type).ThenBy(x => x.FeeName).ToList();
                FeeGrid.Rebind();
            }
            catch
            {
                // Any exception from the fetch or the bind ends here with an alert. The grid keeps
                // whatever it showed before.
                RadWindow.Alert(new DialogParameters() { Content = "Internet connection lost - Could not get Fees.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
            }


        }

        /// <summary>
        /// Opens the selected item in the Edit fee Area
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FeeGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // The click may land on a text block or border inside a cell, so the code walks up
            // from the original source to the enclosing row. Clicks on headers or empty space find
            // no row with an item and are ignored.
            UIElement element = e.OriginalSource as UIElement;

            if (element != null)
            {
                GridViewRow row = element.ParentOfType<GridViewRow>();

                if (row != null && row.Item != null)
                {
                    selectedFee = (FeeDefinition)row.Item;
                    // ShowEditPanel runs first because it makes DeleteBtn visible, and LoadFee
                    // then hides it again for fee types other than Unofficial or Invoice. In the
                    // reverse order the Delete button would show for those fees.
                    ShowEditPanel();
                    LoadFee();
                }
            }
        }

        /// <summary>
        /// Starts a new fee. selectedFee is already null here (cleared after every save or cancel),
        /// so Save takes the create path. Both type radio buttons are offered because a new fee
        /// must be Unofficial or Invoice.
        /// </summary>
        private void AddItemBtn_Click(object sender, RoutedEventArgs e)
        {
            InvoiceRadioBtn.Visibility = System.Windows.Visibility.Visible;
            UnofficialRadioBtn.Visibility = System.Windows.Visibility.Visible;
            FeeTypeLbl.Visibility = System.Windows.Visibility.Collapsed;
            ShowEditPanel();
        }

        /// <summary>
        /// Resets the form and drops the selection so the next Save creates a fee. Radio button and
        /// label visibility are not reset here; AddItemBtn_Click and LoadFee set them each time the
        /// editor opens.
        /// </summary>
        private void ClearAll()
        {
            selectedFee = null;
            FeeNameTxt.Text = "";
            FeeAmountTxt.Text = "";
            UnitsCombobox.SelectedItem = null;
            UnofficialRadioBtn.IsChecked = false;
            InvoiceRadioBtn.IsChecked = false;
        }

        /// <summary>
        /// Populates textboxes and combobox fields with selected row in grid
        /// </summary>
        private void LoadFee()
        {
            FeeNameTxt.Text = selectedFee.FeeName;
            FeeAmountTxt.Text = selectedFee.Amount.ToString();
            // Selects the combobox item whose content text equals the fee's Units exactly. If none
            // matches, the combobox keeps the null selection left by ClearAll, and Save will then
            // ask for Units.
            foreach (RadComboBoxItem item in UnitsCombobox.Items)
            {
                if (selectedFee.Units == item.Content.ToString())
                {
                    item.IsSelected = true;
                    break;
                }
            }
            // Type is compared in lower case, so "Invoice" and "INVOICE" both count. Only these
            // two types can be changed through the radio buttons.
            if (selectedFee.Type.ToLower() == "unofficial" || selectedFee.Type.ToLower() == "invoice")
            {
                FeeTypeLbl.Visibility = System.Windows.Visibility.Collapsed;
                UnofficialRadioBtn.Visibility = System.Windows.Visibility.Visible;
                InvoiceRadioBtn.Visibility = System.Windows.Visibility.Visible;
                if (selectedFee.Type.ToLower() == "unofficial")
                {
                    UnofficialRadioBtn.IsChecked = true;
                }
                else if (selectedFee.Type.ToLower() == "invoice")
                {
                    InvoiceRadioBtn.IsChecked = true;
                }
            }
            else
            {
                // Any other type is shown read-only in a label and cannot be deleted from here.
                // Save leaves such a fee's Type as it is because neither radio button is checked.
                UnofficialRadioBtn.Visibility = System.Windows.Visibility.Collapsed;
                InvoiceRadioBtn.Visibility = System.Windows.Visibility.Collapsed;
                FeeTypeLbl.Visibility = System.Windows.Visibility.Visible;
                DeleteBtn.Visibility = System.Windows.Visibility.Collapsed;
                FeeTypeLbl.Text = selectedFee.Type;
            }

        }
        /// <summary>
        /// Creates a pdf document sorted by active Fees
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Print_Click(object sender, RoutedEventArgs e)
        {
            // Builds the table from the grid as it is now, including its grouping. The document is
            // laid out in paged mode at its desired size and its fields are evaluated before
            // export.
            RadDocument RD = CreateDocument(FeeGrid);
            RD.LayoutMode = DocumentLayoutMode.Paged;
            RD.Measure(RadDocument.MAX_DOCUMENT_SIZE);

            RD.Arrange(new RectangleF(PointF.Empty, RD.DesiredSize));
            RD.UpdateAllFields(FieldDisplayMode.Result);

            PdfFormatProvider provider = new PdfFormatProvider();

            // The file is named after the day of the month, for example PaymentHistory7.pdf on the
            // 7th, and an existing file of that name is overwritten.
            using (System.IO.Stream output = System.IO.File.Open(Environment.GetFolderPath(Environment.SpecialFolder.Personal) +
                "\\PaymentHistory" + DateTime.Now.Day + ".pdf",
                System.IO.FileMode.Create))
            {

                provider.Export(RD, output);

            }

            // Any exception from opening the PDF, the printer dialog, printing or deleting ends
            // the method silently through the catch below.
            try
            {
                O2S.Components.PDFRender4NET.PDFFile f = O2S.Components.PDFRender4NET.PDFFile.Open(Environment.GetFolderPath(Environment.SpecialFolder.Personal) +
                    "\\PaymentHistory" + DateTime.Now.Day + ".pdf");
                f.SerialNumber = "YOUR-PDFRENDER4NET-SERIAL-NUMBER";


                System.Drawing.Printing.PrinterSettings printerSettings = new System.Drawing.Printing.PrinterSettings();

                printerSelectPopup newPopup = new printerSelectPopup();

                newPopup.Owner = App.myGlobals.BRIROTORMainWindow;

                newPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                // ShowDialog blocks until the printer popup closes. If it returns no printer name,
                // the new PrinterSettings keeps the system default printer.
                newPopup.ShowDialog();
                if (!string.IsNullOrWhiteSpace(newPopup.PrinterName))
                {
                    printerSettings.PrinterName = newPopup.PrinterName;
                }
                var printerSetting = new O2S.Components.PDFRender4NET.Printing.PDFPrintSettings(printerSettings);

                f.Print(printerSetting);

                f.Dispose();
                System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Personal) +
                    "\\PaymentHistory" + DateTime.Now.Day + ".pdf");

            }
            catch
            {
                //error
                return;
            }
        }
        /// <summary>
        /// Returns the active fees from the cached list, without calling the service.
        /// </summary>
        private List<FeeDefinition> PagedData()
        {
            List<FeeDefinition> Output = App.myGlobals.feeList.Where(x => x.BoolActive == true).OrderBy(x => x.Type).OrderBy(x => x.FeeName).ToList();

            return Output;
        }
        private void Button_Print(object sender, RoutedEventArgs e)
        {
            var OriginalPageSize = FeeGrid.Items.PageSize;
            FeeGrid.Items.PageSize = OriginalPageSize;

        }

        private void doc_PrintPage(object sender, System.Drawing.Printing.PrintPageEventArgs e)
        {

        }
        /// <summary>
        /// Saves the Fee and repopulates the grid
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SaveBtn_Click(object sender, RoutedEventArgs e)
        {
            // Amount must parse as a decimal and Units must be chosen before anything is saved.
            // The fee name is not checked, so empty text is saved as it is.
            decimal amount = 0;
            if (!(decimal.TryParse(FeeAmountTxt.Text, out amount)))
            {
                RadWindow.Alert(new DialogParameters() { Content = "You must enter a Fee Amount.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                return;
            }

            if (UnitsCombobox.SelectedItem == null)
            {
                RadWindow.Alert(new DialogParameters() { Content = "You must select Units.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                return;
            }
            // Update path. The assignments change the cached feeList object directly, before the
            // service call runs.
            if (selectedFee != null) //updating Old fee
            {
                selectedFee.FeeName = FeeNameTxt.Text;
                var tempamount = Convert.ToDecimal(FeeAmountTxt.Text);
                selectedFee.Amount = tempamount;
                selectedFee.Units = ((RadComboBoxItem)UnitsCombobox.SelectedItem).Content.ToString();

                // If neither radio button is checked, as with the read-only types, the fee keeps
                // its existing Type.
                if (UnofficialRadioBtn.IsChecked == true)
                {
                    selectedFee.Type = "Unofficial";
                }
                else if (InvoiceRadioBtn.IsChecked == true)
                {
                    selectedFee.Type = "Invoice";
                }

                try
                {
                    App.WCFClient.SaveFeeDefinition(selectedFee, App.myGlobals.session.ActiveSessionId);
                }
                catch
                {
                    RadWindow.Alert(new DialogParameters() { Content = "Internet connection lost - Could not save Fee.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    return;
                }


            }
            else //new fee
            {
                // Create path. The new fee belongs to the current company and starts active.
                FeeDefinition newFee = new FeeDefinition();
                newFee.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId;
                // A new RuleNumber is one above the highest in the whole cached list, retired fees
                // included, so a retired fee's number is never handed out again. Example: rules
                // 1..40 with 40 retired gives 41. An empty feeList gives 1.
                newFee.RuleNumber = App.myGlobals.feeList.Select(x => x.RuleNumber).DefaultIfEmpty().Max() + 1;
                newFee.FeeName = FeeNameTxt.Text;
                newFee.Amount = Convert.ToDecimal(FeeAmountTxt.Text);
                newFee.Units = ((RadComboBoxItem)UnitsCombobox.SelectedItem).Content.ToString();
                newFee.BoolActive = true;
                // A new fee must be Invoice or Unofficial. Without a choice the method returns
                // before any service call, with the form left filled in.
                if (UnofficialRadioBtn.IsChecked == true)
                {
                    newFee.Type = "Unofficial";
                }
                else if (InvoiceRadioBtn.IsChecked == true)
                {
                    newFee.Type = "Invoice";
                }
                else
                {
                    RadWindow.Alert(new DialogParameters() { Content = "You must select a Fee Type (Invoice or Unofficial).", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    return;
                }
                try
                {
                    // On a failed save the edit view stays open with the user's input so they can
                    // retry.
                    App.WCFClient.SaveFeeDefinition(newFee, App.myGlobals.session.ActiveSessionId);
                }
                catch
                {
                    RadWindow.Alert(new DialogParameters() { Content = "Internet connection lost - Could not save Fee.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    return;
                }


            }

            // Reached only after a successful save. The form is cleared, the list view is restored
            // and the fees are fetched again so the grid shows the stored state.
            ClearAll();
            ShowFeePanel();
            PopulateFeeGrid();

        }
        /// <summary>
        /// Saves selected fee with boolactive = false so it doesn't show up on grid
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DeleteBtn_Click(object sender, RoutedEventArgs e)
        {
            // Soft delete: the fee is saved with BoolActive false, so the grid and search, which
            // both keep only active fees, stop showing it. With no fee selected (a new, unsaved
            // fee), the button just returns to the list.
            if (selectedFee != null)
            {
                selectedFee.BoolActive = false;
                try
                {
                    App.WCFClient.SaveFeeDefinition(selectedFee, App.myGlobals.session.ActiveSessionId);
                }
                catch
                {
                    RadWindow.Alert(new DialogParameters() { Content = "Internet connection lost - Could not delete Fee.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    return;
                }


            }


            ClearAll();
            ShowFeePanel();
            PopulateFeeGrid();
        }

        /// <summary>
        /// Discards the edit. LoadFee only copied values into the controls, so the selected fee
        /// object is unchanged.
        /// </summary>
        private void CancelBtn_Click(object sender, RoutedEventArgs e)
        {
            ClearAll();
            ShowFeePanel();

        }

        /// <summary>
        /// List view: grid with Add and Print, all editor controls hidden. ShowEditPanel sets the
        /// exact opposite visibility.
        /// </summary>
        private void ShowFeePanel()
        {
            FeePanel.Visibility = System.Windows.Visibility.Visible;
            AddItemBtn.Visibility = Visibility.Visible;
            PrintBtn.Visibility = Visibility.Visible;
            DeleteBtn.Visibility = Visibility.Collapsed;
            EditPanel.Visibility = Visibility.Collapsed;
            SaveBtn.Visibility = Visibility.Collapsed;
            CancelBtn.Visibility = Visibility.Collapsed;
        }

        private void ShowEditPanel()
        {
            FeePanel.Visibility = System.Windows.Visibility.Collapsed;
            AddItemBtn.Visibility = Visibility.Collapsed;
            PrintBtn.Visibility = Visibility.Collapsed;
            DeleteBtn.Visibility = Visibility.Visible;
            EditPanel.Visibility = Visibility.Visible;
            SaveBtn.Visibility = Visibility.Visible;
            CancelBtn.Visibility = Visibility.Visible;
        }
        /// <summary>
        /// Hack to get height to resize on changing browser size
        /// </summary>
        void GridHeightHack(object sender, RoutedEventArgs e)
        {
            // Pins the grid to a fixed height worked out from the shared content height. For
            // example, a contentHeight of 700 gives a height of 599.
            FeeGrid.MaxHeight = App.myGlobals.contentHeight - 101;
            FeeGrid.MinHeight = App.myGlobals.contentHeight - 101;
        }
        /// <summary>
        /// Filters the grd by input from search text box
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SearchFeeButton_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.logger.LogDebug("FeeAdmin.xaml.cs: SearchFeeButton_Click()");

            try
            {
                // Filters the cached feeList without calling the service. Name and Type match
                // case-insensitively, while RuleNumber and Amount match as text, so "12" finds
                // rule 112 and an amount of 12.50. Empty search text matches every active fee.
                // Unlike PopulateFeeGrid, this keeps fees with an empty Type and applies no sort
                // order.
                FeeGrid.ItemsSource = App.myGlobals.feeList.Where(x => (x.FeeName.ToUpper().Contains(SearchFeeTextBox.Text.ToUpper())
                                                                                                || x.RuleNumber.ToString().Contains(SearchFeeTextBox.Text)
                                                                                                || x.Type.ToUpper().Contains(SearchFeeTextBox.Text.ToUpper())
                                                                                                || x.Amount.ToString().Contains(SearchFeeTextBox.Text))
                                                                                                && x.BoolActive == true).ToList();
            }
            catch (Exception ex)
            {
                // Exceptions raised while filtering, for example from a null FeeName or Type, are
                // logged and reported instead of breaking the page.
                App.myGlobals.logger.LogDebug("ERROR: Unable to connect to WCF service.", ex);
                RadWindow.Alert(new DialogParameters() { Content = "ERROR: Unable to Search Customers. ", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
            }

        }

        private void CloseBtn_Click(object sender, RoutedEventArgs e)
        {
            // Leaves the page by pointing the main window's content frame at the home page.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);

        }

        /// <summary>
        /// The grid must be filled before the list view is shown, and feeList must be loaded before
        /// search or save can use it.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            PopulateFeeGrid();
            ShowFeePanel();
        }
        /// <summary>
        /// Creates Fee PDF document
        /// </summary>
        /// <param name="grid"></param>
        /// <returns></returns>
        private RadDocument CreateDocument(RadGridView grid)
        {
            // Only bound columns are exported, in the order the user sees them (DisplayIndex), not
            // the order in which they were declared.
            List<GridViewBoundColumnBase> columns = grid.Columns
                .OfType<GridViewBoundColumnBase>()
                .OrderBy(c => c.DisplayIndex)
                .ToList();

            Table table = new Table();
            RadDocument document1 = new RadDocument();
            Section section = new Section();
            Section section3 = new Section();
            // The document has 50-unit margins on every side. Its first section holds the
            // paragraphs, a right-aligned title and then the table.
            document1.SectionDefaultPageMargin = new Padding(50, 50, 50, 50);

            Paragraph p = new Paragraph();
            Paragraph p2 = new Paragraph();
            Paragraph p3 = new Paragraph();
            Paragraph p4 = new Paragraph();
            Paragraph p5 = new Paragraph();
            p.TextAlignment = RadTextAlignment.Center;
            p2.TextAlignment = RadTextAlignment.Right;
            p4.TextAlignment = RadTextAlignment.Center;
            p5.TextAlignment = RadTextAlignment.Center;
            p.FontSize = 9;
            p3.FontSize = 12;
            p4.FontSize = 9;
            p5.FontSize = 12;
            section.Blocks.Add(p);
            section.Blocks.Add(p2);
            section.Blocks.Add(p3);
            section3.Blocks.Add(p4);
            section3.Blocks.Add(p5);

            // add a new text span
            Span s = new Span();
            // The title is the company name with "Fees" on the next line.
            s.Text = App.myGlobals.currentCompanyConfig.Name + Environment.NewLine + "Fees";
            p2.Inlines.Add(s);


            section.Blocks.Add(table);
            document1.Sections.Add(section);
            if (grid.ShowColumnHeaders)
            {
                TableRow headerRow = new TableRow();

                // When the grid is grouped, a borderless spacer cell of 20 per group descriptor
                // goes first, so 2 descriptors give 40. Data rows add the same spacer so the
                // columns stay aligned.
                if (grid.GroupDescriptors.Count() > 0)
                {
                    TableCell cell = new TableCell();
                    cell.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.None, new Color() { });
                    headerRow.Cells.Add(cell);
                }

                for (int i = 0; i < columns.Count(); i++)
                {
                    TableCell cell = new TableCell();
                    // The Single border is set before AddCellValue because that method checks the
                    // border style to decide on header formatting (bold text and relabelled field
                    // names).
                    cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color() { });

                    // Header text is the column's UniqueName, which AddCellValue may then turn
                    // into a readable label. For the grid with that one name, the displayed Header
                    // text is used instead.
                    if (grid.Name != "EndOfMonthServicePointGridVeltalin")
                    {

                        AddCellValue(cell, columns[i].UniqueName, 0);
                    }
                    else
                    {
                        AddCellValue(cell, columns[i].Header.ToString(), 0);
                    }
                    // Header cell widths follow the column's on-screen ActualWidth, with fixed
                    // adjustments for certain header texts. For example, "Fee Description" at 200
                    // becomes 245, and "Qty." is always 75.
                    if (columns[i].Header.ToString() == "Qty.")
                    {
                        cell.PreferredWidth = new TableWidthUnit(75);
                    }
                    else if (columns[i].Header.ToString() == "Fee Description")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 45);
                    }
                    else if (columns[i].Header.ToString() == "Customer")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 80);
                    }
                    else if (columns[i].Header.ToString() == "Cert.#")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 20);
                    }
                    else if (columns[i].Header.ToString() == "PT.#")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth - 10);
                    }
                    else if (columns[i].Header.ToString() == "Grain")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 5);
                    }

                    else if (columns[i].Header.ToString() == "Identification")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth + 70);
                    }
                    else
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth);
                    }
                    if (grid.Name == "EndOfMonthServicePointGridVeltalin" && columns[i].Header.ToString() == "ServicePoint")
                    {
                        cell.PreferredWidth = new TableWidthUnit((float)150);
                    }
                    // The fifth column's header is centered, matching AddCellValue, which centers
                    // the cell at index 4 in data rows.
                    if (i == 4)
                    {
                        cell.TextAlignment = RadTextAlignment.Center;
                    }
                    headerRow.Cells.Add(cell);
                }

                table.Rows.Add(headerRow);
            }

            // Both branches export groups when the grid has them and flat items otherwise. The
            // branch for the named summary grid uses the items as they stand, without changing
            // page.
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

                // This loop runs once, for page index 0. The grid is moved to its first page and
                // rebound before its items are read.
                for (int j = 0; j < 1; j++)
                {
                    grid.Items.MoveToPage(j);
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
            return document1;
        }

        /// <summary>
        /// Adds one table row per item. Each cell holds the column's value for that item as text,
        /// with null shown as empty, and takes the column's on-screen width.
        /// </summary>
        private void AddDataRows(Table table, IList items, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            for (int i = 0; i < items.Count; i++)
            {
                TableRow tableRow = new TableRow();

                if (grid.GroupDescriptors.Count() > 0)
                {
                    TableCell cell = new TableCell();
                    cell.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.None, new Color() { });
                    tableRow.Cells.Add(cell);
                }

                for (int j = 0; j < columns.Count(); j++)
                {
                    TableCell cell = new TableCell();

                    object value = columns[j].GetValueForItem(items[i]);
                    // count is the index the new cell will take in the row, so with a group spacer
                    // present the first data column gets 1, not 0. This shifts both the index-0
                    // blanking and the index-4 centering in AddCellValue by one column.
                    int count = tableRow.Cells.Count;
                    this.AddCellValue(cell, value != null ? value.ToString() : string.Empty, count);
                    cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.None, new Color() { });
                    cell.PreferredWidth = new TableWidthUnit((float)columns[j].ActualWidth);
                    tableRow.Cells.Add(cell);
                }

                table.Rows.Add(tableRow);
            }
        }



        /// <summary>
        /// Writes a caption row for a group, then either its subgroups (recursively) or its items.
        /// This produces a depth-first listing that follows the grid's grouping.
        /// </summary>
        private void AddGroupRow(Table table, QueryableCollectionViewGroup group, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            TableRow row = new TableRow();

            int groupLevel = this.GetGroupLevel(group);
            if (groupLevel > 0)
            {
                TableCell spaceCell = new TableCell();
                spaceCell.PreferredWidth = new TableWidthUnit(20 * groupLevel);
                spaceCell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.None, new Color() { });
                row.Cells.Add(spaceCell);
            }

            TableCell cell = new TableCell();
            cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.None, new Color() { });
            // The caption spans the whole table width less any spacer. For example, with 5 columns
            // and grouping, a top-level group spans 6 cells, and a level-1 group has a 20-wide
            // spacer and spans 5.
            cell.ColumnSpan = columns.Count() + (grid.GroupDescriptors.Count() > 0 ? 1 : 0) - (groupLevel > 0 ? 1 : 0);

            this.AddCellValue(cell, group.Key != null ? group.Key.ToString() : string.Empty, 0);

            // Each aggregate result is added as its own paragraph below the group key, inside the
            // same caption cell.
            foreach (AggregateResult result in group.AggregateResults)
            {
                this.AddCellValue(cell, result.FormattedValue != null ? result.FormattedValue.ToString() : string.Empty, 0);
            }

            row.Cells.Add(cell);

            table.Rows.Add(row);

            if (group.HasSubgroups)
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
        /// Adds a value to a table cell
        /// </summary>
        /// <param name="cell"></param>
        /// <param name="value"></param>
        private void AddCellValue(TableCell cell, string value, int count)
        {
            // Adds the value as a new 10-point paragraph, so calling this again on the same cell
            // stacks lines, as group captions do. count is the cell's index within the row.
            Paragraph paragraph1 = new Paragraph();
            paragraph1.FontSize = 10;
            if (count == 4)
            {
                paragraph1.TextAlignment = RadTextAlignment.Center;
            }
            cell.Blocks.Add(paragraph1);

            Span span1 = new Span();
            span1.FontSize = 10;
            span1.Text = value;


            // In a row's first cell, the exact texts 999999999 and 999999998 are shown as blank.
            if (count == 0)
            {
                if (span1.Text == "999999999" || span1.Text == "999999998")
                {
                    span1.Text = "";
                }
            }
            // Only header cells carry Single borders, so only they get these readable labels for
            // known field names and bold text.
            if (cell.Borders.All.Style.Equals(BorderStyle.Single))
            {

                if (span1.Text == "CustomerNumber")
                {
                    span1.Text = "Customer   Number";
                }
                if (span1.Text == "TaxSales")
                {
                    span1.Text = "Taxable Sales";
                }
                if (span1.Text == "CertNumber")
                {
                    span1.Text = "Cert    Number";
                }
                if (span1.Text == "grainType")
                {
                    span1.Text = "Grain  Type";
                }
                if (span1.Text == "feeAmount")
                {
                    span1.Text = "Fee    Amount";
                }

                span1.FontWeight = FontWeights.Bold;

            }
            // An exception while adding the span is swallowed, leaving the cell with an empty
            // paragraph.
            try
            {
                paragraph1.Inlines.Add(span1);
            }
            catch { }


        }

        /// <summary>
        /// Gets the nesting level of a group
        /// </summary>
        /// <param name="group"></param>
        /// <returns></returns>
        private int GetGroupLevel(IGroup group)
        {
            // Counts ancestors by following ParentGroup to the top. A top-level group returns 0,
            // and a group nested two levels down returns 2. AddGroupRow uses this for its spacer
            // width and column span.
            int level = 0;

            IGroup parentGroup = group.ParentGroup;
            while (parentGroup != null)
            {
                level++;
                parentGroup = parentGroup.ParentGroup;
            }

            return level;
        }

    }
}
