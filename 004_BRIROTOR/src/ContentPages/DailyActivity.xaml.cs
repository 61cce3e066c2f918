/*
 * Builds a daily activity report page. The print button copies the chosen dates and customer into
 * a shared thread-data object and starts a worker thread; progress and the end of the run come
 * back through UpdateProgress and GetDAReportDataCompleted. On a finished run, invoices are
 * filtered by service point and inspection state and turned into detail rows and fee summary rows.
 * Sentinel total rows are appended and both lists are bound to Telerik grids. Each grid is then
 * rendered into a RadDocument table with a header or footer, exported to PDF in the user's
 * Personal folder, merged, and handed to a second thread that runs printReport. The remaining
 * handlers filter the customer combo box as the user types and settle its selection when it loses
 * focus.
 */
using System;
using System.IO;
using System.Windows.Controls;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.Windows.Input;
using System.Windows.Interop;
using System.Printing;
using System.ServiceModel;
using System.Threading;
using System.Linq;
using Telerik.Windows.Data;
using Telerik.Windows.Controls;
using Telerik.Windows.Documents;
using Telerik.Windows.Documents.Model;
using Telerik.Windows.Documents.Layout;
using Telerik.Windows.Documents.FormatProviders.Pdf;

namespace BRIROTOR.ContentPages
{
    public partial class DailyActivity : Page
    {
        /// <summary>
        /// Holds the detail total of the last finished run; it is assigned only at the end of a
        /// successful completion.
        /// </summary>
        public decimal totalfeeamount = 0;
        /// <summary>
        /// Sum of user fees from the last run. It is assigned before the sentinel total rows are
        /// built, so spaceItem2 and spaceItem6 read the current run's value.
        /// </summary>
        public decimal totaluserfeeamount = 0;
        /// <summary>
        /// Becomes true when CreateDocument builds a header row pass for the detail grid.
        /// </summary>
        public bool printedOnce = false;
        public DailyActivityThread daThreadObj;
        /// <summary>
        /// Shared with every DailyActivityThread this page creates. Button_Print fills its dates
        /// and customer, completion reads its invoice list and metric-ton text, and completion
        /// stores the merged file path in it.
        /// </summary>
        public DailyActivityThreadData threadData;
        public Thread DAThread;
        /// <summary>
        /// Created and shown in Button_Print and closed in GetDAReportDataCompleted, so both
        /// callbacks need a prior print click to find a window here.
        /// </summary>
        private radProgress progress;
        /// <summary>
        /// Last text a customer search ran for, so repeated key-ups with unchanged text do not
        /// refilter the list.
        /// </summary>
        string previousSearchText = "";
        /// <summary>
        /// Copied from threadData on completion; CreateDocument prints it under the table only when
        /// it is not empty.
        /// </summary>
        public string totalmetrictons = "";

        /// <summary>
        /// Both date pickers start at the current time. Every service point starts selected, which
        /// completion treats as all service points. The summary grid is bound to an empty list so
        /// it starts with no rows.
        /// </summary>
        public DailyActivity()
        {
            InitializeComponent();
            threadData = new DailyActivityThreadData();
            DailyReportGrid.DataContext = App.myGlobals;
            startDate.SelectedDate = DateTime.Now;
            endDate.SelectedDate = DateTime.Now;
            CategoryListBox.ItemsSource = App.myGlobals.servicePointList.OrderBy(x => x.FullAddress.City);
            CategoryListBox.SelectAll();
            custList.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);

            List<DailyActivitySummaryData> searchDaSummaryList = new List<DailyActivitySummaryData>();
            reportSummaryGrid.ItemsSource = searchDaSummaryList;
            reportSummaryGrid.Rebind();
        }

        #region Select or deselect all

        private void SelectAllBtn_Click(object sender, RoutedEventArgs e)
        {
            CategoryListBox.SelectAll();
        }

        /// <summary>
        /// With nothing selected, completion falls back to every invoice, the same as with all
        /// points selected.
        /// </summary>
        private void ClearAllBtn_Click(object sender, RoutedEventArgs e)
        {
            CategoryListBox.SelectedItems.Clear();
        }

        #endregion

        #region Program Logic

        /// <summary>
        /// The state's text is shown as given while gathering; the "Finished" state switches the
        /// window to the building message.
        /// </summary>
        public void UpdateProgress(object state)
        {
            if (state.ToString() == "Finished")
                progress.UpdateProgressMessage("Building Report. This will take some time.", "Please Wait...");
            else
                progress.UpdateProgressMessage("Gathering Data", state.ToString());
        }

