/*
 * Builds customer billing statements as PDFs on a worker thread for the PrintStatements2 page,
 * then prints them. DownloadData fetches statements for the selected customers in batches and
 * pairs each one with its CustomerConfig in the shared dataList. PrintData reads that list. For
 * each customer it lays out WPF panels for a summary page and two-column detail pages, renders
 * them to PNG files, has PDFCreator turn them into PDFs and merges them into one file per
 * customer. Each customer file then goes into an email batch, a print batch or both, and the print
 * batch is sent to the printer. Both methods report progress and completion back to the page
 * through its Dispatcher. Intermediate images and PDFs use fixed names in the Personal folder and
 * its certs subfolder, so each customer's files replace the previous customer's.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using POCO_Entities;
using System.ComponentModel;
using System.Threading;
using System.Windows.Media.Imaging;
using System.IO;
using System.Windows.Markup;
using System.Xml;
using PDFCreation;
using O2S.Components.PDFRender4NET;
using System.Drawing.Printing;

namespace BRIROTOR
{

    /// <summary>
    /// Does the work for one statement run: the shared PrintStatementsThreadData carries inputs and
    /// results both ways, and the page is told about progress through its Dispatcher. PrintData
    /// creates StackPanels, TextBlocks and a RenderTargetBitmap, so whatever thread runs it must be
    /// an STA thread, as WPF requires for element creation.
    /// </summary>
    public class PrintStatementsThread
    {
        /// <summary>
        /// Shared with the page. DownloadData fills its reportList and dataList. PrintData reads
        /// dataList, the date range, statementDate and the printer settings, and writes emailSent,
        /// emailBool and isThreadAlive.
        /// </summary>
        public PrintStatementsThreadData statementThreadData;
        /// <summary>
        /// Every call this class makes into the page is queued with Dispatcher.BeginInvoke, so the
        /// page's handlers run on the UI thread after this thread has already moved on.
        /// </summary>
        public ContentPages.PrintStatements2 printStatements;
        public Certificate certificate;

        /// <summary>
        /// Only stores the two references; nothing is fetched or built until DownloadData or
        /// PrintData is called.
        /// </summary>
        public PrintStatementsThread(PrintStatementsThreadData data, ContentPages.PrintStatements2 classInstance)
        {
            this.statementThreadData = data;
            this.printStatements = classInstance;
        }

        /// <summary>
        /// Replaces any earlier results: both lists are cleared first, so a second download never
        /// appends to the first. With no selected customers the do-while body still runs once,
        /// calling the service with an empty ID range, because the offset test comes after the
        /// body.
        /// </summary>
        public void DownloadData()
        {
            try 
            {
                statementThreadData.reportList.Clear();
                statementThreadData.dataList.Clear();

                List<Int32> customerIdList = new List<int>();
                foreach(CustomerConfig x in statementThreadData.selectedCustomers)
                    customerIdList.Add(x.CustomerId);

                // Customer IDs go to the service in batches of five, and offset marks the next
                // unsent position. For example, 12 customers are fetched as 5, then 5, then the
                // remaining 2.
                int offset = 0;
                do
                {
                    // This branch takes the last batch of fewer than five IDs and moves offset
                    // straight to the end. When the count is a multiple of five, this branch is
                    // never entered and the last full batch goes through the else branch.
                    if (customerIdList.Count - offset < 5) 
                    {
                        statementThreadData.reportList.InsertRange(statementThreadData.reportList.Count, App.WCFClient.getAllStatementsbyCustomers(statementThreadData.startDateTime,
                            statementThreadData.endDateTime,
                            customerIdList.GetRange(offset, customerIdList.Count - offset),
                            App.myGlobals.session.ActiveSessionId));
                        offset = customerIdList.Count;
                    }
                    else 
                    {
                        statementThreadData.reportList.InsertRange(statementThreadData.reportList.Count, App.WCFClient.getAllStatementsbyCustomers(statementThreadData.startDateTime,
                            statementThreadData.endDateTime,
                            customerIdList.GetRange(offset, 5),
                            App.myGlobals.session.ActiveSessionId));
                        offset += 5;

                        // Progress is posted only after full batches of five. The lambda reads
                        // reportList.Count when the UI thread runs it, not when it is queued, so
                        // the number shown can already include batches fetched afterwards. The
                        // figure counts statements returned by the service.
                        printStatements.Dispatcher.BeginInvoke(new Action(() => printStatements.UpdateProgress("Gathered "+statementThreadData.reportList.Count+" customer's data out of "+statementThreadData.selectedCustomers.Count)));
                    }
                }
                while (offset < customerIdList.Count);

                // Each statement is paired with the first selected CustomerConfig that has the
                // same CustomerId. If none matches, the pair is stored with a null config.
                foreach(Statement s in statementThreadData.reportList)
                {
                    statementThreadData.dataList.Add(new PrintStatementData(s, statementThreadData.selectedCustomers.Where(x => x.CustomerId == s.CustomerId).FirstOrDefault()));
                }

                // Completion is signalled only after dataList is fully built from reportList.
                printStatements.Dispatcher.BeginInvoke(new Action(() => printStatements.DataDownloadDone("Finished")));
            }
            catch (Exception e)
            {
                // A failure in any batch abandons the whole download. reportList keeps the batches
                // already gathered, dataList stays empty because it is filled only after the loop,
                // and the page is told "Error".
                App.myGlobals.logger.LogError("Error in Print Statements Thread: DownloadData():\r\n" + e.ToString());
                printStatements.Dispatcher.BeginInvoke(new Action(() => printStatements.DataDownloadDone("Error")));
            }
        }

        /// <summary>
        /// Produces, for each customer in dataList, a summary page and detail pages, merges them
        /// into Statement{CustomerId}.pdf, and routes that file by the customer's
        /// PreferredStatementResults. After the loop it merges the print batch, merges email files
        /// plus the print batch into one StatementBatch file, and prints the print batch with the
        /// thread data's printer settings. A failure for one customer is logged and skipped. A
        /// failure in the final merge and print step is logged and reported to the page as "Error".
        /// </summary>
        public void PrintData()
        {
            try
            {
                MergeEx pagestoPrintMerge = new MergeEx();
                MergeEx emailsAndPagestoPrintMerge = new MergeEx();
                // The query is deferred. It sorts when the foreach starts and again each time
                // dataList.Count() is called for the progress message, so every progress update
                // re-enumerates and re-sorts the shared list.
                var dataList = (from x in statementThreadData.dataList
                               orderby x.customerConfig.Name
                               select x);
                // Page sizes are in WPF units. The body gets 912 - 144 = 768 units below a
                // 144-unit header. SaveXAMLToImage hard-codes 672 by 912 separately, so changing
                // these values alone leaves the image size unchanged.
                int width = 672;
                int length = 912;
                int header = 144;
                // pageCount counts customers whose file joins the print batch; it alone decides
                // whether that batch is merged, added to the combined file and printed.
                // emailStatementSent counts customers routed to email.
                int pageCount = 0;
                int emailStatementSent=0;

                // One-based position reported in the progress message. It is advanced only after a
                // customer's files are finished, so skipped customers do not move it.
                int count = 1;
                decimal totalSales = 0;
                decimal totalTotals = 0;
                decimal totalTax = 0;
                int totalCount = 0;
                foreach (PrintStatementData data in dataList)
                {
                    // A failure for one customer is logged here, so the batch moves on to the
                    // next customer without counting this one.
                    try 
                    {
                        
                        // Company config for this customer's inspection company. The same object
                        // is passed to every detail-page PDF and to the summary PDF.
                        InspectionCompanyConfig myInspectionCompany = App.WCFClient.getInspectionCompanyConfig(data.customerConfig.Customer.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                        // One page is the 144-unit header panel stacked above the 768-unit body
                        // panel; the container is what gets rendered to StatementImage.png.
                        StackPanel PrintContainer = new StackPanel();

                        StackPanel HeaderStackPanel = new StackPanel(); 
                            HeaderStackPanel.Orientation = Orientation.Vertical;
                            HeaderStackPanel.Width = width;
                            HeaderStackPanel.Height = header;
                        StackPanel BodyStackPanel = new StackPanel();
                            BodyStackPanel.Orientation = Orientation.Vertical;
                            BodyStackPanel.Width = width;
                            BodyStackPanel.Height = length - header;

                        PrintContainer.Children.Add(HeaderStackPanel);
                        PrintContainer.Children.Add(BodyStackPanel);


                            TextBlock header1 = new TextBlock();
                            header1.FontWeight = FontWeights.Bold;
                            header1.Margin = new Thickness(0);
                            // The account number comes from the global customer list, taking the
                            // first entry that is not obsolete and has this CustomerId. If no such
                            // entry exists, FirstOrDefault returns null and .Number throws, which
                            // the per-customer catch logs before moving on to the next customer.
                            header1.Text = Environment.NewLine + "Statement Printed " + DateTime.Now.ToString("d") + Environment.NewLine + "Account " + App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().Number + Environment.NewLine;
                            HeaderStackPanel.Children.Add(header1);

                            TextBlock addressText = new TextBlock();
                            // Mailing block: name, first address line, an optional second line
                            // written only when Address2 is neither null nor empty, then "City,
                            // State Zip".
                            addressText.Text = App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().Name + Environment.NewLine +
                            App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().FullAddress.Address + Environment.NewLine;
                            if (App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().FullAddress.Address2 != null && App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().FullAddress.Address2 != "")
                                addressText.Text += App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().FullAddress.Address2 + Environment.NewLine;
                            addressText.Text += App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().FullAddress.City + ", " +
                            App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().FullAddress.State + " " + App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().FullAddress.Zip + Environment.NewLine;
                            addressText.TextAlignment = System.Windows.TextAlignment.Left;
                            HeaderStackPanel.Children.Add(addressText);

                            TextBlock header3 = new TextBlock();
                            header3.FontSize = 9;
                            header3.Margin = new Thickness(0,50,25,0);
                            // The statement period comes from the run's start and end dates, while
                            // the statement date is a separate value that the caller supplies.
                            header3.Text = Environment.NewLine + "Services for " + statementThreadData.startDateTime.ToShortDateString() + " to " + statementThreadData.endDateTime.ToShortDateString() + Environment.NewLine + "Statement Date: " + statementThreadData.statementDate.ToShortDateString();
                            header3.TextAlignment = System.Windows.TextAlignment.Left;
                            BodyStackPanel.Children.Add(header3);

                        StackPanel services = new StackPanel();
                        services.Orientation = Orientation.Vertical;

                            // subTotal is the billed amount for the period before tax. CALLENIXTotal
                            // is the part of it that consists of user fees, shown separately on
                            // the page.
                            decimal subTotal = 0.00M, CALLENIXTotal=0.00M;

                        // One entry per invoice line item. These entries become the rows of the
                        // detail pages after being regrouped by grain.
                        List<DailyActivityData> dailyData = new List<DailyActivityData>();
                        // Both dictionaries are keyed by the pair (FeeDefinitionId, Price), so one
                        // fee billed at two prices gives two summary rows. For example, fee 7 at
                        // 2.50 with quantities 3 and 4 becomes one row with quantity 7 and total
                        // 17.50, while fee 7 at 3.00 would get its own row.
                        Dictionary<KeyValuePair<int, decimal>, decimal> serviceList = new Dictionary<KeyValuePair<int,decimal>,decimal>();
                        Dictionary<KeyValuePair<int, decimal>, decimal> serviceTotalList = new Dictionary<KeyValuePair<int,decimal>,decimal>();

                            // Each column is a single TextBlock that gains one newline-ended line
                            // per row. Widths and side margins match the bold header above it, so
                            // lines in neighbouring columns line up only as long as every column
                            // gets the same number of lines.
                            TextBlock serviceText = new TextBlock();
                            serviceText.FontWeight = FontWeights.Bold;
                            serviceText.Width = 200;
                            serviceText.Text = "Service";
                            serviceText.Margin = new Thickness(20, 5, 20, 2);
                            TextBlock quantityText = new TextBlock();
                            quantityText.FontWeight = FontWeights.Bold;
                            quantityText.Width = 50;
                            quantityText.Text = "Quantity";
                            quantityText.Margin = new Thickness(15, 5, 15, 2);
                            TextBlock unitsText = new TextBlock();
                            unitsText.FontWeight = FontWeights.Bold;
                            unitsText.Width = 30;
                            unitsText.Text = "Units";
                            unitsText.Margin = new Thickness(5, 5, 5, 2);
                            TextBlock rateText = new TextBlock();
                            rateText.FontWeight = FontWeights.Bold;
                            rateText.Width = 150;
                            rateText.Text = "Rate";
                            rateText.TextAlignment = System.Windows.TextAlignment.Right;
                            rateText.Margin = new Thickness(20, 5, 20, 2);
                            TextBlock totalText = new TextBlock();
                            totalText.FontWeight = FontWeights.Bold;
                            totalText.Width = 100;
                            totalText.Text = "Totals";
                            totalText.TextAlignment = System.Windows.TextAlignment.Right;
                            totalText.Margin = new Thickness(20, 5, 20, 2);
                            TextBlock services2 = new TextBlock();
                            services2.Width = 200;
                            services2.Margin = new Thickness(20, 0, 20, 0);
                            TextBlock quantity2 = new TextBlock();
                            quantity2.Width = 50;
                            quantity2.Margin = new Thickness(15, 0, 15, 0);
                            TextBlock units2 = new TextBlock();
                            units2.Width = 30;
                            units2.Margin = new Thickness(5, 0, 5, 0);
                            TextBlock rate2 = new TextBlock();
                            rate2.Width = 150;
                            rate2.TextAlignment = System.Windows.TextAlignment.Right;
                            rate2.Margin = new Thickness(20, 0, 20, 0);
                            TextBlock total2 = new TextBlock();
                            total2.Width = 100;
                            total2.TextAlignment = System.Windows.TextAlignment.Right;
                            total2.Margin = new Thickness(20, 0, 20, 0);
                

                            // The invoice query uses the same start and end dates as the statement
                            // fetched in DownloadData.
                            DateTime startDatepicker = statementThreadData.startDateTime;
                            DateTime endDatepicker = statementThreadData.endDateTime;
                                
                            //This pulls all the data needed for each line item. 
                            Dictionary<int, double> Bu;
                            Dictionary<int, decimal> BuCost;
                            {
                                Bu = new Dictionary<int, double>();
                                BuCost = new Dictionary<int, decimal>();

                                // Invoices are fetched again for each customer, one service call
                                // per statement, inside the per-customer try block.
                                List<Invoice> invoiceList = App.WCFClient.getAllInvoicesbyCustomerandDateRange(data.statement.CustomerId, startDatepicker, endDatepicker, App.myGlobals.session.ActiveSessionId);
                                decimal taxAmount = 0;
                                Boolean hasTax = false;

                            
                                // Invoices are ordered by inspection Identification, or by
                                // InvoiceId as text when there is no inspection, then by post
                                // date; line items follow by Date then Identification. LINQ
                                // OrderBy is stable, so this order survives among rows that share
                                // grain and date after the detail regrouping.
                                foreach (Invoice i in invoiceList.OrderBy(x => x.Inspection != null ? x.Inspection.Identification : x.InvoiceId.ToString()).ThenBy(x => x.DateOfPost))
                                {
                                foreach (InvoiceLineItem lineItem in i.InvoiceLineItems.OrderBy(x => x.Date).ThenBy(x => x.Identification))
                                {
                                    // The fee definition is read from the cached global list; a
                                    // line item with no matching definition leaves it null.
                                    FeeDefinition feeDefinition = App.myGlobals.feeList.Where(f => f.FeeDefinitionId == lineItem.FeeDefinitionId).FirstOrDefault();
                                    bool hasBu = false;
                                    bool isBargeFee = false;
                                    // A line item counts as a barge fee only when all of these
                                    // hold: the invoice has an inspection, the units are "BU", the
                                    // bushels are set and above zero, and the fee name contains
                                    // "Barge". A barge fee whose invoice has no InspectionId sets
                                    // isBargeFee but not hasBu. It then appears in neither summary
                                    // table, but its Price times Quantity still goes into the
                                    // subtotal and its row still goes to the detail pages.
                                    if (i.Inspection != null && lineItem.Units == "BU")
                                        if (i.Inspection.Bushels != null)
                                            if (feeDefinition.FeeName.Contains("Barge") || feeDefinition.FeeName.ToLower() == "barge")
                                                if (i.Inspection.Bushels > 0 && i.Inspection.Bushels != null)
                                                {
                                                    isBargeFee = true;
                                                    //Device this number based off the BU held in fee_definition. 
                                                    if (i.InspectionId != null)
                                                    {
                                                        App.WCFClient.getInspectionById(i.InspectionId.Value, App.myGlobals.session.ActiveSessionId);

                                                        if (Bu.ContainsKey(lineItem.FeeDefinitionId)) 
                                                        {
                                                            // Bushels are billed per started thousand. For
                                                            // 12,500 bushels, 12.5 truncates to 12, and the
                                                            // remainder 500 is above zero, so the count becomes
                                                            // 13. Exactly 12,000 stays 12.
                                                            double realBu = (double)i.Inspection.Bushels / 1000;
                                                            int bushelCount = (int) realBu;
                                                            if ((i.Inspection.Bushels % 1000) > 0 && i.Inspection.Bushels != null)
                                                                bushelCount++;
                                                            Bu[lineItem.FeeDefinitionId] = Bu[lineItem.FeeDefinitionId] + bushelCount;
                                                            totalCount = totalCount + bushelCount;
                                                            hasBu = true;
                                                        }
                                                        else
                                                        {
                                                            double realBu = (double)i.Inspection.Bushels / 1000;
                                                            int bushelCount = (int)realBu;
                                                            if ((i.Inspection.Bushels % 1000) > 0 && i.Inspection.Bushels != null)
                                                                bushelCount++;
                                                            Bu.Add(lineItem.FeeDefinitionId, bushelCount);
                                                            totalCount = totalCount + bushelCount;
                                                            hasBu = true;
                                                        }

                                                        // The barge cost uses the line item's TotalAmount,
                                                        // not Price times Quantity, and the subtotal below
                                                        // does the same for these items through hasBu.
                                                        if (BuCost.ContainsKey(lineItem.FeeDefinitionId))
                                                        {
                                                            BuCost[lineItem.FeeDefinitionId] = BuCost[lineItem.FeeDefinitionId] + lineItem.TotalAmount;
                                                            hasBu = true;
                                                        }
                                                        else
                                                        {
                                                            BuCost.Add(lineItem.FeeDefinitionId, lineItem.TotalAmount);
                                                            hasBu = true;
                                                        }
                                                    }
                                                }

                                    // Every other line item, including a BU line that fails any
                                    // barge condition, is summed into the price-keyed service
                                    // tables.
                                    if (!isBargeFee)
                                    {
                                        KeyValuePair<int, decimal> k = new KeyValuePair<int, decimal>(lineItem.FeeDefinitionId, lineItem.Price);
                                        if (serviceList.ContainsKey(k))
                                        {
                                            serviceList[k] = serviceList[k] + lineItem.Quantity;
                                            serviceTotalList[k] = serviceTotalList[k] + (lineItem.Price * lineItem.Quantity);
                                        }
                                        else
                                        {
                                            serviceList.Add(k, lineItem.Quantity);
                                            serviceTotalList.Add(k, lineItem.Price * lineItem.Quantity);
                                        }
                                    }

                                //For the query table
                                    DailyActivityData s = new DailyActivityData();
                                    s.identification = lineItem.Identification;
                                    // The grain name comes from the abbreviation list. A line item
                                    // whose ACCAbbreviationId has no entry makes .Name throw, and
                                    // the per-customer catch then drops the whole customer.
                                    s.grain = App.myGlobals.accAbbreviationList.Where(a=>a.ACCAbbreviationId == lineItem.ACCAbbreviationId).FirstOrDefault().Name;
                                    s.feeDescription = lineItem.Description;
                                    s.panTix = lineItem.InvoiceLineItemId.ToString();

                                    // DisplayDate, when set, overrides the line item's own Date on
                                    // the detail page.
                                    if (lineItem.DisplayDate == null) s.date = lineItem.Date;
                                    else s.date = lineItem.DisplayDate.Value;

                                    // The subtotal adds TotalAmount for barge items and Price
                                    // times Quantity for all others. The amount is kept as a
                                    // "G"-formatted string, which the detail loop later turns back
                                    // into a decimal with Convert.ToDecimal.
                                    if (!hasBu) { subTotal = subTotal + (lineItem.Price*lineItem.Quantity); s.Amount = (lineItem.Price*lineItem.Quantity).ToString("G");}
                                    else { subTotal = subTotal + lineItem.TotalAmount; s.Amount = lineItem.TotalAmount.ToString("G"); }

                                    // Taken together, the two conditions add UserFeeAmount only
                                    // when it is present and non-zero.
                                    if(lineItem.UserFeeAmount != 0  || lineItem.UserFeeAmount == null)
                                        if(lineItem.UserFeeAmount != null) 
                                            CALLENIXTotal = CALLENIXTotal + (decimal) lineItem.UserFeeAmount;

                                    dailyData.Add(s);
                                }
                                    // Tax is summed from each invoice's SalesTaxTotal. hasTax
                                    // becomes true only if at least one invoice has tax above
                                    // zero, so a tax total of exactly zero prints no Sales Tax
                                    // row.
                                    if(i.SalesTaxTotal != null)
                                     {
                                        taxAmount = taxAmount + (i.SalesTaxTotal != null ? i.SalesTaxTotal.Value : 0);
                                        if(i.SalesTaxTotal > 0 && i.SalesTaxTotal != null)
                                            hasTax = true;
                                    }
                                }

                            // The batch-wide sum carries only each customer's CALLENIX user-fee
                            // total.
                            totalSales = totalSales + CALLENIXTotal;
                        

                            // One summary line per (fee, price) key, with rate and total formatted
                            // as currency. A key whose fee definition is missing from feeList
                            // makes f null here and throws.
                            foreach (KeyValuePair<int, decimal> myInt in serviceList.Keys)
                            {
                                FeeDefinition f = App.myGlobals.feeList.Where(fee => (int)fee.FeeDefinitionId == myInt.Key).FirstOrDefault();
                                services2.Text += f.FeeName + Environment.NewLine;
                                quantity2.Text += serviceList[myInt] + Environment.NewLine;
                                    units2.Text += f.Units+ Environment.NewLine;
                                rate2.Text += myInt.Value.ToString("C") + Environment.NewLine;
                                    total2.Text += serviceTotalList[myInt].ToString("C") + Environment.NewLine;
                            }
                            // Barge lines come after all other service lines. Their rate is the
                            // fee definition's Amount, while their total is the summed TotalAmount
                            // in BuCost, so rate times quantity need not equal the total shown.
                            foreach (int myInt in Bu.Keys)
                            {
                                FeeDefinition f = App.myGlobals.feeList.Where(fee => (int)fee.FeeDefinitionId == myInt).FirstOrDefault();
                                services2.Text += f.FeeName + Environment.NewLine;
                                quantity2.Text += Bu[myInt] + Environment.NewLine;
                                    units2.Text += f.Units + Environment.NewLine;
                                rate2.Text += ((decimal)f.Amount).ToString("C") + Environment.NewLine;
                                    total2.Text += BuCost[myInt].ToString("C") + Environment.NewLine;
                            }

                            StackPanel servicesHeaderSP = new StackPanel();
                            servicesHeaderSP.Orientation = Orientation.Horizontal;
                            StackPanel bottomSP = new StackPanel();
                            bottomSP.Orientation = Orientation.Horizontal;
                            // From here on, each label added to rate2 is paired with an amount
                            // added to total2 in the same step, with a blank line first. The
                            // labels line up with their amounts only while both columns gain lines
                            // together.
                            total2.Text += Environment.NewLine;
                            rate2.Text += Environment.NewLine;

                            servicesHeaderSP.Children.Add(serviceText);
                            servicesHeaderSP.Children.Add(quantityText);
                            servicesHeaderSP.Children.Add(unitsText);
                            servicesHeaderSP.Children.Add(rateText);
                            servicesHeaderSP.Children.Add(totalText);

                            bottomSP.Children.Add(services2);
                            bottomSP.Children.Add(quantity2);
                            bottomSP.Children.Add(units2);

                            // Reports the user-fee part already included in the billed amounts,
                            // centred below the services table.
                            TextBlock CALLENIX = new TextBlock();
                            CALLENIX.Text = "CALLENIX user fees included in the billing totals: " + CALLENIXTotal.ToString("C") + Environment.NewLine;
                            CALLENIX.TextAlignment = System.Windows.TextAlignment.Center;
                            CALLENIX.Margin = new Thickness(10);

                            // A 200 by 65 block aligned right below the fee note. The TextBlocks
                            // nested in it are never given text, so every amount appears in the
                            // rate2 and total2 columns.
                            StackPanel totalSP = new StackPanel();
                            totalSP.Orientation = Orientation.Vertical;
                            totalSP.Width = 200;
                            totalSP.Height = 65;
                            totalSP.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;

                            StackPanel totalsmallSP = new StackPanel();
                            totalsmallSP.Orientation = Orientation.Horizontal;
                            totalsmallSP.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                            TextBlock totalsmallText = new TextBlock();

                            // The Sales Tax row appears only when hasTax is set, so the number of
                            // lines after it depends on this branch; the paired additions keep
                            // both columns even.
                            if (hasTax)
                            {
                                rate2.Text += "Sales Tax:" + Environment.NewLine;
                                total2.Text += taxAmount.ToString("C") + Environment.NewLine;

                            }
                            rate2.Text += "SubTotal:" + Environment.NewLine;
                            TextBlock totalsmallText2 = new TextBlock();
                            totalsmallText2.FontWeight = FontWeights.SemiBold;
                            totalTax += subTotal;
                            // The amount on the SubTotal row is subTotal plus taxAmount. For
                            // example, 100.00 of services and 7.00 of tax print $107.00.
                            total2.Text += (subTotal+taxAmount).ToString("C") + Environment.NewLine;

                            StackPanel TotalSmallSPII = new StackPanel();
                            TotalSmallSPII.Orientation = Orientation.Horizontal;
                            TotalSmallSPII.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                            TextBlock totalsmallII = new TextBlock();
                            rate2.Text += "Previous Balance:" + Environment.NewLine;
                            TextBlock totalsmallIIText = new TextBlock();
                            totalsmallIIText.FontWeight = FontWeights.SemiBold;                        
                            // The previous balance and payments come from the statement that
                            // DownloadData fetched, not from the invoices.
                            total2.Text += ((decimal)data.statement.StartBalance).ToString("C") + Environment.NewLine;

                            StackPanel totalsmallPSP = new StackPanel();
                            totalsmallPSP.Orientation = Orientation.Horizontal;
                            totalsmallPSP.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                            TextBlock totalsmallPText = new TextBlock();
                            rate2.Text += "Payments:" + Environment.NewLine;
                            TextBlock totalsmallPTextText = new TextBlock();
                            totalsmallPTextText.FontWeight = FontWeights.SemiBold;
                            total2.Text += ((decimal)data.statement.Payments).ToString("C") + Environment.NewLine;

                            StackPanel totalsmallIII = new StackPanel();
                            totalsmallIII.Orientation = Orientation.Horizontal;
                            totalsmallIII.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                            TextBlock totalsmallIII2 = new TextBlock();
                            rate2.Text += "Total Due to Date:" + Environment.NewLine;
                            TextBlock totalsmallIIIText = new TextBlock();
                            totalsmallIIIText.FontWeight = FontWeights.SemiBold;                        
                            // Total due is services plus tax plus previous balance minus payments.
                            // For example, 100.00 + 7.00 + 50.00 - 30.00 prints $127.00.
                            total2.Text += ((decimal)(subTotal + taxAmount + data.statement.StartBalance - data.statement.Payments)).ToString("C") + Environment.NewLine;

                            totalsmallSP.Children.Add(totalsmallText);
                            totalsmallSP.Children.Add(totalsmallText2);

                            TotalSmallSPII.Children.Add(totalsmallII);
                            TotalSmallSPII.Children.Add(totalsmallIIText);

                            totalsmallPSP.Children.Add(totalsmallPText);
                            totalsmallPSP.Children.Add(totalsmallPTextText);

                            totalsmallIII.Children.Add(totalsmallIII2);
                            totalsmallIII.Children.Add(totalsmallIIIText);

                            bottomSP.Children.Add(rate2);
                            bottomSP.Children.Add(total2);

                            services.Children.Add(servicesHeaderSP);
                            services.Children.Add(bottomSP);

                            BodyStackPanel.Children.Add(services);

                            totalSP.Children.Add(totalsmallSP);
                            totalSP.Children.Add(TotalSmallSPII);
                            totalSP.Children.Add(totalsmallPSP);
                            totalSP.Children.Add(totalsmallIII);

                            BodyStackPanel.Children.Add(CALLENIX);
                            BodyStackPanel.Children.Add(totalSP);

                            TextBlock header5 = new TextBlock();
                            header5.FontWeight = FontWeights.Bold;
                            // The print date and account number appear again at the bottom of the
                            // body.
                            header5.Text = "Statement Printed " + DateTime.Now.ToString("d") + Environment.NewLine + "Account " + App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().Number + Environment.NewLine;
                            header5.TextAlignment = System.Windows.TextAlignment.Left;
                            BodyStackPanel.Children.Add(header5);

                        //MakePDF with New Method, Have to render this to a full sheet size even though the statement is 3/4 to prevent the scaling problem.  
                        HeaderStackPanel.Measure(new Size(672, header));
                        HeaderStackPanel.Arrange(new Rect(new Point(0,0), HeaderStackPanel.DesiredSize));
                        BodyStackPanel.Measure(new Size(672, length - header));
                        BodyStackPanel.Arrange(new Rect(new Point(0, 0), BodyStackPanel.DesiredSize));
                        // Each panel gets an explicit Measure and Arrange because none of them is
                        // ever placed in a window. A WPF element without a layout pass has no
                        // size, and RenderTargetBitmap would draw it blank.
                        PrintContainer.Measure(new Size(672, length));
                        PrintContainer.Arrange(new Rect(new Point(0, 0), PrintContainer.DesiredSize));
                        // Always written as StatementImage.png, replacing the previous customer's
                        // image; it is deleted after this customer's PDFs are built.
                        SaveXAMLToImage(PrintContainer, "StatementImage.png");

                        // The creator gets three folders: Templates under the application
                        // directory, images two levels above it, and certs under the Personal
                        // folder. CreateStatement later sets its filename, which the per-customer
                        // merge uses.
                        PDFCreator localCreator = new PDFCreator(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @".\Templates\"),
                               Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"..\..\images\"),
                               Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\certs\\");




                        //Detail Statement START
                        //ARRANGE BY GRAIN TYPE
                        dailyData = dailyData.OrderBy(d => d.grain).ThenBy(d => d.date).ToList();

                        // Container for one detail page: a title line, then a row of two bordered
                        // columns. It is cleared and reused for every page.
                        StackPanel DetailPData = new StackPanel();
                            DetailPData.Orientation = Orientation.Vertical;
                            DetailPData.Width = width;
                            DetailPData.Height = length;
                        // Number of the detail page being built, starting at 1. After the loop it
                        // is one more than the number of pages made, so detailPage > 1 means at
                        // least one page exists.
                        int detailPage = 1;
                        TextBlock detailHeader = new TextBlock();
                        detailHeader.FontWeight = FontWeights.Bold;
                        detailHeader.Text = App.myGlobals.currentCompanyConfig.Name + Environment.NewLine +
                        "Detailed Billing Statement by Grain Page " + detailPage + Environment.NewLine +
                        App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().Number + " " + 
                        App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().Name + " for " +
                        statementThreadData.startDateTime.ToShortDateString() + " to " +
                        statementThreadData.endDateTime.ToShortDateString();
                        detailHeader.TextAlignment = System.Windows.TextAlignment.Center;
                        DetailPData.Children.Add(detailHeader);

                        StackPanel detailPageMerge = new StackPanel();
                        detailPageMerge.Orientation = Orientation.Horizontal;

                        // The left and right columns of the current detail page. Rows fill the
                        // left column first, then the right one.
                        StackPanel detailPage1 = new StackPanel();
                        detailPage1.Orientation = Orientation.Vertical;
                        StackPanel detailPage2 = new StackPanel();
                        detailPage2.Orientation = Orientation.Vertical;

                        // Each column box is 816 / 2.45, about 333.06 units wide. Both boxes are
                        // reused on every page, so their Child is cleared after each page is
                        // saved.
                        Border boxOne = new Border();
                        boxOne.BorderThickness = new Thickness(1.0);
                        boxOne.BorderBrush = System.Windows.Media.Brushes.Black;
                        boxOne.Height = 855.36;
                        boxOne.Width = 1 * ((double)816 / 2.45);  //if there are only going to be two columns for a detail statement we dont need 4*
                        Border boxTwo = new Border();
                        boxTwo.BorderThickness = new Thickness(1.0);
                        boxTwo.BorderBrush = System.Windows.Media.Brushes.Black;
                        boxTwo.Height = 855.36;
                        boxTwo.Width = 1 * ((double)816 / 2.45);

                        // The header row is 10 + 73 + 107 + 90 + 40 = 320 units wide, which fits
                        // inside a 333-unit box. Data rows use the same widths so their cells sit
                        // under these labels.
                        StackPanel detailHeaderSP = new StackPanel();
                        detailHeaderSP.Orientation = Orientation.Horizontal;

                        TextBlock dateHeader = new TextBlock();
                        dateHeader.Width = 73;
                        dateHeader.FontSize = 8;
                        dateHeader.Margin = new Thickness(10, 0, 0, 0);
                            dateHeader.Text = "Date";
                        TextBlock typeHeader = new TextBlock();
                        typeHeader.Width = 107;
                        typeHeader.FontSize = 8;
                            typeHeader.Text = "Description";
                        TextBlock idHeader = new TextBlock();
                        idHeader.Width = 90;
                        idHeader.FontSize = 8;
                            idHeader.Text = "Identification";
                        TextBlock costHeader = new TextBlock();
                        costHeader.Width = 40;
                        costHeader.TextAlignment = System.Windows.TextAlignment.Right;
                        costHeader.FontSize = 8;
                            costHeader.Text = "Amount";

                        detailHeaderSP.Children.Add(dateHeader);
                        detailHeaderSP.Children.Add(typeHeader);
                        detailHeaderSP.Children.Add(idHeader);
                        detailHeaderSP.Children.Add(costHeader);

                        detailPage1.Children.Add(detailHeaderSP);
                        // A WPF element can have only one parent, so the right column gets a XAML
                        // copy of the header row rather than the same instance.
                        var myCloneFirst = (StackPanel)CloneUsingXaml(detailHeaderSP);
                        detailPage2.Children.Add(myCloneFirst);

                            // "New" only serves to differ from the first real grain name, so the
                            // first row always starts a grain section.
                            string grainName = "New";
                            // Estimated height used for layout: 8 per row or subtotal and 12 per
                            // grain header. Up to 613 goes to the left column, above that up to
                            // 1220 goes to the right one, and past 1220 a new page starts. The
                            // left column thus holds about 613 / 8, or 76, rows.
                            double detailPageHeight = 0.00;
                            // Finished detail pages by page number (1, 2, ...). Each holds copies
                            // of the left column under key 1 and the right column under key 2.
                            var detailPageStatementList = new Dictionary<int, Dictionary<int, StackPanel>>();
                            var detailPageStatementListCounter = 1;
                            // Running amount of the current grain section; it is reset each time
                            // the grain changes.
                            var subTotalDP = (Decimal) 0.00;


                        foreach (DailyActivityData s in dailyData)
                        {

                            StackPanel addedRow = new StackPanel();
                            addedRow.Orientation = Orientation.Horizontal;

                            TextBlock dateTextBlock = new TextBlock();
                            dateTextBlock.Width = 73;
                            dateTextBlock.FontSize = 8;
                            dateTextBlock.Margin = new Thickness(10, 0, 0, 0);

                            TextBlock descriptionTextBlock = new TextBlock();
                            descriptionTextBlock.Width = 107;
                            descriptionTextBlock.FontSize = 8;

                            TextBlock idTextBlock = new TextBlock();
                            idTextBlock.Width = 90;
                            idTextBlock.FontSize = 8; 

                            TextBlock costTextBlock = new TextBlock();
                            costTextBlock.Width = 40;
                            costTextBlock.TextAlignment = System.Windows.TextAlignment.Right;
                            costTextBlock.FontSize = 8;

                            // dailyData is sorted by grain, so a change of grain name means the
                            // previous section is complete and a new bold header is needed.
                            if (grainName != s.grain)
                            {
                                //grainname is a variable to tell us if the feeDescription changed.
                                //if it changes then we are in a new type and we need a new header.
                                
                                //First things first, lets make a subtotal of current.
                                if(subTotalDP != 0){
                                    TextBlock addSubTotalTB = new TextBlock();
                                    addSubTotalTB.FontSize = 8;
                                    addSubTotalTB.Margin = new Thickness(10, 0, 0, 0);
                                    addSubTotalTB.Width = 300;
                                    addSubTotalTB.Text = subTotalDP.ToString("C");
                                    addSubTotalTB.TextAlignment = System.Windows.TextAlignment.Right;
                                    // The subtotal uses the same 613 and 1220 limits as data rows,
                                    // so it lands in whichever column the height has reached.
                                    if(detailPageHeight <= 613){
                                        detailPage1.Children.Add(addSubTotalTB);
                                    }else{
                                        if(detailPageHeight <= 1220){
                                            detailPage2.Children.Add(addSubTotalTB);
                                        }
                                    }
                                    detailPageHeight += 8.0;
                                }
                                subTotalDP = 0.00M;
                                
                                grainName = s.grain;

                                TextBlock grainHeader = new TextBlock();
                                grainHeader.FontWeight = FontWeights.Bold;
                                grainHeader.FontSize = 11;
                                grainHeader.Margin = new Thickness(10, 0, 0, 0);
                                grainHeader.Text = grainName;
                                grainHeader.TextAlignment = System.Windows.TextAlignment.Left;

                                // Grain headers switch column 50 units earlier than rows, at 563
                                // and 1170. This keeps a header from being placed at the very
                                // bottom of a column with no rows under it.
                                if(detailPageHeight <= 563){
                                    detailPage1.Children.Add(grainHeader);
                                }else{
                                    if(detailPageHeight <= 1170){
                                        detailPage2.Children.Add(grainHeader);
                                    }else{
                                        // When a grain header no longer fits, copies of both
                                        // columns are saved as a finished page and the live
                                        // columns are emptied for reuse. The new page starts with
                                        // the header row and this grain's header, and the height
                                        // resets to 0 before the 12 is added.
                                        detailPageStatementList.Add(detailPageStatementListCounter, new Dictionary<int, StackPanel>());
                                        detailPageStatementList[detailPageStatementListCounter].Add(1, (StackPanel) CloneUsingXaml(detailPage1));
                                        detailPageStatementList[detailPageStatementListCounter].Add(2, (StackPanel) CloneUsingXaml(detailPage2));
                                        detailPageStatementListCounter++;

                                        detailPage1.Children.Clear();
                                        detailPage2.Children.Clear();
                                        detailPage1.Children.Add(detailHeaderSP);
                                        detailPage1.Children.Add(grainHeader);
                                        detailPageHeight = 0.00;
                                    }
                                }

                                detailPageHeight += 12.0;
                            }

                            // s.date passes through Convert.ToDateTime and is printed as
                            // MM/dd/yyyy.
                            dateTextBlock.Text = ((DateTime)Convert.ToDateTime(s.date)).ToString("MM/dd/yyyy");
                            descriptionTextBlock.Text = s.feeDescription;
                            idTextBlock.Text = s.identification;
                            costTextBlock.Text = s.Amount;

                            // The amount string written with "G" is parsed back with the same
                            // culture, so the section subtotal matches the amounts printed on the
                            // rows.
                            subTotalDP = subTotalDP + Convert.ToDecimal(s.Amount);

                            addedRow.Children.Add(dateTextBlock);
                            addedRow.Children.Add(descriptionTextBlock);
                            addedRow.Children.Add(idTextBlock);
                            addedRow.Children.Add(costTextBlock);

                            detailPageHeight += 8.0;

                            // The running height already counts this row. A row that would push
                            // past 1220 is neither in the left nor in the right column but opens
                            // the next page.
                            if(detailPageHeight <= 613){
                                detailPage1.Children.Add(addedRow);
                            }else if(detailPageHeight <= 1220){
                                detailPage2.Children.Add(addedRow);
                            }else if (detailPageHeight > 1220){
                                // Overflow: both columns are copied into the page dictionary, the
                                // live columns are cleared, and the row goes under a fresh header
                                // row on the left. The height restarts at 0 and then counts this
                                // row's 8.
                                detailPageHeight = 0.00;

                                System.Windows.Controls.StackPanel detailpage1ToDictionary = (StackPanel) CloneUsingXaml(detailPage1);
                                System.Windows.Controls.StackPanel detailpage2ToDictionary = (StackPanel) CloneUsingXaml(detailPage2);

                                detailPageStatementList.Add(detailPageStatementListCounter, new Dictionary<int, StackPanel>());
                                detailPageStatementList[detailPageStatementListCounter].Add(1, detailpage1ToDictionary);
                                detailPageStatementList[detailPageStatementListCounter].Add(2, detailpage2ToDictionary);
                                detailPageStatementListCounter++;

                                detailPage1.Children.Clear();
                                detailPage2.Children.Clear();
                                detailPage1.Children.Add(detailHeaderSP);
                                detailPage1.Children.Add(addedRow);
                                detailPageHeight += 8.0;

                            }

                        }

                        TextBlock addSubTotalTB2 = new TextBlock();
                        addSubTotalTB2.FontSize = 8;
                        addSubTotalTB2.Margin = new Thickness(10, 0, 0, 0);
                        addSubTotalTB2.Width = 300;
                        // The last section's subtotal is written once the loop ends, since no
                        // grain change follows it to trigger one.
                        addSubTotalTB2.Text = "$" +subTotalDP;
                        addSubTotalTB2.TextAlignment = System.Windows.TextAlignment.Right;
                        if (detailPageHeight <= 613)
                        {
                            detailPage1.Children.Add(addSubTotalTB2);
                        }
                        else
                        {
                            if (detailPageHeight <= 1220)
                            {
                                detailPage2.Children.Add(addSubTotalTB2);
                            }
                        }

                        

                        // Saves the last, partly filled page. With no line items at all, the
                        // height stays 0 and no page is saved: detailPage stays 1, no detail PDF
                        // is made and the customer file holds the summary alone.
                        if(detailPageHeight > 0.00){
                            detailPageHeight = 0.00;
                   
                            System.Windows.Controls.StackPanel detailpage1ToDictionary = (StackPanel) CloneUsingXaml(detailPage1);
                            System.Windows.Controls.StackPanel detailpage2ToDictionary = (StackPanel) CloneUsingXaml(detailPage2);

                            detailPageStatementList.Add(detailPageStatementListCounter, new Dictionary<int, StackPanel>());
                            detailPageStatementList[detailPageStatementListCounter].Add(1, detailpage1ToDictionary);
                            detailPageStatementList[detailPageStatementListCounter].Add(2, detailpage2ToDictionary);
                            detailPageStatementListCounter++;
                        
                            detailPage1.Children.Clear();
                            detailPage2.Children.Clear();
                            detailPage1.Children.Add(detailHeaderSP);
                        }

                        // Collects one PDF per detail page so they can be joined into
                        // mergedstatement.pdf in the certs folder.
                        MergeEx mergedDetailStatements = new MergeEx();

                        foreach(KeyValuePair<int, Dictionary<int, StackPanel>> entry in detailPageStatementList)
                        {
                            StackPanel sideOne = new StackPanel();
                            StackPanel sideTwo = new StackPanel();

                            // Fills the two sides from keys 1 and 2. A missing key would leave an
                            // empty new StackPanel in that box.
                            foreach (KeyValuePair<int, StackPanel> side in entry.Value)
                            {
                                switch(side.Key){
                                    case 1: 
                                        sideOne = side.Value;
                                        break;
                                    case 2:
                                        sideTwo = side.Value;
                                        break;
                                }
                            }
                            // The saved columns are XAML copies with no parent, so they can be set
                            // as the boxes' Child; the boxes release them again after the page is
                            // saved.
                            boxOne.Child = sideOne;
                            boxTwo.Child = sideTwo;

                            // Page 1 already carries detailHeader with the date range. The
                            // container is cleared after every page, so later pages get this
                            // shorter title with page number, account and name.
                            if (detailPage > 1)
                            {
                                TextBlock pageBreak = new TextBlock();
                                pageBreak.FontWeight = FontWeights.Bold;
                                pageBreak.Text = App.myGlobals.currentCompanyConfig.Name + Environment.NewLine +
                                "Detailed Billing Statement by Grain Page " + detailPage + Environment.NewLine +
                                App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().Number + " " +
                                App.myGlobals.customerList.Where(x => x.BoolObsolete != true && x.CustomerId == data.statement.CustomerId).FirstOrDefault().Name;
                                pageBreak.TextAlignment = System.Windows.TextAlignment.Center;
                                DetailPData.Children.Add(pageBreak);
                            }


                            detailPageMerge.Children.Add(boxOne);
                            detailPageMerge.Children.Add(boxTwo);
                            DetailPData.Children.Add(detailPageMerge);
                            

                            // The page is measured at 8.5 by 11 times 96 units and arranged at an
                            // offset of 0.75 times 96 = 72 units from the top and left.
                            // SaveXAMLToImage then draws it into its fixed-size bitmap.
                            DetailPData.Measure(new Size(1 * (8.5 * 96), 1 * (11.0 * 96)));
                            DetailPData.Arrange(new Rect(new Point(1 * (0.75 * 96), 0.75*96), DetailPData.DesiredSize));

                            try
                            {
                                // Each page image is named with its page number, for example
                                // DetailStatement2Image.png. A failure here is swallowed and the
                                // PDF step still runs.
                                SaveXAMLToImage(DetailPData, "DetailStatement" + detailPage + "Image.png");
                            }catch(Exception e) { e.ToString(); }


                            // A new creator is used for each page. CreateLocalDetailStatement
                            // receives the page number, and its failures are swallowed as well.
                            PDFCreator localCreatorDetailStatements = new PDFCreator(
                            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @".\Templates\"),
                            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"..\..\images\"),
                            Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\certs\\");


                            try { localCreatorDetailStatements.CreateLocalDetailStatement(myInspectionCompany, detailPage); }
                            catch(Exception e) { e.ToString(); }

                            // The creator's filename is added to the merge even when creation
                            // threw, so a failed page shows up only if the merge itself fails.
                            mergedDetailStatements.AddFile(localCreatorDetailStatements.filename);
                        
                        
                            // Detaching the columns and clearing the containers lets the same
                            // boxes and panels be reused for the next page without a parent
                            // conflict.
                            boxOne.Child = null;
                            boxTwo.Child = null;
                            detailPageMerge.Children.Clear();
                            DetailPData.Children.Clear();
                            detailPage++;
                        }
                        // Merges only when at least one detail page was made. A merge failure is
                        // logged under status, and the temporary per-page files are deleted either
                        // way.
                        if (detailPage > 1)
                        {
                            mergedDetailStatements.DestinationFile = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\certs\\mergedstatement.pdf";
                            try { mergedDetailStatements.Execute(); }
                            catch (Exception e)
                            {
                                App.myGlobals.logger.LogStatus("error merging detail pages Pagecount: " + detailPage + " " + e.ToString());
                            }
                            mergedDetailStatements.DeleteTempFiles();
                        }

                    //Detail Statement END

                    MergeEx singleMerge = new MergeEx();

                    try
                    {
                        // The second config passed to CreateStatement is fetched by one of two
                        // fixed inspection company ids. Which one depends on the current company's
                        // InspectionCompanyId.
                        if (App.myGlobals.currentCompanyConfig.InspectionCompanyId == 6)
                        {
                            InspectionCompanyConfig myInspectionCompanyDetail = App.WCFClient.getInspectionCompanyConfigByInspectionCompanyId(14, App.myGlobals.session.ActiveSessionId);
                            localCreator.CreateStatement(myInspectionCompany, myInspectionCompanyDetail);
                        }
                        else {
                            InspectionCompanyConfig myInspectionCompanyDetail = App.WCFClient.getInspectionCompanyConfigByInspectionCompanyId(8, App.myGlobals.session.ActiveSessionId);
                            localCreator.CreateStatement(myInspectionCompany, myInspectionCompanyDetail);
                        }
                        try
                        {
                            // The customer's file is the summary page followed by the merged
                            // detail pages, named "Statement" + CustomerId in the certs folder. A
                            // customer without detail sheets gets the summary page alone, since
                            // mergedstatement.pdf is then missing (DeleteTempFiles removed it) or
                            // an earlier customer's.
                            singleMerge.DestinationFile = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\certs\\" + "Statement" + data.statement.CustomerId + ".pdf";
                            singleMerge.AddFile(localCreator.filename);
                            if (detailPage > 1)
                                singleMerge.AddFile(Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\certs\\mergedstatement.pdf");
                            singleMerge.Execute();
                        }
                        catch (Exception e)
                        {
                            App.myGlobals.logger.LogStatus("error merging: " + e.ToString());
                        }
                        // Deleting the merge's temporary files is kept separate, so its failure is
                        // logged without undoing the merged customer file.
                        try { singleMerge.DeleteTempFiles(); }
                        catch (Exception e)
                        {
                            App.myGlobals.logger.LogStatus("error deleting temp files on main pdf merge " + e.ToString());
                        }

                        // "E" customers are recorded through saveEmailStatement and listed by name
                        // in emailSent. If that call fails, it is only logged, and the customer's
                        // file still joins the email batch and the count.
                        if (data.customerConfig.Customer.PreferredStatementResults == "E")
                        {
                            try
                            {
                                App.WCFClient.saveEmailStatement(data.customerConfig.CustomerConfigId, statementThreadData.startDateTime, statementThreadData.endDateTime, statementThreadData.statementDate, App.myGlobals.session.ActiveSessionId);
                                statementThreadData.emailSent = statementThreadData.emailSent + data.customerConfig.Name + ", ";
                                statementThreadData.emailBool = true;
                            }
                            catch (Exception ex)
                            {
                                App.myGlobals.logger.LogError("PrintStatements2.xaml.cs: PrintBtn_Click(): error saving email statement: \r\n" + ex.ToString());
                            }
                            emailsAndPagestoPrintMerge.AddFile(singleMerge.DestinationFile);
                            emailStatementSent++;
                        }
                        // "P", "PE" and a null preference all send the file to the print batch.
                        // Any other value puts the customer in neither batch.
                        if (data.customerConfig.Customer.PreferredStatementResults == "P" || data.customerConfig.Customer.PreferredStatementResults == "PE" || data.customerConfig.Customer.PreferredStatementResults == null)
                        {
                            pagestoPrintMerge.AddFile(singleMerge.DestinationFile);
                            pageCount++;

                            if (data.customerConfig.Customer.PreferredStatementResults == "PE")
                            {
                                // "PE" customers are also recorded as emailed, but without a local
                                // try block. A failure here reaches the rethrow below, so the
                                // customer counts as failed even though its file is already in the
                                // print batch.
                                App.WCFClient.saveEmailStatement(data.customerConfig.CustomerConfigId, statementThreadData.startDateTime, statementThreadData.endDateTime, statementThreadData.statementDate, App.myGlobals.session.ActiveSessionId);
                                statementThreadData.emailSent = statementThreadData.emailSent + data.customerConfig.Name + ", ";
                            }
                        }
                    }
                    catch (Exception ex) { 
                        // Rethrowing hands the failure to the per-customer catch, which skips this
                        // customer's image cleanup and progress update.
                        ex.ToString(); throw; }

                    // Deletes the summary image and DetailStatement0Image.png through
                    // DetailStatement{detailPage}Image.png. File.Delete does not throw for a
                    // missing file, so the extra indexes do no harm.
                    try {
                        System.IO.File.Delete(Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\StatementImage.png");

                        for(int cleanupDetailPageFiles=0; cleanupDetailPageFiles <= detailPage; cleanupDetailPageFiles++){
                            System.IO.File.Delete(Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\DetailStatement" + cleanupDetailPageFiles + "Image.png");
                        }
                    }
                    catch (Exception e) {
                        e.ToString();
                    }
                    // Progress counts finished customers against all of dataList, re-running the
                    // sort query through Count().
                    printStatements.Dispatcher.BeginInvoke(new Action(() => printStatements.UpdateProgress("Generated " + count + " out of " + dataList.Count() + " Statements.")));
                    count++;
                    }
                    }
                    catch(Exception ex) {
                        App.myGlobals.logger.LogError("Error in Print Statements Thread: PrintData(): customer statement:\r\n" + ex.ToString());
                    }
                }
                try
                {
                    // Gathers the batch-wide user-fee sum; it is not written to any file in this
                    // method.
                    totalSales = totalSales + totalTotals;
                    // The print batch is merged only if at least one customer chose printing; its
                    // file name carries the current time.
                    pagestoPrintMerge.DestinationFile = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + @"\StatementsToPrint" + DateTime.Now.ToString("MMddyyyyhhmmss") + ".pdf";
                    if (pageCount > 0)
                        pagestoPrintMerge.Execute();
                    // The combined StatementBatch file lists the email customers' files first,
                    // then the merged print batch.
                    if (pageCount > 0)
                        emailsAndPagestoPrintMerge.AddFile(pagestoPrintMerge.DestinationFile);
                    emailsAndPagestoPrintMerge.DestinationFile = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + @"\StatementBatch" + DateTime.Now.ToString("MM-dd-yyyy-hhmmss") + ".pdf";
                    emailsAndPagestoPrintMerge.Execute();

                    O2S.Components.PDFView4NET.PDFDocument viewer = new O2S.Components.PDFView4NET.PDFDocument();
                    viewer.FilePath = emailsAndPagestoPrintMerge.DestinationFile;
                    viewer.SerialNumber = "YOUR-PDFVIEW4NET-SERIAL-NUMBER";
                    // "Finished" is queued before printing starts, so the page is told the run is
                    // done while this thread is still sending the print job.
                    printStatements.Dispatcher.BeginInvoke(new Action(() => printStatements.PrintDataDone("Finished")));
                    if (pageCount > 0)
                    {

                        // Only the print batch is printed, using the PrinterSettings stored in the
                        // thread data. The file is disposed right after the job is handed over.
                        PDFFile file = PDFFile.Open(pagestoPrintMerge.DestinationFile);
                        file.SerialNumber = "YOUR-PDFVIEW4NET-SERIAL-NUMBER";

                        PrinterSettings MySettings = statementThreadData.settings;
                        O2S.Components.PDFRender4NET.Printing.PDFPrintSettings printSettings = new O2S.Components.PDFRender4NET.Printing.PDFPrintSettings(MySettings);
                        file.Print(printSettings);
                        file.Dispose();
                    }

                    // Temporary files of both merges are removed after printing, leaving the
                    // StatementsToPrint and StatementBatch files in the Personal folder.
                    pagestoPrintMerge.DeleteTempFiles();
                    emailsAndPagestoPrintMerge.DeleteTempFiles();

                    // isThreadAlive is cleared here on success. A failure in this block is logged
                    // and clears it in the catch below.
                    statementThreadData.isThreadAlive = false;
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogError("Error in Print Statements Thread: PrintData():\r\n" + ex.ToString());
                    statementThreadData.isThreadAlive = false;
                    printStatements.Dispatcher.BeginInvoke(new Action(() => printStatements.PrintDataDone("Error")));
                }
            }
            catch (Exception e)
            {
                // Reached only by failures outside the per-customer block and the final block,
                // such as sorting dataList. isThreadAlive is left unchanged on this path.
                App.myGlobals.logger.LogError("Error in Print Statements Thread: PrintData():\r\n" + e.ToString());
                printStatements.Dispatcher.BeginInvoke(new Action(() => printStatements.PrintDataDone("Error")));
            }
        }
        /// <summary>
        /// Renders an already arranged panel into a fixed-size PNG and writes it under the given
        /// name to the Personal folder, replacing any file of that name.
        /// </summary>
        private static void SaveXAMLToImage(StackPanel panel, string filename)
        {
            //this function saves the inputted Control/Panel as an image file
            System.IO.MemoryStream stream = new System.IO.MemoryStream();
            // Doubles both the pixel size and the dpi. At 144 dpi WPF draws each unit as 144 / 96
            // = 1.5 pixels, so the 1344 by 1824 pixel bitmap covers 896 by 1216 units.
            short resChange = 2;
            // Layout rounding snaps the panel's edges to whole pixels, so text and borders render
            // crisply in the bitmap.
            panel.UseLayoutRounding = true;
            RenderTargetBitmap rtb = new RenderTargetBitmap(672 * resChange, 912 * resChange, 1 * (72 * resChange), 1 * (72 * resChange), System.Windows.Media.PixelFormats.Default);
            rtb.Render(panel);
            var crispEncoder = new PngBitmapEncoder();
            crispEncoder.Frames.Add(BitmapFrame.Create(rtb));
            crispEncoder.Save(stream);
            // The image is encoded into memory first and then written in one step; the path is
            // built from the Personal folder and the name passed in.
            System.IO.File.WriteAllBytes(Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\" + filename, stream.ToArray());
            stream.Close();
        }




        /// <summary>
        /// Deep copies an element tree by saving it to XAML and loading it back. The copy has no
        /// parent, so it can be stored or attached elsewhere while the original is cleared and
        /// reused. It copies property values as they stand at the time of the call.
        /// </summary>
        private object CloneUsingXaml(object o)
                    {
                        // write the XAML
                        string xaml = XamlWriter.Save(o);

                        // load it back and create a new copy
                        return XamlReader.Load(new XmlTextReader(new StringReader(xaml)));
                    }
        }
}
