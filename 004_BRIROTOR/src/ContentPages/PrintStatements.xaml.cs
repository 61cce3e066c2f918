/*
 * Lets the user pick customers and a one-month date range, downloads their statements from the WCF
 * service, lists them, and prints each statement as a summary page followed by one or more detail
 * pages. The constructor presets the range from the company's last statement date and selects
 * every customer. DownloadBtn_Click fills reportList and dataList, RemoveInactivesBtn_Click can
 * drop all-zero statements, and PrintBtn_Click walks dataList to build and print the pages.
 * DownloadBtn_Click and GoBackBtn_Click switch the visible controls between the selection view and
 * the statement view, and printing fetches invoices for each statement as it goes.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows.Media;

using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using Telerik.Windows.Documents.FormatProviders.Txt;
using System.Collections;
using System.Windows.Data;
using Telerik.Windows.Data;
using POCO_Entities;
using BRIROTOR.wcf1;
using System.Windows.Documents;
namespace BRIROTOR.ContentPages
{
    public partial class Print_Statements : Page
    {
        /// <summary>
        /// Raw statements returned by the service for the current download, appended batch by batch
        /// and emptied at the start of each download.
        /// </summary>
        public List<Statement> reportList;
        /// <summary>
        /// One entry per statement in reportList, paired with its selected customer; this list is
        /// bound to statementGrid and is the one printed, so any filter must update it as well as
        /// reportList.
        /// </summary>
        public List<PrintStatementData> dataList;

        /// <summary>
        /// Presets the range to the month of the company's last statement; a last statement on Mar
        /// 31, for example, gives Mar 1 to Mar 31. DateOfLastStatement must have a value because
        /// Value is read directly. The customer grid is then bound sorted by name and every row is
        /// selected, so a download with no changes covers all customers.
        /// </summary>
        public Print_Statements()
        {
            InitializeComponent();
            reportList = new List<Statement>();
            dataList = new List<PrintStatementData>();
            StartDatePicker.SelectedDate = new DateTime(App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement.Value.Year,App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement.Value.Month,1);
            EndDatePicker.SelectedDate = App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement;
            CertGrid.ItemsSource = App.myGlobals.customerList.OrderBy(x=>x.Name);
            // Reuses the Select All handler directly, which reads neither its sender nor its event
            // arguments.
            SelectAllBtn_Click(this,new RoutedEventArgs());
        }
        /// <summary>
        /// Keeps a statement when any of Charges, Balance, Payments or StartBalance is nonzero or
        /// null, so only statements with all four amounts equal to zero are removed. For example,
        /// Charges 0, Balance 0, Payments 0 and StartBalance 15.00 keeps the row. Both lists are
        /// filtered with the same test so they stay in step, and the grid is rebound to the new
        /// dataList.
        /// </summary>
        private void RemoveInactivesBtn_Click(object sender, RoutedEventArgs e)
        {
            reportList = reportList.Where(r => (r.Charges != 0 || r.Charges == null) || (r.Balance != 0 || r.Balance == null) || (r.Payments != 0 || r.Payments == null) || (r.StartBalance != 0 || r.StartBalance == null)).ToList();
            dataList = dataList.Where(x => (x.statement.Charges != 0 || x.statement.Charges == null) || (x.statement.Balance != 0 || x.statement.Balance == null) || (x.statement.Payments != 0 || x.statement.Payments == null) || (x.statement.StartBalance != 0 || x.statement.StartBalance == null)).ToList();
            statementGrid.ItemsSource = dataList;
        }
        /// <summary>
        /// For each entry in dataList, builds a summary page and then one or more detail pages,
        /// sending each page as its own PrintVisual job. The dialog is shown only once, so every
        /// statement uses the same printer and printable area.
        /// </summary>
        private void PrintBtn_Click(object sender, RoutedEventArgs e)
        {
            var printDlg = new System.Windows.Controls.PrintDialog();
            var result = printDlg.ShowDialog();
            // ShowDialog returns a nullable bool; anything other than true (a cancel or no result)
            // ends the method before any page is built.
            if (result == false || !(result.HasValue))
            {
                return;
            }
            foreach (var data in dataList)
            {
                #region Set Front page
                var myStatement = data.statement;
                var FrontPage = new StackPanel();
                FrontPage.Orientation = Orientation.Vertical;
                // At 96 device-independent units per inch, 672 by 912 units is 7 by 9.5 inches.
                FrontPage.Width = 672;
                FrontPage.Height = 912;
                var Header = new TextBlock();
                Header.FontWeight = FontWeights.Bold;
                // The account number comes from the non-obsolete customer whose CustomerId matches
                // the statement. The same lookup is repeated for the address, the footer and the
                // detail title. SingleOrDefault throws if more than one such customer matches.
                Header.Text = Environment.NewLine + "Statement Printed " + DateTime.Now.ToString("d") + Environment.NewLine + "Account " + App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().Number + Environment.NewLine;
                Header.TextAlignment = TextAlignment.Right;
                FrontPage.Children.Add(Header);
                var CompanyAdress = new TextBlock();
                CompanyAdress.Margin = new Thickness(0, 50, 0, 0);
                // The address block is built as location, street address, a second line only when
                // it is neither null nor empty, and then "City, State Zip".
                CompanyAdress.Text = App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().Location + Environment.NewLine + App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().FullAddress.Address + Environment.NewLine;
                if (App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().FullAddress.Address2 != null && App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().FullAddress.Address2 != "")
                {
                    CompanyAdress.Text = CompanyAdress.Text + App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().FullAddress.Address2 + Environment.NewLine;
                }
                CompanyAdress.Text = CompanyAdress.Text + App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().FullAddress.City + ", " + App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().FullAddress.State + " " + App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().FullAddress.Zip + Environment.NewLine;
                CompanyAdress.TextAlignment = TextAlignment.Left;
                FrontPage.Children.Add(CompanyAdress);

                var dateRange = new TextBlock();
                dateRange.Margin = new Thickness(0, 100, 0, 0);
                // The service period runs from the first day of the statement's month to the
                // statement date, so a statement dated Apr 30 prints Apr 1 to Apr 30. The "d"
                // format follows the current culture's short date pattern.
                dateRange.Text = Environment.NewLine + "Services for " + new DateTime(myStatement.Date.Value.Year, myStatement.Date.Value.Month, 1).ToString("d") + " to " + myStatement.Date.Value.ToString("d") + Environment.NewLine + " Statement Date: " + myStatement.Date.Value.ToString("d");
                dateRange.TextAlignment = TextAlignment.Left;
                FrontPage.Children.Add(dateRange);

                var grid = new StackPanel();
                grid.Orientation = Orientation.Horizontal;

                // totals sums every line item's TotalAmount; it is shown as the SubTotal and
                // checked against the statement's Charges. userFeeTotal sums the non-null user fee
                // amounts of the same items.
                decimal totals = 0.00m;
                decimal userFeeTotal = 0.00m;
                List<DailyActivityData> dailyData = new List<DailyActivityData>();
                // Counts line items per FeeDefinitionId; each key becomes one row of the service
                // table, with its count printed as the quantity.
                Dictionary<int, int> uniqueFeeCounter = new Dictionary<int, int>();

                // Five side-by-side text blocks form the columns of the service table. Each starts
                // with its heading and gains one line per fee, so the rows line up only by line
                // position.
                TextBlock serviceText = new TextBlock() { FontWeight = FontWeights.Bold, Width = 200, Text = "Service" + Environment.NewLine, TextAlignment = TextAlignment.Left,Margin = new Thickness(20)};
                TextBlock quantityText = new TextBlock() { FontWeight = FontWeights.Bold, Text = "Quantity" + Environment.NewLine, TextAlignment = TextAlignment.Left, Margin = new Thickness(20) };
                TextBlock unitsText = new TextBlock() { FontWeight = FontWeights.Bold, Text = "Units" + Environment.NewLine, TextAlignment = TextAlignment.Left, Margin = new Thickness(20) };
                TextBlock rateText = new TextBlock() { FontWeight = FontWeights.Bold, Text = "Rate" + Environment.NewLine, TextAlignment = TextAlignment.Right, Margin = new Thickness(20) };
                TextBlock totalsText = new TextBlock() { FontWeight = FontWeights.Bold, Text = "Totals" + Environment.NewLine, TextAlignment = TextAlignment.Right, Margin = new Thickness(20) };

                serviceText.FontWeight = FontWeights.Normal;
                quantityText.FontWeight = FontWeights.Normal;
                unitsText.FontWeight = FontWeights.Normal;
                rateText.FontWeight = FontWeights.Normal;
                totalsText.FontWeight = FontWeights.Normal;

                // Invoices cover the first day of the statement's month through the statement
                // date, matching the printed range. For example, a statement dated Jan 31 covers
                // Jan 1 through Jan 31.
                List<Invoice> invoices = App.WCFClient.getAllInvoicesbyCustomerandDateRange(myStatement.CustomerId, new DateTime(myStatement.Date.Value.Year, myStatement.Date.Value.Month, 1), myStatement.Date.Value, App.myGlobals.session.ActiveSessionId);

                // Every line item of every invoice feeds three things: the fee counter, the
                // running totals and one detail row for the back pages.
                foreach (var invoice in invoices)
                {
                    foreach (var lineItem in invoice.InvoiceLineItems)
                    {
                        // The first time a fee id is seen it is stored with a count of 1, and each
                        // later sighting adds 1; three line items with fee id 7 leave
                        // uniqueFeeCounter[7] at 3.
                        if (uniqueFeeCounter.ContainsKey(lineItem.FeeDefinitionId))
                        {
                            uniqueFeeCounter[lineItem.FeeDefinitionId] = uniqueFeeCounter[lineItem.FeeDefinitionId] + 1;
                        }
                        else
                        {
                            uniqueFeeCounter.Add(lineItem.FeeDefinitionId, 1);
                        }
                        var d = new DailyActivityData();
                        d.identification = lineItem.Identification;
                        // The grain name is the Name of the abbreviation whose id matches the line
                        // item's ACCAbbreviationId; detail rows are later grouped by this value.
                        d.grain = App.myGlobals.accAbbreviationList.Where(a => a.ACCAbbreviationId == lineItem.ACCAbbreviationId).SingleOrDefault().Name;
                        d.feeDescription = lineItem.Description;
                        // The "G" format keeps the plain decimal without a currency symbol, unlike
                        // the "C" amounts on the summary page.
                        d.Amount = lineItem.TotalAmount.ToString("G");
                        d.date = lineItem.Date;
                        totals += lineItem.TotalAmount;
                        // Only a non-null user fee amount is added, and a zero adds nothing, so
                        // the result equals the sum of all non-null user fees.
                        if (lineItem.UserFeeAmount != 0 || lineItem.UserFeeAmount == null)
                        {
                            if (lineItem.UserFeeAmount != null)
                            {
                                userFeeTotal = userFeeTotal + lineItem.UserFeeAmount.Value;
                            }
                        }
                        dailyData.Add(d);
                    }
                }
                // Table rows price each fee at the fee list's Amount times the count, not at the
                // line item amounts, so the Totals column can differ from the SubTotal built from
                // TotalAmount. For example, a count of 3 at a rate of 12.00 prints 3, 12.00 and
                // 36.00, formatted as currency.
                foreach (var feeDefinitionId in uniqueFeeCounter.Keys)
                {
                    // The fee's name, units and rate come from the global fee list, matched by
                    // FeeDefinitionId.
                    var fee = App.myGlobals.feeList.Where(f => f.FeeDefinitionId == feeDefinitionId).SingleOrDefault();
                    serviceText.Text = serviceText.Text + fee.FeeName + Environment.NewLine;
                    quantityText.Text = quantityText.Text + uniqueFeeCounter[feeDefinitionId].ToString() + Environment.NewLine;
                    unitsText.Text = unitsText.Text + fee.Units + Environment.NewLine;
                    rateText.Text = rateText.Text + fee.Amount.Value.ToString("C") + Environment.NewLine;
                    totalsText.Text = totalsText.Text + (fee.Amount.Value * uniqueFeeCounter[feeDefinitionId]).ToString("C") + Environment.NewLine;
                }
                grid.Children.Add(serviceText);
                grid.Children.Add(quantityText);
                grid.Children.Add(unitsText);
                grid.Children.Add(rateText);
                grid.Children.Add(totalsText);
                FrontPage.Children.Add(grid);

                var userFeeText = new TextBlock();
                userFeeText.Text = "CALLENIX user Fees Included in the billing totals: " + userFeeTotal.ToString("C") + Environment.NewLine;
                userFeeText.TextAlignment = TextAlignment.Right;
                userFeeText.HorizontalAlignment = HorizontalAlignment.Right;
                FrontPage.Children.Add(userFeeText);


                // The totals box is a fixed 200 by 65 panel aligned to the right. It stacks four
                // rows, each pairing a left-aligned label with a semibold amount.
                var other = new StackPanel();
                other.Orientation = Orientation.Vertical;
                other.Width = 200;
                other.Height = 65;
                other.HorizontalAlignment = HorizontalAlignment.Right;

                var subTotal = new StackPanel();
                subTotal.Orientation = Orientation.Horizontal;
                subTotal.HorizontalAlignment = HorizontalAlignment.Right;
                var subTotalText = new TextBlock();
                subTotalText.HorizontalAlignment = HorizontalAlignment.Left;
                subTotalText.Text = "SubTotal:";
                var subTotalAmount = new TextBlock();
                subTotalAmount.HorizontalAlignment = HorizontalAlignment.Right;
                subTotalAmount.FontWeight = FontWeights.SemiBold;
                subTotalAmount.Text = totals.ToString("C");
                subTotal.Children.Add(subTotalText);
                subTotal.Children.Add(subTotalAmount);

                var prev = new StackPanel();
                prev.Orientation = Orientation.Horizontal;
                prev.HorizontalAlignment = HorizontalAlignment.Right;
                var prevBalance = new TextBlock();
                prevBalance.HorizontalAlignment = HorizontalAlignment.Left;
                prevBalance.Text = "Previous Balance:";
                var prevBalanceAmount = new TextBlock();
                prevBalanceAmount.HorizontalAlignment = HorizontalAlignment.Right;
                prevBalanceAmount.FontWeight = FontWeights.SemiBold;
                // Previous Balance, Payments and Total Due are taken straight from the statement's
                // StartBalance, Payments and Balance, without recomputing them. Each needs a value
                // because Value is read.
                prevBalanceAmount.Text = myStatement.StartBalance.Value.ToString("C");
                prev.Children.Add(prevBalance);
                prev.Children.Add(prevBalanceAmount);

                var payments = new StackPanel();
                payments.Orientation = Orientation.Horizontal;
                payments.HorizontalAlignment = HorizontalAlignment.Right;
                var paymentsText = new TextBlock();
                paymentsText.HorizontalAlignment = HorizontalAlignment.Left;
                paymentsText.Text = "Payments:";
                var paymentsAmount = new TextBlock();
                paymentsAmount.HorizontalAlignment = HorizontalAlignment.Right;
                paymentsAmount.FontWeight = FontWeights.SemiBold;
                paymentsAmount.Text = myStatement.Payments.Value.ToString("C");
                payments.Children.Add(paymentsText);
                payments.Children.Add(paymentsAmount);

                var totalDue = new StackPanel();
                totalDue.Orientation = Orientation.Horizontal;
                totalDue.HorizontalAlignment = HorizontalAlignment.Right;
                var totalDueText = new TextBlock();
                totalDueText.HorizontalAlignment = HorizontalAlignment.Left;
                totalDueText.Text = "Total Due to Date:";
                var totalDueAmount = new TextBlock();
                totalDueAmount.HorizontalAlignment = HorizontalAlignment.Right;
                totalDueAmount.FontWeight = FontWeights.SemiBold;
                totalDueAmount.Text = myStatement.Balance.Value.ToString("C");
                totalDue.Children.Add(totalDueText);
                totalDue.Children.Add(totalDueAmount);

                other.Children.Add(subTotal);
                other.Children.Add(prev);
                other.Children.Add(payments);
                other.Children.Add(totalDue);
                // The warning is printed when the summed line item amounts differ from Charges.
                // This includes a null Charges, because a decimal compared with a null nullable is
                // never equal; in that case String.Format prints nothing for the statement amount.
                if (totals != myStatement.Charges)
                {
                    var warning = new TextBlock();
                    warning.Text = warning.Text + "Statment Charges do not equal the totals" + Environment.NewLine + "Fee Totals: " + totals.ToString("C") + " Statement Totals: " + String.Format("{0:C}", myStatement.Charges);
                    other.Children.Add(warning);
                }
                FrontPage.Children.Add(other);

                var Footer = new TextBlock();
                Footer.FontWeight = FontWeights.Bold;
                Footer.Text = Environment.NewLine + Environment.NewLine + "Statement Printed " + DateTime.Now.ToString("d") + Environment.NewLine + "Account " + App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().Number + Environment.NewLine;
                Footer.HorizontalAlignment = HorizontalAlignment.Right;
                FrontPage.Children.Add(Footer);


                // The page is never placed in a window, so it must be measured and arranged before
                // PrintVisual. Arranging at (72, 72) shifts the content by 72 units, three
                // quarters of an inch at 96 units per inch.
                FrontPage.Measure(new Size(printDlg.PrintableAreaWidth, printDlg.PrintableAreaHeight));
                FrontPage.Arrange(new Rect(new Point(72, 72), FrontPage.DesiredSize));
                printDlg.PrintVisual(FrontPage, "Printing Statement Summary.");

                #endregion
                #region Set the back page
                // Sorting by grain puts rows of the same grain together, so the loop below writes
                // a grain heading only when the grain changes.
                dailyData = dailyData.OrderBy(d => d.grain).ToList();

                var BackPage = new StackPanel();
                BackPage.Orientation = Orientation.Vertical;
                BackPage.Width = 672;
                BackPage.Height = 912;

                var tableHeader = new TextBlock();
                tableHeader.FontWeight = FontWeights.Bold;
                // The detail title combines the company name, the customer's number and location,
                // and the same month-start to statement-date range as the summary page.
                tableHeader.Text = App.myGlobals.currentCompanyConfig.Name + Environment.NewLine + "Detailed Billing Statement by Grain" + Environment.NewLine +App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().Number+" "+App.myGlobals.customerList.Where(c => c.BoolObsolete != true && c.CustomerId == myStatement.CustomerId).SingleOrDefault().Location+" for "+new DateTime(myStatement.Date.Value.Year, myStatement.Date.Value.Month, 1).ToString("d")+" to "+myStatement.Date.Value.ToString("d");
                tableHeader.TextAlignment = TextAlignment.Center;
                BackPage.Children.Add(tableHeader);
                var columnsWrapper = new StackPanel();
                columnsWrapper.Orientation = Orientation.Horizontal;

                var column1 = new StackPanel();
                column1.Orientation = Orientation.Vertical;
                var column2 = new StackPanel();
                column2.Orientation = Orientation.Vertical;

                // Each column border is 81 percent of the printable height tall and the printable
                // width divided by 2.45 wide; for a printable width of 816 that is about 333
                // units.
                var border1 = new Border();
                border1.BorderThickness = new Thickness(1);
                border1.BorderBrush = Brushes.Black;
                border1.Height = printDlg.PrintableAreaHeight * .81;
                border1.Width = printDlg.PrintableAreaWidth / 2.45;


                var border2 = new Border();
                border2.BorderThickness = new Thickness(1);
                border2.BorderBrush = Brushes.Black;
                border2.Height = printDlg.PrintableAreaHeight * .81;
                border2.Width = printDlg.PrintableAreaWidth / 2.45;

                // The same header text blocks are added back to the cleared columns at every page
                // break, so each detail page starts both columns with them.
                var TableDataHeader1 = new TextBlock();
                TableDataHeader1.FontSize = 9;
                TableDataHeader1.Margin = new Thickness(10, 0, 0, 0);
                TableDataHeader1.Text = "Date\t\tDescription\t\tIdentification\t           Amount";
                TableDataHeader1.TextAlignment = TextAlignment.Left;
                column1.Children.Add(TableDataHeader1);

                var TableDataHeader2 = new TextBlock();
                TableDataHeader2.FontSize = 9;
                TableDataHeader2.Margin = new Thickness(10, 0, 0, 0);
                TableDataHeader2.Text = "Date\t\tDescription\t\tIdentification\t          Amount";
                TableDataHeader2.TextAlignment = TextAlignment.Left;
                column2.Children.Add(TableDataHeader2);

                // grainName starts as "New" so that the first row normally writes a heading.
                // totalLength is the running height estimate for the current page, counted across
                // both columns.
                var grainName = "New";
                Double totalLength = 0;

                // pageData maps page numbers, starting at 1, to a pair of column snapshots keyed 1
                // for the left column and 2 for the right.
                var pageData = new Dictionary<int, Dictionary<int, StackPanel>>();
                var pageCount = 1;

                foreach (var d in dailyData)
                {
                    var indivData = new StackPanel();
                    indivData.Orientation = Orientation.Horizontal;
                    var Date = new TextBlock();
                    Date.Width = 73;
                    Date.FontSize = 8;
                    Date.Margin = new Thickness(10, 0, 0, 0);
                    var Description = new TextBlock();
                    Description.Width = 107;
                    Description.FontSize = 8;
                    var Identification = new TextBlock();
                    Identification.Width = 90;
                    Identification.FontSize = 8;
                    var Amount = new TextBlock();
                    Amount.Width = 40;
                    Amount.TextAlignment = TextAlignment.Right;
                    Amount.FontSize = 8;

                    // A grain heading adds 12 to totalLength and goes into whichever column the
                    // current length falls in.
                    if (grainName != d.grain)
                    {
                        grainName = d.grain;
                        var grainNameText = new TextBlock();
                        grainNameText.FontWeight = FontWeights.Bold;
                        grainNameText.FontSize = 11;
                        grainNameText.Margin = new Thickness(10, 0, 0, 0);
                        grainNameText.Text = grainName;
                        grainNameText.TextAlignment = TextAlignment.Left;
                        if (totalLength <= 844)
                        {
                            column1.Children.Add(grainNameText);
                        }
                        else if (totalLength > 844 && totalLength <= 1688)
                        {
                            column2.Children.Add(grainNameText);
                        }
                        totalLength += 12;
                    }

                    Date.Text = Convert.ToDateTime(d.date).ToString("MM/dd/yyyy");
                    Description.Text = d.feeDescription;
                    Identification.Text = d.identification;
                    Amount.Text = d.Amount;
                    indivData.Children.Add(Date);
                    indivData.Children.Add(Description);
                    indivData.Children.Add(Identification);
                    indivData.Children.Add(Amount);
                    // Each row adds 8. Rows go to the left column while the total is 844 or less,
                    // to the right column up to 1688, and past that they start a new page.
                    // Example: a heading makes 12 and row k makes 12 + 8k, so rows 1 to 104 fill
                    // the left column (844), rows 105 to 209 the right (1684), and row 210 reaches
                    // 1692 and starts a page.
                    totalLength += 8;

                    if (totalLength <= 844)
                    {
                        column1.Children.Add(indivData);
                    }
                    else if (totalLength > 844 && totalLength <= 1688)
                    {
                        column2.Children.Add(indivData);
                    }
                    else if (totalLength > 1688)
                    {
                        totalLength = 0;
                        var pageWithCol1and2 = new Dictionary<int, StackPanel>();

                        pageWithCol1and2.Add(1, (StackPanel)this.CloneUsingXaml(column1));
                        pageWithCol1and2.Add(2, (StackPanel)this.CloneUsingXaml(column2));

                        pageData.Add(pageCount, pageWithCol1and2);
                        pageCount++;
                        column1.Children.Clear();
                        column2.Children.Clear();
                        column1.Children.Add(TableDataHeader1);
                        column2.Children.Add(TableDataHeader2);
                        column1.Children.Add(indivData);
                        totalLength += 8;
                    }
                }
                // Stores the last partial page. totalLength is above zero whenever at least one
                // row was seen, because a break leaves it at 8; an empty dailyData therefore
                // prints no detail page.
                if (totalLength > 0)
                {
                    totalLength = 0;
                    var pageWithCol1and2 = new Dictionary<int, StackPanel>();

                    pageWithCol1and2.Add(1, (StackPanel)this.CloneUsingXaml(column1));
                    pageWithCol1and2.Add(2, (StackPanel)this.CloneUsingXaml(column2));

                    pageData.Add(pageCount, pageWithCol1and2);
                    pageCount++;
                    column1.Children.Clear();
                    column2.Children.Clear(); 
                    column1.Children.Add(TableDataHeader1);
                    column2.Children.Add(TableDataHeader2);
                }
                // Each stored page is printed by reusing border1, border2, columnsWrapper and
                // BackPage. Keys 1 and 2 of the page's dictionary fill the left and right panels.
                foreach (var pair in pageData)
                {
                    var leftData = new StackPanel();
                    var rightData = new StackPanel();
                    foreach (var pair2 in pair.Value)
                    {
                        switch (pair2.Key)
                        {
                            case 1:
                                leftData = pair2.Value;
                                break;
                            case 2:
                                rightData = pair2.Value;
                                break;
                        }
                    }
                    border1.Child = leftData;
                    border2.Child = rightData;
                    columnsWrapper.Children.Add(border1);
                    columnsWrapper.Children.Add(border2);
                    BackPage.Children.Add(columnsWrapper);
                    BackPage.Measure(new Size(printDlg.PrintableAreaWidth, printDlg.PrintableAreaHeight));
                    BackPage.Arrange(new Rect(new Point(72, 72), BackPage.DesiredSize));
                    printDlg.PrintVisual(BackPage, "Printing Statement Details.");
                    // Detaching the children and clearing the wrappers lets the same borders and
                    // wrapper be added again for the next page, because a WPF element can have
                    // only one parent.
                    border1.Child = null;
                    border2.Child = null;
                    columnsWrapper.Children.Clear();
                    BackPage.Children.Clear();
                }
                #endregion
            }
        }

        /// <summary>
        /// Makes a deep copy of an element by writing it to a XAML string with XamlWriter and
        /// loading it back with XamlReader. The result is a new object tree with no parent, which
        /// can be set as a Border's child.
        /// </summary>
        private Object CloneUsingXaml(Object o)
        {
            string xaml = System.Windows.Markup.XamlWriter.Save(o);
            return System.Windows.Markup.XamlReader.Load(new System.Xml.XmlTextReader(new System.IO.StringReader(xaml)));
        }

        /// <summary>
        /// Keeps the start date on the first of a month no earlier than Jan 1 2011, and sets the
        /// end to the last day of that month. Example: picking Mar 17 2012 gives Mar 1 2012, and
        /// Mar 1 plus one month minus one day gives Mar 31 2012.
        /// </summary>
        private void StartDatePicker_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            DateTime startdate = new DateTime(2011, 1, 1);
            // DateTime.CompareTo returns a positive value when given null, so clearing the picker
            // also resets it to Jan 1 2011 and shows the alert.
            if (startdate.CompareTo(StartDatePicker.SelectedDate) > 0)
            {
                StartDatePicker.SelectedDate = startdate;
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "The ealiest statementst that can be retrieved are from Jan 2011.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
            else
            {
                StartDatePicker.SelectedDate = new DateTime(StartDatePicker.SelectedDate.Value.Year, StartDatePicker.SelectedDate.Value.Month, 1);
            }
            EndDatePicker.SelectedDate = StartDatePicker.SelectedDate.Value.AddMonths(1).AddDays(-1);
        }

        /// <summary>
        /// Caps the end date at the company's last statement date and shows an alert naming that
        /// month. It then moves the start to the first of the end month, keeping the range within
        /// one month.
        /// </summary>
        private void EndDatePicker_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The cast requires DateOfLastStatement to have a value.
            DateTime lastStatementDate = (DateTime)App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement;
            if (lastStatementDate != EndDatePicker.SelectedDate && lastStatementDate.CompareTo(EndDatePicker.SelectedDate) < 0)
            {
                EndDatePicker.SelectedDate = lastStatementDate;
                var dp = new DialogParameters();
                // The "Y" format writes the month and year in the current culture.
                string text = "Statements have not been created for this month yet." + Environment.NewLine + "The last statement created was on " + App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement.Value.ToString("Y");
                dp.Content = new TextBlock() { Text = text, TextWrapping = TextWrapping.Wrap, Width = 250 };
                dp.Owner = App.myGlobals.BRIROTORMainWindow;
                dp.DialogStartupLocation = WindowStartupLocation.CenterOwner;
                RadWindow.Alert(dp);
            }
            StartDatePicker.SelectedDate = new DateTime(EndDatePicker.SelectedDate.Value.Year, EndDatePicker.SelectedDate.Value.Month, 1);
        }

        /// <summary>
        /// Downloads statements for the customers selected in CertGrid over the chosen range,
        /// builds dataList from them, binds it to statementGrid and switches the page to the
        /// statement view.
        /// </summary>
        public void DownloadBtn_Click(object sender, RoutedEventArgs e)
        {
            // Both lists are cleared first so that a new download replaces the previous
            // results.
            reportList.Clear();
            dataList.Clear();
            List<CustomerConfig> CustomersToUpdate = new List<CustomerConfig>();
            // SelectedItems is cast to CustomerConfig, so every selected row must be of that type.
            IList temp = CertGrid.SelectedItems;
            List<CustomerConfig> selectedCusotmers = temp.Cast<CustomerConfig>().ToList();
            CustomersToUpdate = selectedCusotmers;
            List<Int32> customerslist = new List<Int32>();
            foreach (var customer in CustomersToUpdate)
            {
                customerslist.Add(customer.CustomerId);
            }
            // Statements are requested at most 500 customer ids per service call, starting at the
            // position after the ids already sent. For example, 1200 customers take
            // three calls, of 500, 500 and 200 ids.
            int offset = 0;
            // Because this is a do-while, the service is called once even when no customers are
            // selected: 0 minus 0 is below 500, so an empty id list is sent.
            do
            {
                if ((customerslist.Count) - offset < 500)
                {
                    reportList.InsertRange(reportList.Count, App.WCFClient.getAllStatementsbyCustomers((DateTime)StartDatePicker.SelectedValue, (DateTime)EndDatePicker.SelectedValue, customerslist.GetRange(offset, (customerslist.Count) - offset), App.myGlobals.session.ActiveSessionId));
                    offset = customerslist.Count;
                }
                else
                {
                    reportList.InsertRange(reportList.Count, App.WCFClient.getAllStatementsbyCustomers((DateTime)StartDatePicker.SelectedValue, (DateTime)EndDatePicker.SelectedValue, customerslist.GetRange(offset, 500), App.myGlobals.session.ActiveSessionId));
                    offset += 500;
                }


            } while (offset < customerslist.Count);

            // Each statement is paired with the first selected customer that has its CustomerId,
            // or with null if none matches.
            foreach (var s in reportList)
            {
                dataList.Add(new PrintStatementData(s, CustomersToUpdate.Where(x => x.CustomerId == s.CustomerId).FirstOrDefault()));
            }
            statementGrid.ItemsSource = dataList;
            statementGrid.Rebind();
            // Shows the statement view and hides the selection controls; GoBackBtn_Click reverses
            // exactly these eight settings.
            GoBackBtn.Visibility = Visibility.Visible;
            PrintBtn.Visibility = Visibility.Visible;
            RemoveInactivesBtn.Visibility = Visibility.Visible;
            statementGrid.Visibility = Visibility.Visible;
            DownloadBtn.Visibility = Visibility.Hidden;
            SelectAllBtn.Visibility = Visibility.Hidden;
            ClearAllBtn.Visibility = Visibility.Hidden;
            SpecPanel.Visibility = Visibility.Hidden;
        }
        private void SelectAllBtn_Click(object sender, RoutedEventArgs e)
        {
            CertGrid.SelectAll();
        }

        private void ClearAllBtn_Click(object sender, RoutedEventArgs e)
        {
            CertGrid.SelectedItems.Clear();
        }
        #region filter,sort,drag,hide etc...
        /// <summary>
        /// Fixes both grids to the available content height minus a fixed allowance. Setting the
        /// minimum and maximum to the same value makes the height exact.
        /// </summary>
        private void GridHeightHack(object sender, RoutedEventArgs e)
        {
            CertGrid.MaxHeight = App.myGlobals.contentHeight - 94;
            CertGrid.MinHeight = App.myGlobals.contentHeight - 94;
            statementGrid.MaxHeight = App.myGlobals.contentHeight - 67;
            statementGrid.MinHeight = App.myGlobals.contentHeight - 67;
        }
        /// <summary>
        /// Each of the four sort handlers rebinds CertGrid to a newly ordered sequence taken from
        /// the global customer list, instead of sorting the existing view. Each also marks the
        /// event handled, so it goes no further along the route.
        /// </summary>
        private void SortClickNumberAsc(object sender, RoutedEventArgs e)
        {
            CertGrid.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Number);
            CertGrid.Items.Refresh();
            e.Handled = true;
        }
        private void SortClickNumberDesc(object sender, RoutedEventArgs e)
        {
            CertGrid.ItemsSource = App.myGlobals.customerList.OrderByDescending(x => x.Number);
            CertGrid.Items.Refresh();
            e.Handled = true;
        }
        private void SortClickCustomerAsc(object sender, RoutedEventArgs e)
        {
            CertGrid.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            CertGrid.Items.Refresh();
            e.Handled = true;
        }
        private void SortClickCustomerDesc(object sender, RoutedEventArgs e)
        {
            CertGrid.ItemsSource = App.myGlobals.customerList.OrderByDescending(x => x.Name);
            CertGrid.Items.Refresh();
            e.Handled = true;
        }
        /// <summary>
        /// Replaces any existing sort on the default view of CertGrid's source with a single sort
        /// on the named property, then refreshes the view.
        /// </summary>
        private void Sort(string sortBy, ListSortDirection direction)
        {
            ICollectionView dataView = CollectionViewSource.GetDefaultView(CertGrid.ItemsSource);

            dataView.SortDescriptions.Clear();
            SortDescription sd = new SortDescription(sortBy, direction);
            dataView.SortDescriptions.Add(sd);
            dataView.Refresh();
        }
        /// <summary>
        /// These fields remember the last clicked header and its direction, so a second click on
        /// the same header reverses the order.
        /// </summary>
        private GridViewColumnHeader _lastHeaderClicked = null;
        private ListSortDirection _lastDirection = ListSortDirection.Ascending;
        /// <summary>
        /// A click on a new header sorts ascending, a click on the same header flips the direction,
        /// and padding headers are ignored. The header text is used as the property name to sort
        /// by, so it must match a property of the items. The clicked column gets an up or down
        /// arrow template, and the previous column's template is cleared.
        /// </summary>
        private void GridViewColumnHeaderHandler(object sender, RoutedEventArgs e)
        {

            GridViewColumnHeader headerClicked = e.OriginalSource as GridViewColumnHeader;

            if (headerClicked != null)
            {
                if (headerClicked.Role != GridViewColumnHeaderRole.Padding)
                {
                    ListSortDirection direction;

                    if (headerClicked != _lastHeaderClicked)
                    {
                        direction = ListSortDirection.Ascending;
                    }
                    else
                    {
                        if (_lastDirection == ListSortDirection.Ascending)
                        {
                            direction = ListSortDirection.Descending;
                        }
                        else
                        {
                            direction = ListSortDirection.Ascending;
                        }
                    }

                    string header = headerClicked.Column.Header as string;

                    Sort(header, direction);

                    if (direction == ListSortDirection.Ascending)
                    {

                        headerClicked.Column.HeaderTemplate = this.Resources["HeaderTemplateArrowUp"] as DataTemplate;
                    }
                    else
                    {

                        headerClicked.Column.HeaderTemplate = this.Resources["HeaderTemplateArrowDown"] as DataTemplate;
                    }

                    if (_lastHeaderClicked != null && _lastHeaderClicked != headerClicked)
                    {
                        _lastHeaderClicked.Column.HeaderTemplate = null;
                    }

                    _lastHeaderClicked = headerClicked;
                    _lastDirection = direction;
                }
            }
        }
        #endregion

        /// <summary>
        /// Returns to the customer selection view. reportList and dataList are kept until the next
        /// download clears them.
        /// </summary>
        private void GoBackBtn_Click(object sender, RoutedEventArgs e)
        {
            GoBackBtn.Visibility = Visibility.Hidden;
            PrintBtn.Visibility = Visibility.Hidden;
            RemoveInactivesBtn.Visibility = Visibility.Hidden;
            statementGrid.Visibility = Visibility.Hidden;
            DownloadBtn.Visibility = Visibility.Visible;
            SelectAllBtn.Visibility = Visibility.Visible;
            ClearAllBtn.Visibility = Visibility.Visible;
            SpecPanel.Visibility = Visibility.Visible;
        }
    }
}