        /// <summary>
        /// Only the "Finished" state builds the report; any other state closes the progress window
        /// and alerts. isThreadAlive is cleared first and set true again only after the print
        /// thread starts.
        /// </summary>
        public void GetDAReportDataCompleted(object state)
        {
            var grid = new List<DailyActivityData>();
            List<DailyActivitySummaryData> summaryGrid = new List<DailyActivitySummaryData>();
            threadData.isThreadAlive = false;

            if (state.ToString() == "Finished")
            {
                try
                {
                    List<POCO_Entities.Invoice> invList = threadData.invList;
                    List<POCO_Entities.Invoice> tempList = new List<POCO_Entities.Invoice>();
                    totalmetrictons = threadData.totalMetricTons;

                    // A partial selection keeps invoices of the chosen service points and drops
                    // those whose inspection is imported. Selecting none or all takes every
                    // invoice unfiltered, imported ones included.
                    if (CategoryListBox.SelectedItems.Count > 0 && CategoryListBox.SelectedItems.Count != CategoryListBox.Items.Count)
                    {
                        servicePts.Text = "For Service Point(s): ";
                        List<POCO_Entities.ServicePoint> serviceItems = new List<POCO_Entities.ServicePoint>();
                        serviceItems = CategoryListBox.SelectedItems.Cast<POCO_Entities.ServicePoint>().ToList();
                        int count = 0;
                        foreach (var sp in serviceItems)
                        {
                            tempList.AddRange(invList.Where(i => i.ServicePointId == sp.ServicePointId && (i.Inspection == null || i.Inspection.IsImported == false)).ToList());
                            servicePts.Text += " " + sp.Name + ",";
                            // C# gives a negative remainder for a negative left side. The first
                            // name always gets a newline, because count is 0. After that, a break
                            // comes only once the length exceeds 155 times the breaks so far. For
                            // example, with count 1 a length of 60 gives -95 and no break, while
                            // 170 gives 15 and a break.
                            if ((servicePts.Text.Length - (count * 155)) % 155 >= 1)
                            {
                                count++;
                                servicePts.Text += Environment.NewLine;
                            }
                        }
                        servicePts.Text = servicePts.Text.ToString().TrimEnd(',');
                        servicePtsSum.Text = servicePts.Text;
                    }
                    else
                    {
                        // tempList refers to the same list as invList here; it is not a copy.
                        tempList = invList;
                        servicePts.Text = "For All Service Points";
                    }

                    printDate.Content = "Report Printed on " + DateTime.Now.ToString("G");
                    printSumDate.Content = "Report Printed on " + DateTime.Now.ToString("G");
                    titleDate.Content = "Daily Activity Report for " + startDate.SelectedDate.Value.ToString("d") + " to " + endDate.SelectedDate.Value.ToString("d");
                    titleSumDate.Content = "Daily Activity Summary Report for " + startDate.SelectedDate.Value.ToString("d") + " to " + endDate.SelectedDate.Value.ToString("d");

                    decimal totalFee = 0;
                    decimal totalUFee = 0;
                    // For Summary
                    var quantityByFeeAndPrice = new Dictionary<KeyValuePair<int, decimal>, decimal>();
                    // Barge-type lines are counted apart. bargesByFee sums estimated barge counts
                    // and bargeAmountByFee sums billed totals, both keyed by fee definition id.
                    // All other lines sum Quantity under a (fee id, price) key, so one fee billed
                    // at two prices yields two summary rows.
                    var bargesByFee = new Dictionary<int, double>();
                    var bargeAmountByFee = new Dictionary<int, decimal>();

                    foreach (var currentInv in tempList)
                    {
                        // An invoice with an inspection counts only when the inspection is both
                        // proofed and printed; a null flag counts as not set. Invoices without an
                        // inspection always pass.
                        if (currentInv.Inspection != null && (currentInv.Inspection.BoolProofed != true || currentInv.Inspection.BoolPrinted != true)) continue;

                        foreach (var lineItem in currentInv.InvoiceLineItems)
                        {
                            // isSet marks a line handled as a barge fee. It decides whether the
                            // line skips the quantity dictionary and whether its detail amount is
                            // TotalAmount or Price times Quantity.
                            bool isSet = false;
                            var keyPair = new KeyValuePair<int, decimal>(lineItem.FeeDefinitionId, lineItem.Price);
                            decimal fee = 0;
                            // When the earlier barge conditions hold, the test below reads
                            // feeItem.FeeName. A fee id absent from feeList then throws, and the
                            // outer catch handles it.
                            var feeItem = App.myGlobals.feeList.Where(x => x.FeeDefinitionId == lineItem.FeeDefinitionId).FirstOrDefault();

                            // approximating # of barges
                            if (currentInv.Inspection != null && lineItem.Units == "BU" && currentInv.Inspection.Bushels != null && feeItem.FeeName.Contains("Barge") && currentInv.Inspection.Bushels > 0)
                            {
                                if (bargesByFee.ContainsKey(lineItem.FeeDefinitionId))
                                {
                                    // Bushels are divided by 1000 and rounded up: 2500 gives 2
                                    // plus 1 for the remainder, so 3. 3000 gives exactly 3, and 1
                                    // gives 1.
                                    int barges = (int)((double)currentInv.Inspection.Bushels / 1000);
                                    if (((double)currentInv.Inspection.Bushels % 1000) > 0) barges += 1;
                                    bargesByFee[lineItem.FeeDefinitionId] += barges;
                                    isSet = true;
                                }
                                else
                                {
                                    int barges = (int)((double)currentInv.Inspection.Bushels / 1000);
                                    if (((double)currentInv.Inspection.Bushels % 1000) > 0) barges += 1;
                                    bargesByFee.Add(lineItem.FeeDefinitionId, barges);
                                    isSet = true;
                                }

                                // add amount to amount dictionary
                                if (bargeAmountByFee.ContainsKey(lineItem.FeeDefinitionId))
                                {
                                    bargeAmountByFee[lineItem.FeeDefinitionId] += lineItem.TotalAmount;
                                    isSet = true;
                                }
                                else
                                {
                                    bargeAmountByFee.Add(lineItem.FeeDefinitionId, lineItem.TotalAmount);
                                    isSet = true;
                                }
                            }

                            // increase count
                            if (!isSet)
                            {
                                // Non-barge lines add their Quantity under their (fee id, price)
                                // key; the summary later multiplies that sum by the key's price.
                                if (quantityByFeeAndPrice.ContainsKey(keyPair))
                                    quantityByFeeAndPrice[keyPair] += lineItem.Quantity;
                                else
                                    quantityByFeeAndPrice.Add(keyPair, lineItem.Quantity);
                            }

                            // Build actual report grid
                            var newItem = new DailyActivityData();
                            newItem.transCode = lineItem.InvoiceLineItemId;
                            if (currentInv.Inspection != null)
                            {
                                newItem.panTix = currentInv.Inspection.PanTicketNumber;
                                newItem.cert = currentInv.Inspection.CertificateNumber;

                                // The customer name comes from the inspection's customer config.
                                // The cached full config list is tried first, then a WCF call with
                                // the active session id, made for each line item whose config is
                                // not cached. If both miss, customer stays unset.
                                POCO_Entities.CustomerConfig cc = App.myGlobals.custconfigListALL.Where(c => c.CustomerConfigId == currentInv.Inspection.CustomerConfigId).FirstOrDefault();
                                if (cc != null)
                                    newItem.customer = cc.Name;
                                else
                                {
                                    cc = App.WCFClient.getCustomerConfig(currentInv.Inspection.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                                    if (cc != null)
                                        newItem.customer = cc.Name;
                                }
                            }
                            else
                            {
                                // Invoices without an inspection match the invoice's CustomerId
                                // against the customer list instead.
                                var cust = App.myGlobals.customerList.Where(c => c.CustomerId == currentInv.CustomerId).FirstOrDefault();
                                if (cust != null)
                                    newItem.customer = cust.Name;
                            }

                            newItem.identification = lineItem.Identification;

                            // Grain shows the abbreviation matched by id; with no match, grain
                            // stays unset.
                            var abb = App.myGlobals.accAbbreviationList.Where(a => a.ACCAbbreviationId == lineItem.ACCAbbreviationId).FirstOrDefault();
                            if (abb != null)
                                newItem.grain = abb.Abbreviation;

                            newItem.feeDescription = lineItem.Description;
                            // Barge lines show and total the stored TotalAmount. Other lines
                            // recompute Price times Quantity: price 1.50 and quantity 4 add 6.00
                            // to totalFee.
                            if (isSet)
                            {
                                totalFee += lineItem.TotalAmount;
                                fee += lineItem.TotalAmount;
                                newItem.Amount = lineItem.TotalAmount.ToString("C");
                            }
                            else
                            {
                                newItem.Amount = (lineItem.Price * lineItem.Quantity).ToString("C");
                                totalFee += (lineItem.Price * lineItem.Quantity);
                                fee += (lineItem.Price * lineItem.Quantity);
                            }

                            // Only a non-null, non-zero user fee is added and marked "*". The "*"
                            // matches the detail footer "*CALLENIX User Fee Included".
                            if (lineItem.UserFeeAmount != 0 || lineItem.UserFeeAmount == null)
                            {
                                if (lineItem.UserFeeAmount != null)
                                {
                                    // The enclosing test already excludes null, so the ?? 0 only
                                    // converts the nullable sum back to decimal.
                                    totalUFee = (totalUFee + lineItem.UserFeeAmount) ?? 0;
                                    newItem.userfee = "*";
                                }
                            }

                            grid.Add(newItem);
                        }
                    }

                    // add some space because we need to make sure this shows last
                    DailyActivityData spaceItem = new DailyActivityData();
                    // The three sentinel rows go last because reportGrid is sorted by customer.
                    // Their runs of z ending in x, y and z order them: blank spacer, fee total,
                    // user-fee total. AddCellValue blanks these customer strings and the 999...
                    // transCodes when rendering.
                    spaceItem.Amount = totalFee.ToString("C");
                    spaceItem.cert = "";
                    spaceItem.customer = "zzzzzzzzzzzzzy";
                    spaceItem.date = DateTime.Now;
                    spaceItem.feeDescription = "Totals:";
                    spaceItem.grain = "";
                    spaceItem.identification = "";
                    spaceItem.panTix = "";
                    spaceItem.transCode = 9999999999998;

                    DailyActivityData spaceItem3 = new DailyActivityData();
                    spaceItem3.Amount = "";
                    spaceItem3.cert = "";
                    spaceItem3.customer = "zzzzzzzzzzzzzx";
                    spaceItem3.date = DateTime.Now;
                    spaceItem3.feeDescription = "";
                    spaceItem3.grain = "";
                    spaceItem3.identification = "";
                    spaceItem3.panTix = "";
                    spaceItem3.transCode = 9999999999997;

                    // Assigned here so spaceItem2 and spaceItem6 read this run's total; the same
                    // value is assigned again after binding.
                    totaluserfeeamount = totalUFee;
                    DailyActivityData spaceItem2 = new DailyActivityData();
                    spaceItem2.Amount = totaluserfeeamount.ToString("C");
                    spaceItem2.cert = "";
                    spaceItem2.customer = "zzzzzzzzzzzzzz";
                    spaceItem2.date = DateTime.Now;
                    spaceItem2.feeDescription = "Total User Fees:";
                    spaceItem2.grain = "";
                    spaceItem2.identification = "";
                    spaceItem2.panTix = "";
                    spaceItem2.transCode = 9999999999999;

                    // The customer sort decides their final position, whatever the order they are
                    // added in.
                    grid.Add(spaceItem3);
                    grid.Add(spaceItem);
                    grid.Add(spaceItem2);

                    decimal sumTotalFee = 0;
                    DailyActivitySummaryData item;

                    // Each (fee id, price) key becomes one summary row priced at the key's price.
                    // For example, a key with price 2.00 and summed quantity 5 gives amount 10.00.
                    // SingleOrDefault throws when feeList holds the id twice, and a missing id
                    // leaves feeItem null; both end in the outer catch.
                    foreach (var myInt in quantityByFeeAndPrice.Keys)
                    {
                        var feeItem = App.myGlobals.feeList.Where(f => f.FeeDefinitionId == myInt.Key).SingleOrDefault();
                        item = new DailyActivitySummaryData();
                        item.transCode = feeItem.RuleNumber;
                        item.qty = quantityByFeeAndPrice[myInt].ToString();
                        item.feeDescription = feeItem.FeeName;
                        item.feeUnits = feeItem.Units + " @";
                        item.price = myInt.Value.ToString("C");
                        item.Amount = myInt.Value * quantityByFeeAndPrice[myInt];
                        sumTotalFee += item.Amount;

                        summaryGrid.Add(item);
                    }

                    // Barge rows take the barge count as quantity, the fee definition's own Amount
                    // as price and the summed billed totals as amount. Price times quantity
                    // therefore need not equal the amount shown.
                    foreach (var myInt in bargesByFee.Keys)
                    {
                        var feeItem = App.myGlobals.feeList.Where(f => f.FeeDefinitionId == myInt).SingleOrDefault();
                        item = new DailyActivitySummaryData();
                        item.transCode = feeItem.RuleNumber;
                        item.qty = bargesByFee[myInt].ToString();
                        item.feeDescription = feeItem.FeeName;
                        item.feeUnits = feeItem.Units + " @";
                        item.price = feeItem.Amount.Value.ToString("C");
                        item.Amount = bargeAmountByFee[myInt];
                        sumTotalFee += item.Amount;

                        summaryGrid.Add(item);
                    }

                    // Summary spacers use transCodes 9999999999998 and 9999999999999, so the
                    // transCode sort puts them after fee rows with smaller rule numbers.
                    // spaceItem4 and spaceItem5 share a code, and the stable OrderBy keeps
                    // spaceItem4 first. spaceItem4's Amount is blanked by AddCellValue when it
                    // appears as $9,999,999,999,998.00.
                    DailyActivitySummaryData spaceItem4 = new DailyActivitySummaryData();
                    spaceItem4.transCode = 9999999999998;
                    spaceItem4.qty = "";
                    spaceItem4.feeDescription = "";
                    spaceItem4.Amount = 9999999999998;
                    spaceItem4.feeUnits = "";

                    DailyActivitySummaryData spaceItem5 = new DailyActivitySummaryData();
                    spaceItem5.transCode = 9999999999998;
                    spaceItem5.qty = "";
                    spaceItem5.feeDescription = "";
                    spaceItem5.price = "Totals:";
                    spaceItem5.feeUnits = "";
                    // The Totals row carries totalFee, the detail total, not a sum of the summary
                    // rows.
                    spaceItem5.Amount = totalFee;

                    DailyActivitySummaryData spaceItem6 = new DailyActivitySummaryData();
                    spaceItem6.transCode = 9999999999999;
                    spaceItem6.qty = "";
                    spaceItem6.feeUnits = "";
                    spaceItem6.feeDescription = "";
                    spaceItem6.price = "Total User Fees:";
                    spaceItem6.Amount = totaluserfeeamount;

                    summaryGrid.Add(spaceItem4);
                    summaryGrid.Add(spaceItem5);
                    summaryGrid.Add(spaceItem6);

                    // The summary grid binds to an anonymous projection sorted by transCode, so
                    // its columns bind by these property names.
                    reportSummaryGrid.ItemsSource = summaryGrid.Select(x => new
                    {
                        x.transCode,
                        x.price,
                        x.qty,
                        x.feeDescription,
                        x.Amount,
                        x.feeUnits
                    }).OrderBy(x => x.transCode);
                    reportSummaryGrid.Rebind();

                    // Sorting by customer and then grain groups each customer's lines and moves
                    // the sentinel rows to the end.
                    reportGrid.ItemsSource = grid.OrderBy(x => x.customer).ThenBy(x => x.grain);
                    reportGrid.Rebind();

                    totalfeeamount = totalFee;
                    totaluserfeeamount = totalUFee;
                    totalUserFees.Content = "User Fees Included in the above total. " + totalUFee.ToString("C");
                }
                catch (Exception ex)
                {
                    // Any failure while building rows, whether a lookup, a cast or the WCF call,
                    // logs, alerts, closes the progress window and returns before any PDF is
                    // written.
                    App.myGlobals.logger.LogDebug("ERROR: Unable to connect to WCF service.", ex);
                    RadWindow.Alert(new DialogParameters { Content = "ERROR: Unable to create Daily Activity Report. ", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    progress.Close();
                    return;
                }

                // The summary document is paged, measured at the maximum size and arranged to its
                // desired size. Only then are its footer attached and its fields updated.
                var sumDoc = CreateDocument(reportSummaryGrid);
                sumDoc.LayoutMode = DocumentLayoutMode.Paged;
                sumDoc.Measure(RadDocument.MAX_DOCUMENT_SIZE);
                sumDoc.Arrange(new RectangleF(PointF.Empty, sumDoc.DesiredSize));
                sumDoc.Sections.First.Footers.Default = GetFooterDocument(true);
                sumDoc.UpdateAllFields(FieldDisplayMode.Result);

                PdfFormatProvider pdfFormatProvider = new PdfFormatProvider();
                // The file name uses only the day of the month, so FileMode.Create overwrites any
                // file left from an earlier run on the same day number.
                using (Stream output = File.Open(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\ReportSummary" + DateTime.Now.Day + ".pdf", FileMode.Create))
                {
                    pdfFormatProvider.Export(sumDoc, output);
                }
                // The summary file is added first and the detail file second, so summary pages
                // lead the merged PDF.
                PDFCreation.MergeEx pdfMerge = new PDFCreation.MergeEx();
                pdfMerge.DestinationFile = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\DailyActivity" + DateTime.Now.ToString("mmddyyyyhhmmss") + ".pdf";

                // A failure adding the file is swallowed, and the merge goes on without it.
                try
                {
                    pdfMerge.AddFile(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\ReportSummary" + DateTime.Now.Day + ".pdf");
                }
                catch (Exception Exc)
                {
                    Exc.ToString();
                }

                // IsChecked is a nullable bool. Unchecked gives !false == true and builds the
                // detail pages, while checked or null skip them.
                if (!printSummaryOnly.IsChecked == true)
                {
                    var doc = CreateDocument(reportGrid);
                    doc.LayoutMode = DocumentLayoutMode.Paged;
                    doc.Measure(RadDocument.MAX_DOCUMENT_SIZE);
                    doc.Arrange(new RectangleF(PointF.Empty, doc.DesiredSize));
                    // Only the detail document gets a page header, because CreateDocument keeps a
                    // header row in the table only for the summary.
                    doc.Sections.First.Headers.Default = GetHeaderDocument(reportGrid);
                    doc.Sections.First.Footers.Default = GetFooterDocument(false);
                    doc.UpdateAllFields(FieldDisplayMode.Result);

                    PdfFormatProvider pdfFormatProvider2 = new PdfFormatProvider();
                    using (Stream output = File.Open(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\Report" + DateTime.Now.Day + ".pdf", FileMode.Create))
                    {
                        pdfFormatProvider2.Export(doc, output);
                    }

                    try
                    {
                        pdfMerge.AddFile(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\Report" + DateTime.Now.Day + ".pdf");
                    }
                    catch (Exception Exc)
                    {
                        Exc.ToString();
                    }
                }

                // The progress window closes before the merge runs. The merged file's path goes
                // into threadData, and a new DailyActivityThread runs printReport on a background
                // STA thread, as WPF objects require. Any exception in this block is swallowed.
                try
                {
                    progress.Close();
                    pdfMerge.Execute();
                    threadData.fileLocation = pdfMerge.DestinationFile;

                    daThreadObj = new DailyActivityThread(this.threadData, this);
                    DAThread = new Thread(daThreadObj.printReport);
                    DAThread.SetApartmentState(ApartmentState.STA);
                    DAThread.IsBackground = true;
                    DAThread.Name = "DailyActivityThread";
                    threadData.DailyActivityThread = DAThread;
                    DAThread.Start();
                    threadData.isThreadAlive = true;
                    pdfMerge.DeleteTempFiles();
                }
                catch (Exception Exc) { Exc.ToString(); }
                // Collapsed here, while Button_Print uses Hidden, so after a run the grids also
                // give up their layout space.
                gridStackPanel.Visibility = Visibility.Collapsed;

                return;
            }

            // Reached for any state other than "Finished": no report or file is produced.
            progress.Close();
            RadWindow.Alert(new DialogParameters { Content = "Internet connection lost - Could not generate report.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
        }

        /// <summary>
        /// Starts a report run. A missing end date takes the start date, the start is cut to
        /// midnight, and dates and customer go into threadData before a background thread runs
        /// getInvoices with this page. An exception before the progress window is created, such as
        /// a missing start date, is swallowed and nothing starts.
        /// </summary>
        void Button_Print(object sender, RoutedEventArgs e)
        {
            gridStackPanel.Visibility = Visibility.Hidden;

            try
            {
                if (endDate.SelectedDate == null)
                    endDate.SelectedDate = startDate.SelectedDate.Value;

                var tempDate = startDate.SelectedDate.Value;
                // Only the start is truncated; the end date is passed with whatever time the
                // picker holds.
                DateTime sDate = new DateTime(tempDate.Year, tempDate.Month, tempDate.Day, 0, 0, 0, 0);

                threadData.endDate = endDate.SelectedDate.Value;
                threadData.startDate = sDate;
                // With no customer selected, null is passed.
                threadData.selectedCustomer = (POCO_Entities.CustomerConfig)custList.SelectedItem;

                progress = new radProgress("Gathering Data...", String.Empty);
                progress.Owner = App.myGlobals.BRIROTORMainWindow;
                progress.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                progress.Show();
                progress.Activate();

                daThreadObj = new DailyActivityThread(this.threadData, this);
                // This gathering thread keeps the default apartment state, unlike the STA print
                // thread created on completion.
                DAThread = new Thread(daThreadObj.getInvoices);
                DAThread.IsBackground = true;
                DAThread.Name = "DailyActivityThread";
                threadData.DailyActivityThread = DAThread;
                DAThread.Start();
                threadData.isThreadAlive = true;
            }
            catch { }
        }

        /// <summary>
        /// Builds the detail PDF's page header as its own RadDocument. It holds a printed-on line
        /// with a page field, the title, the service points and customer, a bold column-title line
        /// and a tiny dot paragraph. grid.Name chooses between the summary and detail title
        /// wording.
        /// </summary>
        private Header GetHeaderDocument(RadGridView grid)
        {
            Header header = new Header();

            Table table = new Table();
            RadDocument document = new RadDocument();

            Section section3 = new Section();
            Paragraph paragraph = new Paragraph();
            Paragraph paragraph2 = new Paragraph();
            Paragraph paragraph3 = new Paragraph();
            Paragraph paragraph4 = new Paragraph();
            Paragraph paragraphMetricTons = new Paragraph();
            Paragraph myParagraph = new Paragraph();

            paragraph.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;
            paragraph4.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;
            paragraph4.RightIndent = 0;

            paragraphMetricTons.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;

            paragraph.FontSize = 9;
            myParagraph.FontSize = 10;
            myParagraph.SpacingAfter = 0;

            paragraph3.SpacingAfter = 0;
            paragraph3.FontSize = 12;
            paragraph4.FontSize = 6;
            paragraph4.SpacingBefore = 0;
            paragraphMetricTons.FontSize = 12;

            // add header block and span (printed on, export date)
            section3.Blocks.Add(paragraph);

            // add header block and span (main title from wpf)
            section3.Blocks.Add(paragraph2);

            // add header block and span (title dates and customer)
            section3.Blocks.Add(paragraph3);

            // add header block and span (grid titles)
            section3.Blocks.Add(myParagraph);

            section3.Blocks.Add(paragraph4);
            // Padding order is left, top, right, bottom, so this header reserves 100 at the
            // bottom.
            document.SectionDefaultPageMargin = new Padding(0, 0, 0, 100);

            // These settings replace the font size 9 set above; the printed-on line is
            // right-aligned and indented 100 from the right.
            paragraph.FontSize = 10;
            paragraph.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;
            paragraph.RightIndent = 100;

            Span span0 = new Span();
            // The column titles are one fixed string whose runs of spaces place each title, so
            // changing detail column widths in CreateDocument means adjusting this text too.
            span0.Text = "Trans. #    PT. #       Cert. #           Customer                          Identification                             Grain   Fee Description            Fee";
            span0.FontSize = 10;
            span0.FontWeight = FontWeights.Bold;
            myParagraph.Inlines.Add(span0);

            if (grid.Name != "reportSummaryGrid")
                table.CellPadding = new Padding(1, 0, 1, 0);
            else
                table.CellPadding = new Padding(2, 0, 2, 0);

            Span span = new Span();
            span.FontSize = 10;
            span.Text = "Report Printed on " + DateTime.Now.ToString("G") + " ";
            paragraph.Inlines.Add(span);

            if (grid.Name == "reportSummaryGrid")
            {
                Span span2 = new Span();
                span2.Text = "Daily Activity Summary Report for " + startDate.SelectedDate.Value.ToString("d") + " to " + endDate.SelectedDate.Value.ToString("d");
                paragraph2.Inlines.Add(span2);
            }
            else
            {
                Span span2 = new Span();
                span2.Text = "Daily Activity Report for " + startDate.SelectedDate.Value.ToString("d") + " to " + endDate.SelectedDate.Value.ToString("d");
                paragraph2.Inlines.Add(span2);
            }

            Span span1 = new Span();
            span1.Text = servicePts.Text;

            // A selected customer's name is appended after a run of spaces on the service-point
            // line.
            if (custList.SelectedItem != null)
            {
                var customer = (POCO_Entities.CustomerConfig)custList.SelectedItem;
                span1.Text += "                       Customer: " + customer.Name;
            }

            span1.FontSize = 10;
            span1.FontWeight = FontWeights.Bold;
            paragraph3.Inlines.Add(span1);

            Span mySpan = new Span();
            mySpan.FontSize = 6;
            mySpan.Text = ".";
            paragraph4.Inlines.Add(mySpan);

            document.Sections.Add(section3);

            // Must run before the layout-box lookup, because the boxes used to place the caret
            // exist only after measure and arrange.
            document.MeasureAndArrangeInDefaultSize();

            // Takes the last layout box produced for the printed-on span; the caret goes to offset
            // 0 of that box.
            var paragraphInlineAfter = paragraph.Inlines.First.GetAssociatedLayoutBoxes().Last() as Telerik.Windows.Documents.Layout.InlineLayoutBox;

            document.CaretPosition.MoveToInline(paragraphInlineAfter, 0);

            // GetDAReportDataCompleted updates all fields after this header is attached to the
            // document.
            document.InsertField(new PagesNumberField(), Telerik.Windows.Documents.Model.FieldDisplayMode.Result);

            header.Body = document;
            return header;
        }

        #region Print Headers/Footers

        /// <summary>
        /// The detail footer carries the asterisk legend for rows marked "*", while the summary
        /// footer holds only spaces. Its margin reserves 40 at the right.
        /// </summary>
        private Footer GetFooterDocument(bool isSummary)
        {
            Footer footer = new Footer();

            RadDocument document = new RadDocument();
            document.SectionDefaultPageMargin = new Padding(0, 0, 40, 0);

            Section section = new Section();
            document.Sections.Add(section);

            Paragraph paragraph = new Paragraph();
            paragraph.FontSize = 10;
            paragraph.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;
            paragraph.RightIndent = 100;
            section.Blocks.Add(paragraph);

            Span span = new Span();
            span.FontSize = 10;
            if (!isSummary)
                span.Text = "*CALLENIX User Fee Included";
            else
                span.Text = "    ";

            paragraph.Inlines.Add(span);

            document.MeasureAndArrangeInDefaultSize();
            footer.Body = document;

            return footer;
        }

        /// <summary>
        /// Renders a grid into a RadDocument with one table. The summary gets its title paragraphs
        /// and a header row inside the document; the detail gets neither, because its titles come
        /// from the page header. Rows come from grid.Items, and groups are walked recursively when
        /// present. The metric-ton text goes in a right-aligned paragraph after the table.
        /// </summary>
        private RadDocument CreateDocument(RadGridView grid)
        {
            bool isSummary = false;
            var columns = grid.Columns.OfType<GridViewBoundColumnBase>().OrderBy(c => c.DisplayIndex).ToList();

            Table table = new Table();
            RadDocument document = new RadDocument();
            Section section = new Section();

            // Page margins are left 60, top 50, right 10 and bottom 25.
            document.SectionDefaultPageMargin = new Padding(60, 50, 10, 25);

            Paragraph paragraph = new Paragraph();
            Paragraph paragraph2 = new Paragraph();
            Paragraph paragraph3 = new Paragraph();
            Paragraph paragraph4 = new Paragraph();
            Paragraph paragraphMetricTons = new Paragraph();

            paragraph.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;
            paragraph4.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;
            paragraph4.RightIndent = 100;

            paragraphMetricTons.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;

            paragraph.FontSize = 9;
            paragraph3.FontSize = 12;
            paragraph4.FontSize = 12;
            paragraphMetricTons.FontSize = 12;

            if (grid.Name == "reportSummaryGrid")
            {
                // add header block and span (printed on, export date)
                section.Blocks.Add(paragraph);

                // add header block and span (main title from wpf)
                section.Blocks.Add(paragraph2);

                // add header block and span (title dates and customer)
                section.Blocks.Add(paragraph3);
            }

            if (grid.Name != "reportSummaryGrid")
                table.CellPadding = new Padding(2, 0, 2, 0);
            else
                table.CellPadding = new Padding(2, 0, 2, 0);

            if (grid.Name == "reportSummaryGrid")
            {
                Span span2 = new Span();
                span2.Text = "Daily Activity Summary Report for " + startDate.SelectedDate.Value.ToString("d") + " to " + endDate.SelectedDate.Value.ToString("d");
                paragraph2.Inlines.Add(span2);
                isSummary = true;
            }
            else
            {
                Span span2 = new Span();
                span2.Text = "Daily Activity Report for " + startDate.SelectedDate.Value.ToString("d") + " to " + endDate.SelectedDate.Value.ToString("d");
                paragraph2.Inlines.Add(span2);
            }

            Span span3 = new Span();
            span3.Text = servicePts.Text;

            if (custList.SelectedItem != null)
            {
                var customer = (POCO_Entities.CustomerConfig)custList.SelectedItem;
                span3.Text += "                       Customer: " + customer.Name;
            }

            span3.FontSize = 10;
            span3.FontWeight = FontWeights.Bold;
            paragraph3.Inlines.Add(span3);

            Span span4 = new Span();
            if (!String.IsNullOrEmpty(totalmetrictons))
            {
                span4.Text = totalmetrictons;
                span4.FontSize = 10;
                paragraph4.Inlines.Add(span4);
            }

            section.Blocks.Add(table);
            section.Blocks.Add(paragraph4);
            section.Blocks.Add(paragraphMetricTons);
            document.Sections.Add(section);

            if (grid.ShowColumnHeaders)
            {
                TableRow headerRow = new TableRow();

                // fill in empty spaces (if grouping)
                if (grid.GroupDescriptors.Count() > 0)
                {
                    var myEmptyCell = new TableCell();
                    myEmptyCell.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    myEmptyCell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
                    headerRow.Cells.Add(myEmptyCell);
                }

                for (int i = 0; i < columns.Count(); i++)
                {
                    var headerCell = new TableCell();
                    // The opaque white border uses the Dotted style, which AddCellValue checks to
                    // recognise header cells and relabel them. That is why borders are set before
                    // AddCellValue runs.
                    var currentColor = new Color();
                    currentColor.A = 255;
                    currentColor.B = 255;
                    currentColor.G = 255;
                    headerCell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Dotted, currentColor);

                    // Header cells pass the column's UniqueName at position 0, and AddCellValue
                    // maps it to a display label.
                    AddCellValue(headerCell, columns[i].UniqueName, 0, isSummary);

                    // adjust widths
                    if (grid.Name == "reportSummaryGrid")
                    {
                        if (columns[i].Header.ToString() == "Fee Description")
                            columns[i].Width = new GridViewLength(200);
                        if (columns[i].Header.ToString() == "Price")
                            columns[i].Width = new GridViewLength(100);
                        else
                            headerCell.PreferredWidth = new TableWidthUnit(((float)columns[i].ActualWidth) + 25);
                    }
                    else
                    {
                        // Apart from Qty., the named detail columns change the grid column width,
                        // not the header cell. The detail header row is not added to the table
                        // anyway.
                        if (columns[i].Header.ToString() == "Qty.")
                            headerCell.PreferredWidth = new TableWidthUnit(75);
                        else if (columns[i].Header.ToString() == "Fee Description")
                            columns[i].Width = new GridViewLength(95);
                        else if (columns[i].Header.ToString() == "Customer")
                            columns[i].Width = new GridViewLength(155);
                        else if (columns[i].Header.ToString() == "Cert.#")
                            columns[i].Width = new GridViewLength(75);
                        else if (columns[i].Header.ToString() == "Amount")
                            columns[i].Width = new GridViewLength(61);
                        else if (columns[i].Header.ToString() == "PT.#")
                            columns[i].Width = new GridViewLength(46);
                        else if (columns[i].Header.ToString() == "Grain")
                            columns[i].Width = new GridViewLength(37);
                        else if (columns[i].Header.ToString() == "Identification")
                            columns[i].Width = new GridViewLength(190);
                        else if (columns[i].Header.ToString() == "Trans. #")
                            columns[i].Width = new GridViewLength(58);
                        else
                            headerCell.PreferredWidth = new TableWidthUnit((float)columns[i].ActualWidth);
                    }

                    headerRow.Cells.Add(headerCell);
                }

                if (grid.Name != "reportSummaryGrid")
                    printedOnce = true;

                // Only the summary keeps the header row in its table.
                if (isSummary)
                    table.Rows.Add(headerRow);
            }

            if (grid.Name == "reportSummaryGrid")
            {
                if (grid.Items.Groups != null)
                {
                    for (int i = 0; i < grid.Items.Groups.Count(); i++)
                        AddGroupRow(table, grid.Items.Groups[i] as QueryableCollectionViewGroup, columns, grid);
                }
                else
                    AddDataRows(table, grid.Items, columns, grid);
            }
            else
            {
                // The summary reads all of grid.Items at once. Here each pass moves the pager to
                // page i and rebinds, so it adds only that page's items, and the grid is left on
                // the last page.
                for (int i = 0; i < radDataPager1.PageCount; i++)
                {
                    grid.Items.MoveToPage(i);
                    grid.Rebind();

                    if (grid.Items.Groups != null)
                    {
                        for (int j = 0; j < grid.Items.Groups.Count(); j++)
                            AddGroupRow(table, grid.Items.Groups[j] as QueryableCollectionViewGroup, columns, grid);
                    }
                    else
                        AddDataRows(table, grid.Items, columns, grid);
                }
            }

            document.MeasureAndArrangeInDefaultSize();
            return document;
        }

        /// <summary>
        /// Writes one table row per item: an indent cell when grouping, then one cell per column
        /// holding that column's value as text, or empty for null. The cell count before each cell,
        /// indent included, is the position AddCellValue uses for alignment and trimming.
        /// </summary>
        private void AddDataRows(Table table, System.Collections.IList items, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            bool isSummary = false;
            if (grid.Name == "reportSummaryGrid")
                isSummary = true;

            for (int i = 0; i < items.Count; i++)
            {
                TableRow row = new TableRow();

                // fill in empty spaces (if grouping)
                if (grid.GroupDescriptors.Count() > 0)
                {
                    var myEmptyCell = new TableCell();
                    myEmptyCell.PreferredWidth = new TableWidthUnit(grid.GroupDescriptors.Count() * 20);
                    myEmptyCell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
                    row.Cells.Add(myEmptyCell);
                }

                // write data out
                for (int j = 0; j < columns.Count(); j++)
                {
                    TableCell cell = new TableCell();
                    object value = columns[j].GetValueForItem(items[i]);
                    var myCount = row.Cells.Count;

                    AddCellValue(cell, value != null ? value.ToString() : string.Empty, myCount, isSummary);

                    // Set after AddCellValue, so the Dotted header check there never matches a
                    // data cell.
                    cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
                    cell.PreferredWidth = new TableWidthUnit((float)columns[j].ActualWidth);
                    row.Cells.Add(cell);
                }

                table.Rows.Add(row);
            }
        }

        /// <summary>
        /// Writes a group caption row: an indent for the nesting level, then one spanning cell.
        /// That cell holds the key and each aggregate's formatted value as separate paragraphs. The
        /// method then recurses into subgroups or writes the group's items.
        /// </summary>
        private void AddGroupRow(Table table, QueryableCollectionViewGroup group, IList<GridViewBoundColumnBase> columns, RadGridView grid)
        {
            TableRow row = new TableRow();
            bool isSummary = false;

            if (grid.Name == "reportSummaryGrid")
                isSummary = true;

            // Determine the group level according to the parent groups count
            int groupLevel = GetGroupLevel(group);

            // fill in empty spaces (if grouping)
            if (groupLevel > 0)
            {
                var myEmptyCell = new TableCell();
                myEmptyCell.PreferredWidth = new TableWidthUnit(groupLevel * 20);
                myEmptyCell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
                row.Cells.Add(myEmptyCell);
            }

            TableCell cell = new TableCell();

            cell.Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.Single, new Color());
            // With 8 columns and grouping, a top-level group has no indent cell and spans 9, while
            // a nested group has an indent cell plus a span of 8.
            cell.ColumnSpan = columns.Count() + (grid.GroupDescriptors.Count() > 0 ? 1 : 0) - (groupLevel > 0 ? 1 : 0);
            AddCellValue(cell, group.Key != null ? group.Key.ToString() : string.Empty, 0, isSummary);

            foreach (AggregateResult result in group.AggregateResults)
            {
                AddCellValue(cell, result.FormattedValue != null ? result.FormattedValue.ToString() : string.Empty, 0, isSummary);
            }

            row.Cells.Add(cell);
            table.Rows.Add(row);

            if (group.HasSubgroups)
            {
                for (int i = 0; i < group.Subgroups.Count(); i++)
                {
                    AddGroupRow(table, group.Subgroups[i] as QueryableCollectionViewGroup, columns, grid);
                }
            }
            else
            {
                // AddDataRows already writes every item in the group, so it is called once.
                AddDataRows(table, group.Items, columns, grid);
            }
        }

        /// <summary>
        /// Adds one paragraph of text to the cell, with alignment and trimming chosen by count, the
        /// cell's position in its row. In the summary, positions 4 and 5 are right-aligned; in the
        /// detail, position 7. Header and group cells always pass 0.
        /// </summary>
        private void AddCellValue(TableCell cell, string value, int count, bool isSummary)
        {
            Paragraph paragraph = new Paragraph();
            paragraph.FontSize = 10;

            if (isSummary)
            {
                if (count == 4 || count == 5)
                    paragraph.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;
                else
                    paragraph.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Left;
            }
            else
            {
                if (count == 7)
                    paragraph.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Right;
                else
                    paragraph.TextAlignment = Telerik.Windows.Documents.Layout.RadTextAlignment.Left;
            }


            cell.Blocks.Add(paragraph);
            Span span = new Span();
            span.FontSize = 10;

            // At position 7, a percent sign becomes a space and the paragraph gets 1 of spacing
            // after.
            if (count == 7 && value.Contains("%"))
            {
                value = value.Replace("%", " ");
                paragraph.SpacingAfter = 1;
            }

            span.Text = value;

            // Position 3 blanks the three sentinel customer names. Names of 27 or more characters
            // are cut to 24 without an ellipsis, while names of 25 or 26 characters stay whole.
            if (count == 3)
            {
                if (span.Text == "zzzzzzzzzzzzzz")
                    span.Text = "";
                if (span.Text == "zzzzzzzzzzzzzy")
                    span.Text = "";
                if (span.Text == "zzzzzzzzzzzzzx")
                    span.Text = "";

                if (span.Text.Length >= 27)
                    span.Text = span.Text.Substring(0, 24);
            }

            // totals for user/total fee
            if (count == 0 && span.Text == "9999999999999")
                span.Text = "";

            if (count == 0 && span.Text == "9999999999998")
                span.Text = "";

            if (count == 0 && span.Text == "9999999999997")
                span.Text = "";

            // amount 
            if (count == 5 && span.Text == "$9,999,999,999,998.00")
                span.Text = "";

            // At position 2, values of 13 or more characters become their first 10 plus "...": a
            // 15-character value prints as 13 characters.
            if (count == 2)
            {
                if (span.Text.Length >= 13)
                    span.Text = span.Text.Substring(0, 10) + "...";
            }

            // summary fee description
            if (count == 4)
            {
                // Applied at position 4 for both grids: values of 40 or more characters become 37
                // plus "...", so exactly 40 characters long.
                if (span.Text.Length >= 40)
                    span.Text = span.Text.Substring(0, 37) + "...";
            }

            // In the detail, position 1 cuts values of 10 or more characters to 7 plus "...".
            if (count == 1 && !isSummary)
            {
                if (span.Text.Length >= 10)
                    span.Text = span.Text.Substring(0, 7) + "...";
            }

            // fee desc (for non-summary)
            if (count == 6 && !isSummary)
            {
                // Values of 16 or more characters become 14 plus "..", so 16 characters long.
                if (span.Text.Length >= 16)
                    span.Text = span.Text.Substring(0, 14) + "..";
            }

            // add header stuff    
            if (cell.Borders.All.Style.Equals(BorderStyle.Dotted))
            {
                // Maps UniqueNames to labels. Unlisted names print unchanged, and the userfee and
                // qty2 headers print blank.
                if (span.Text == "TransNumber")
                    span.Text = "Trans. #";
                if (span.Text == "FeeID")
                    span.Text = "Fee ID";
                if (span.Text == "CertNumber")
                    span.Text = "Cert. #";
                if (span.Text == "grainType")
                    span.Text = "Grain";
                if (span.Text == "feeAmount")
                    span.Text = "Fee";
                if (span.Text == "userfee")
                    span.Text = "";
                if (span.Text == "feeDescription")
                    span.Text = "Fee Description";
                if (span.Text == "qty")
                    span.Text = "Qty";
                if (span.Text == "qty2")
                    span.Text = "";
                if (span.Text == "totalFeeAmount")
                    span.Text = "Total Fee";
                if (span.Text == "PTNumber")
                    span.Text = "PT. #";
                if (span.Text == "CustomerName")
                    span.Text = "Customer";
                if (span.Text == "certId")
                    span.Text = "Identification";

                span.FontWeight = FontWeights.Bold;
            }

            // A failure adding the span is swallowed, leaving an empty paragraph in the cell.
            try { paragraph.Inlines.Add(span); }
            catch { }
        }

        /// <summary>
        /// Counts ancestor groups: a top-level group is 0, its child 1, and a grandchild 2.
        /// </summary>
        private int GetGroupLevel(IGroup group)
        {
            var level = 0;
            var parentGroup = group.ParentGroup;
            while (parentGroup != null)
            {
                parentGroup = parentGroup.ParentGroup;
                level++;
            }

            return level;
        }

        #endregion

        /// <summary>
        /// Filters custList on key-up in its edit box, ignoring case through ToUpper. A customer
        /// matches when its number starts with the text or its name or location contains it. Text
        /// under 3 characters, unchanged text, or the Up and Down keys leave the list as it is.
        /// </summary>
        private void CustomerListKeyUp(object sender, RoutedEventArgs e)
        {
            TextBox textEdit = e.OriginalSource as TextBox;

            if (textEdit != null)
            {
                string searchText = custList.Text;
                Key key = ((KeyEventArgs)e).Key;

                // only initiate search if this is a new search with at least 3 chars and it's not a key up or key down event
                if (searchText != null &&
                    searchText.Length >= 3 &&
                    searchText != previousSearchText &&
                    key != Key.Down &&
                    key != Key.Up)
                {
                    previousSearchText = searchText;
                    try
                    {
                        // A deferred LINQ query: it runs each time the combo box enumerates its
                        // source, using the searchText captured here.
                        custList.ItemsSource = App.myGlobals.customerList.Where(
                            c => (c.Number != null && c.Number.ToString().ToUpper().StartsWith(searchText.ToUpper())) ||
                            (c.Name != null && c.Name.ToUpper().Contains(searchText.ToUpper())) ||
                            (c.Location != null && c.Location.ToUpper().Contains(searchText.ToUpper()))
                        ).Select(c => c);
                        // Restores the typed text after the source swap and puts the caret at its
                        // end with nothing selected.
                        custList.Text = searchText;
                        custList.IsDropDownOpen = true;
                        textEdit.SelectionLength = 0;
                        textEdit.CaretIndex = searchText.Length;
                    }
                    catch (NullReferenceException nrex)
                    {
                        // A NullReferenceException during filtering empties the list and is logged
                        // as a warning.
                        custList.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + nrex);
                        return;
                    }
                }
            }
            else
            {
                // Reached when the key-up did not come from a TextBox; the user is told and a
                // warning is logged.
                MessageBox.Show("Error keyup received but could not find the sender object.");
                App.myGlobals.logger.LogWarning("Certificate.xaml.cs: CustomerListKeyUp(): Error: keyup received but could not find the sender object");
                return;
            }
        }

        /// <summary>
        /// When the combo box loses focus with text typed and matches listed, the first item is
        /// selected if nothing is selected or if the selected item's Name differs from the text.
        /// Typing "acm" and leaving therefore selects the first match.
        /// </summary>
        private void custList_LostFocus(object sender, RoutedEventArgs e)
        {
            if (custList.Items.Count > 0 && !String.IsNullOrEmpty(custList.Text))
            {
                if (custList.SelectedItem == null)
                    custList.SelectedIndex = 0;
                else
                {
                    var cust = custList.SelectedItem as POCO_Entities.CustomerConfig;
                    if (cust.Name != custList.Text)
                        custList.SelectedIndex = 0;
                }
            }
        }

        #endregion
    }
}
