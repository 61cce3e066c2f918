/*
 * Builds two lists of parties that have results waiting to go out, one row per customer
 * configuration and one per consignee, and lets the user open one party to pick email and fax per
 * ticket before queueing the send on a background thread. PopulateEmailGrid and
 * PopulateConsigneeEmailGrid merge proofed, unprinted inspections from
 * App.myGlobals.inspectionList with unsent records from App.myGlobals.resultsEmailInspectionList,
 * counting tickets per party and keeping only parties with a non-blank preference. A double-click
 * or view button fills an overview grid, records the party's preference, and about 50 ms later
 * applies it to the email and fax columns and the select-all boxes. DeleteBtn_Click toggles
 * tickets in and out of deleteList. The send buttons copy the chosen inspection ids into
 * sendEmailFaxThreadData and start one thread. The matching completion handler clears the shared
 * flags, closes the progress window and shows the returned text in a browser.
 */
#pragma warning disable 1591

namespace BRIROTOR.ContentPages {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Markup;
    using System.Windows.Media;
    using System.Windows.Media.Imaging;
    using System.Linq;
    using System.Collections.Generic;
    using POCO_Entities;
    using Telerik.Windows.Controls;
    using Telerik.Windows.Controls.Chromes;
    using Telerik.Windows.Controls.GridView;
    using System.Web;
    using BRIROTOR;
    using Telerik.Windows;
    using System.Windows.Input;
    using System.Threading;

    /// <summary>
    /// SendEmailsandFaxes.xaml の相互作用ロジック
    /// </summary>
    public partial class SendEmailsandFaxes : System.Windows.Controls.Page, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector {
        /// <summary>
        /// This holds the InspectionIds the user left out of the current send. It is null until
        /// UpdateList runs.
        /// </summary>
        public List<int> deleteList;
        /// <summary>
        /// Taken when the customer send starts and subtracted from the finish time in
        /// OverviewSendComplete to log how long the send took.
        /// </summary>
        public DateTime overviewEventStart;
        /// <summary>
        /// Consignee counterpart of overviewEventStart, read by ConsigneeOverviewSendComplete.
        /// </summary>
        public DateTime consigneeOverviewEventStart;
        /// <summary>
        /// The one data object handed to every send thread. It carries the id lists and party id
        /// in, the emailText and faxText back out, and the isThreadAlive flag that blocks a second
        /// send.
        /// </summary>
        public SendEmailAndFaxesThreadData sendEmailFaxThreadData;
        /// <summary>
        /// Worker created for each send; its OverviewSend or ConsigneeOverviewSend method is the
        /// thread's entry point.
        /// </summary>
        public SendEmailAndFaxesThread EmailAndFaxThreadObj;
        /// <summary>
        /// The latest send thread, also stored in sendEmailFaxThreadData.emailFaxThread.
        /// </summary>
        public Thread SendEmailsAndFaxesThread_Thread;
        /// <summary>
        /// isEmail, isFax and isEmailAndFax record which channels the open overview offers.
        /// DeleteBtn_Click reads them, and BackBtn_Click and the send-complete handlers reset them.
        /// </summary>
        public bool isEmail = false;
        public bool isFax = false;
        public bool isEmailAndFax = false;
        /// <summary>
        /// Holds "EF", "F" or "E" after an overview is populated. If a party's PreferredResults
        /// matches none of those forms, it is left unchanged from the previous overview.
        /// </summary>
        public string preference = "";
        /// <summary>
        /// Customer id of the last inspection row built for the open customer overview, or of the
        /// first unsent record when there are no such rows. It is copied into the thread data at
        /// send and set back to 0 when the customer send completes.
        /// </summary>
        public int customerID = 0;
        /// <summary>
        /// Consignee id for the open consignee overview, set the same way as customerID and copied
        /// into the thread data at send. The completion handler does not reset it.
        /// </summary>
        public int consigneeID = 0;

        /// <summary>
        /// Progress window created by either send button and closed by the matching completion
        /// handler, so a completion must follow a send on the same page.
        /// </summary>
        private radProgress progress;

        /// <summary>
        /// The wait cursor set here stays until Page_Loaded sets the arrow back. The thread data
        /// lists start out empty, so they are non-null before any send replaces them.
        /// </summary>
        public SendEmailsandFaxes()
        {
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Wait;
            this.InitializeComponent();
            
            sendEmailFaxThreadData = new SendEmailAndFaxesThreadData();
            sendEmailFaxThreadData.emailList = new List<int>();
            sendEmailFaxThreadData.faxList = new List<int>();
            sendEmailFaxThreadData.deleteList = new List<int>();
        }

        #region customer
        /// <summary>
        /// Opens the customer overview for the row under the mouse. ParentOfType walks up from the
        /// clicked element, so a double-click on a header or on empty space finds no row and does
        /// nothing.
        /// </summary>
        private void EmailGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var originalSource = e.OriginalSource as UIElement;
            if (originalSource != null)
            {
                var dependencyParent = originalSource.ParentOfType<GridViewRow>();
                if (dependencyParent != null && dependencyParent.Item != null)
                {
                    OverallCompanyPanel.Visibility = Visibility.Collapsed;
                    OverallConsigneePanel.Visibility = Visibility.Collapsed;
                    CustomerPanel.Visibility = Visibility.Visible;

                    BtnPanel.Visibility = Visibility.Visible;
                    OverviewSendBtn.Visibility = Visibility.Visible;
                    ConsigneeOverviewSendBtn.Visibility = Visibility.Collapsed;

                    EmailData rowData = (EmailData)dependencyParent.Item;
                    // Fills the overview grid and sets preference. The column and checkbox setup
                    // follows later, from the work item this call queues.
                    PopulateEmailGridCustomerOverview(rowData);  
                    
                    OverviewSendBtn.Focus();
                }
            }
        }

        /// <summary>
        /// Groups ticket counts by CustomerConfigId. For example, two qualifying inspections for
        /// config 7 and one unsent results record for config 7 give a single row with
        /// NumberOfTickets 3. The grid is then rebound sorted by customer name.
        /// </summary>
        public void PopulateEmailGrid()
        {
            Dictionary<long, EmailData> list = new Dictionary<long, EmailData>();

            // Keeps inspections that are proofed, not printed and have no ResultSentLogId, and
            // leaves out the six named certificate types. The same six names appear again in the
            // loop below and in each overview query.
            List<Inspection> localInspections =
                App.myGlobals.inspectionList.Where(
                 x => x.BoolProofed == true && x.BoolPrinted == false && !x.ResultSentLogId.HasValue && x.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)" && x.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam"
                ).ToList();
            foreach (Inspection inspection in localInspections)
            {
                if (inspection.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)" && inspection.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)" && inspection.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)" && inspection.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)" && inspection.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)" && inspection.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam")
                {
                    // A config already in the dictionary only has its count raised, so each party
                    // appears once no matter how many tickets it has.
                    if (list.ContainsKey(inspection.CustomerConfigId))
                    {
                        list[inspection.CustomerConfigId].NumberOfTickets += 1;
                    }
                    else
                    {
                        EmailData a = new EmailData();
                        a.CustConfigId = inspection.CustomerConfigId;
                        // The customer configuration is loaded on demand through the WCF client
                        // and stored on the inspection. PopulateEmailGridCustomerOverview later
                        // reads inspection.CustomerConfig.Customer without loading it. If the call
                        // returns null, name, count and preference keep their defaults, and the
                        // blank-preference check below leaves the config out.
                        if (inspection.CustomerConfig == null)
                        {
                            inspection.CustomerConfig = App.WCFClient.getCustomerConfig(inspection.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                            if (inspection.CustomerConfig != null)
                            {
                                a.CustomerName = inspection.CustomerConfig.Name;
                                a.NumberOfTickets = 1;
                                if (inspection.CustomerConfig.Customer != null)
                                {
                                    a.PreferredResults = inspection.CustomerConfig.Customer.PreferredResults;
                                }
                            }
                        }
                        else
                        {
                            a.CustomerName = inspection.CustomerConfig.Name;
                            a.NumberOfTickets = 1;
                            if (inspection.CustomerConfig.Customer != null)
                            {
                                a.PreferredResults = inspection.CustomerConfig.Customer.PreferredResults;
                            }
                        }
                        a.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                        // A config with a blank preference is never added. Each later inspection
                        // for it therefore takes this else branch again, including the WCF load
                        // when CustomerConfig is still null, and it never gets a row.
                        if (!String.IsNullOrWhiteSpace(a.PreferredResults))
                        {
                            list.Add(inspection.CustomerConfigId, a);
                        }
                    }
                }
            }

            // Second source: results records with no ResultsSentLogId. Their counts merge into any
            // row built from inspections with the same CustomerConfigId.
            List<ResultsEmailInspection> results = App.myGlobals.resultsEmailInspectionList.Where(
                 x => !x.ResultsSentLogId.HasValue).ToList();
            foreach (ResultsEmailInspection result in results)
            {
                if (!result.ResultsSentLogId.HasValue)
                {
                    if (list.ContainsKey(result.CustomerConfigId))
                    {
                        list[result.CustomerConfigId].NumberOfTickets += 1;
                    }
                    else
                    {
                        EmailData data = new EmailData();
                        data.CustConfigId = result.CustomerConfigId;
                        data.CustomerName = result.CustomerName;
                        data.PreferredResults = result.PreferredResults;
                        data.NumberOfTickets = 1;
                        data.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                        // As with inspections, only a non-blank preference creates a row. Records
                        // for a config that has no row add nothing.
                        if (!String.IsNullOrWhiteSpace(data.PreferredResults))
                        {
                            list.Add(result.CustomerConfigId, data);
                        }
                    }
                }
            }
            
            // The dictionary values are flattened and ordered by name. ItemsSource receives the
            // ordered sequence rather than a list.
            List<EmailData> emailDataList = new List<EmailData>();
            foreach (KeyValuePair<long, EmailData> kvp in list)
            {
                emailDataList.Add(kvp.Value);
            }
            EmailGrid.ItemsSource = emailDataList.OrderBy(x => x.CustomerName);
            EmailGrid.Rebind();
            getHeight();
        }

        /// <summary>
        /// Shows the party's name and preference and builds the ticket rows for one customer
        /// configuration. The preference test upper-cases first: "ef" or "FE" gives "Email &amp;
        /// Fax" and "EF"; "F" gives "Fax"; "E" gives "Email". A value such as "EX" matches none, so
        /// the label reads "Prefers: " and preference keeps its old value. PreferredResults must be
        /// non-null here, which holds for rows built by PopulateEmailGrid.
        /// </summary>
        public void PopulateEmailGridCustomerOverview(EmailData data)
        {
            CustomerNameLbl.Content = data.CustomerName;
            String prefers = "";
            if (data.PreferredResults.ToUpper().Contains("E") && data.PreferredResults.ToUpper().Contains("F"))
            {
                prefers += "Email & Fax";
                preference = "EF";
            }
            else
            {
                if (data.PreferredResults.ToUpper().Equals("F"))
                {
                    prefers += "Fax";
                    preference = "F";
                }
                if (data.PreferredResults.ToUpper().Equals("E"))
                {
                    prefers += "Email";
                    preference = "E";
                }
            }
            CustomerPreferesLbl.Content = "Prefers: " + prefers;

            // Same filter as PopulateEmailGrid, narrowed to this CustomerConfigId.
            List<Inspection> inspectionsList =
                App.myGlobals.inspectionList.Where(
                 x => x.BoolProofed == true && x.BoolPrinted == false && x.CustomerConfigId == data.CustConfigId && !x.ResultSentLogId.HasValue && x.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)" && x.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam"
                 ).ToList();

            // Unsent results records for the same config. They are appended unchanged after the
            // rows built from inspections.
            List<ResultsEmailInspection> results = App.myGlobals.resultsEmailInspectionList.Where(
                                         x => x.CustomerConfigId == data.CustConfigId && !x.ResultsSentLogId.HasValue).ToList();
            List<ResultsEmailInspection> resultsList = new List<ResultsEmailInspection>();
            
            foreach (Inspection inspection in inspectionsList)
            {
                if (inspection.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)" && inspection.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam")
                {
                    // Reads CustomerConfig.Customer without a null check, so it depends on the
                    // configuration loaded during PopulateEmailGrid.
                    if (!String.IsNullOrWhiteSpace(inspection.CustomerConfig.Customer.PreferredResults))
                    {
                        ResultsEmailInspection r = new ResultsEmailInspection();

                        r.ACC = inspection.ACCAbbreviation.Name;
                        r.ConsigneeId = inspection.ConsigneeId;
                        if (inspection.Consignee != null)
                        {
                            r.ConsigneeName = inspection.Consignee.Name;
                        }
                        else
                        {
                            r.ConsigneeName = "";
                        }
                        r.CustomerConfigId = inspection.CustomerConfigId;
                        r.CustomerId = inspection.CustomerConfig.CustomerId;

                        // Overwritten on every row, so after the loop it holds the customer id of
                        // the last qualifying inspection.
                        customerID = inspection.CustomerConfig.CustomerId;

                        r.CustomerName = inspection.CustomerConfig.Name;
                        r.Grade = inspection.GradeText;
                        r.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                        r.InspectionId = inspection.InspectionId;
                        r.PanTicketNumber = inspection.PanTicketNumber;
                        r.PermitNumber = inspection.PermitNumber;
                        r.PreferredResults = inspection.CustomerConfig.Customer.PreferredResults;
                        r.ServicePointName = inspection.ServicePoint.Name;

                        resultsList.Add(r);
                        // These flags are set from the raw preference with a case-sensitive
                        // Contains, so only upper-case "E" and "F" set them. The select-all
                        // handlers may overwrite them later for rows that exist in the grid.
                        if (r.PreferredResults.Contains("E"))
                        {
                            r.isEmail = true;
                        }
                        if (r.PreferredResults.Contains("F"))
                        {
                            r.isFax = true;
                        }
                    }
                }
            }
            // With no local inspections, the customer id falls back to the first unsent record. If
            // there are no records either, customerID keeps its previous value.
            if (inspectionsList.Count == 0)
            {
                ResultsEmailInspection n = results.FirstOrDefault();
                if (n != null)
                {
                    customerID = n.CustomerId;
                }
            }

            resultsList.AddRange(results);

            EmailGridCustomerOverview.ItemsSource = resultsList;
            EmailGridCustomerOverview.Rebind();
            // Every row starts selected. EmailGridCustomerOverview_DataLoaded selects all again
            // after the grid finishes loading.
            EmailGridCustomerOverview.SelectAll();
            getHeight();
            // A pool thread waits about 50 ms and then uses Dispatcher.Invoke to run
            // enableDisableCustomer on the UI thread. The column and select-all changes therefore
            // happen after this method has returned and the rebind above has been processed.
            System.Threading.ThreadPool.QueueUserWorkItem(
                new WaitCallback(delegate(object state)
                {
                    Thread.Sleep(50);
                    this.Dispatcher.Invoke(new Action(() =>
                    {
                        enableDisableCustomer(preference);
                    }));
                })
            );
        }

        /// <summary>
        /// Maps preference to the overview: column 0 is treated as the email column and column 1 as
        /// the fax column. It also sets the page's channel flags, which DeleteBtn_Click reads.
        /// Setting a select-all box to checked raises its Checked handler only when the box was
        /// unchecked before, which is why BackBtn_Click clears all four boxes. The flags are only
        /// ever set to true here.
        /// </summary>
        private void enableDisableCustomer(String prefers)
        {
            if (prefers.Contains("E") && prefers.Contains("F"))
            {
                isEmailAndFax = true;

                emailSelectAll.IsEnabled = true;
                faxSelectAll.IsEnabled = true;

                EmailGridCustomerOverview.Columns[0].IsVisible = true;
                EmailGridCustomerOverview.Columns[1].IsVisible = true;

                emailSelectAll.Visibility = System.Windows.Visibility.Visible;
                faxSelectAll.Visibility = System.Windows.Visibility.Visible;

                emailSelectAll.IsChecked = true;
                faxSelectAll.IsChecked = true;
            }
            else
            {
                // Fax only: the email column and its select-all box are hidden and disabled, and
                // only the fax box is checked.
                if (prefers.Equals("F"))
                {
                    isFax = true;

                    emailSelectAll.IsEnabled = false;
                    faxSelectAll.IsEnabled = true;

                    emailSelectAll.Visibility = System.Windows.Visibility.Collapsed;
                    faxSelectAll.Visibility = System.Windows.Visibility.Visible;

                    EmailGridCustomerOverview.Columns[0].IsVisible = false;
                    EmailGridCustomerOverview.Columns[1].IsVisible = true;

                    faxSelectAll.IsChecked = true;
                }
                // Email only: the fax side is hidden and disabled. "EF" never reaches this branch,
                // because Contains already matched it above.
                if (prefers.Equals("E"))
                {
                    isEmail = true;

                    emailSelectAll.IsEnabled = true;
                    faxSelectAll.IsEnabled = false;

                    faxSelectAll.Visibility = System.Windows.Visibility.Collapsed;
                    emailSelectAll.Visibility = System.Windows.Visibility.Visible;

                    EmailGridCustomerOverview.Columns[0].IsVisible = true;
                    EmailGridCustomerOverview.Columns[1].IsVisible = false;

                    emailSelectAll.IsChecked = true;
                }
            }
        }
        #endregion

        #region Consignee
        /// <summary>
        /// Same mapping as enableDisableCustomer, applied to the consignee overview grid and the
        /// Con select-all boxes. It shares the isEmail, isFax and isEmailAndFax flags with the
        /// customer side.
        /// </summary>
        private void enableDisableConsignee(String prefers)
        {
            if (prefers.Contains("E") && prefers.Contains("F"))
            {
                isEmailAndFax = true;

                emailConSelectAll.IsEnabled = true;
                faxConSelectAll.IsEnabled = true;

                EmailGridConsigneeOverview.Columns[0].IsVisible = true;
                EmailGridConsigneeOverview.Columns[1].IsVisible = true;

                emailConSelectAll.Visibility = System.Windows.Visibility.Visible;
                faxConSelectAll.Visibility = System.Windows.Visibility.Visible;

                emailConSelectAll.IsChecked = true;
                faxConSelectAll.IsChecked = true;
            }
            else
            {
                if (prefers.Equals("F"))
                {
                    isFax = true;

                    emailConSelectAll.IsEnabled = false;
                    faxConSelectAll.IsEnabled = true;

                    emailConSelectAll.Visibility = System.Windows.Visibility.Collapsed;
                    faxConSelectAll.Visibility = System.Windows.Visibility.Visible;

                    EmailGridConsigneeOverview.Columns[0].IsVisible = false;
                    EmailGridConsigneeOverview.Columns[1].IsVisible = true;

                    faxConSelectAll.IsChecked = true;
                }
                if (prefers.Equals("E"))
                {
                    isEmail = true;

                    emailConSelectAll.IsEnabled = true;
                    faxConSelectAll.IsEnabled = false;

                    faxConSelectAll.Visibility = System.Windows.Visibility.Collapsed;
                    emailConSelectAll.Visibility = System.Windows.Visibility.Visible;

                    EmailGridConsigneeOverview.Columns[0].IsVisible = true;
                    EmailGridConsigneeOverview.Columns[1].IsVisible = false;

                    emailConSelectAll.IsChecked = true;
                }
            }
        }
        #endregion

        #region SharedMethods

        /// <summary>
        /// Returns from an overview to the two party lists. UpdateList gives a fresh deleteList and
        /// refreshes the data. The channel flags are cleared, and the select-all boxes are
        /// unchecked so that the next overview's IsChecked = true raises Checked again. The browser
        /// is then rebuilt with the last emailText, and any error from that step is ignored.
        /// </summary>
        private void BackBtn_Click(object sender, RoutedEventArgs e)
        {
            UpdateList();

            isEmail = false;
            isFax = false;
            isEmailAndFax = false;

            OverallCompanyPanel.Visibility = Visibility.Visible;
            OverallConsigneePanel.Visibility = Visibility.Visible;
            CustomerPanel.Visibility = Visibility.Collapsed;
            ConsigneePanel.Visibility = Visibility.Collapsed;
            BrowserPanel.Visibility = Visibility.Collapsed;

            emailSelectAll.IsChecked = false;
            faxSelectAll.IsChecked = false;
            faxConSelectAll.IsChecked = false;
            emailConSelectAll.IsChecked = false;

            try
            {
                // A new WebBrowser replaces the old one each time instead of being navigated
                // again. It is sized 600 by 600 and given the last emailText.
                myBrowser = null;
                BrowserPanel.Children.Clear();
                myBrowser = new System.Windows.Controls.WebBrowser();
                myBrowser.Height = 600;
                myBrowser.Width = 600;
                BrowserPanel.Children.Add(myBrowser);
                myBrowser.NavigateToString(sendEmailFaxThreadData.emailText);
            }
            catch { }

            BtnPanel.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Collects the ticket ids from the customer overview and starts the customer send thread.
        /// A press while a send is running returns at once, leaving the progress window and shared
        /// data untouched.
        /// </summary>
        private void OverviewSendBtn_Click(object sender, RoutedEventArgs e)
        {
            if (sendEmailFaxThreadData.isThreadAlive)
            {
                return;
            }
            overviewEventStart = DateTime.Now;
            App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: OverviewSendBtn_Click: start " + overviewEventStart);
            // This progress window stays open until OverviewSendComplete closes it.
            progress = new radProgress("Queueing Results...", "Waiting For Response");
            progress.Owner = App.myGlobals.BRIROTORMainWindow;
            progress.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            progress.Show();
            progress.Activate();
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Wait;
            // Every item of the grid is walked, whether or not a row has been created for it.
            var dataGridRows = EmailGridCustomerOverview.Items;
            List<int> emailList = new List<int>();
            List<int> faxList = new List<int>();
            int i = 0;

            // Each row goes into emailList and faxList separately, by its own flags, and a row on
            // deleteList goes into neither. Example: id 42 with isEmail and isFax both true lands
            // in both lists; once 42 is on deleteList it lands in neither.
            foreach (var row in dataGridRows)
            {
                try
                {
                    // The new-item row has no ResultsEmailInspection behind it, so it is skipped.
                    if (row is GridViewNewRow)
                    {//DO NOT DELETE!!!
                    }
                    else
                    {
                        // An item that is not a ResultsEmailInspection makes this cast throw. The
                        // catch below swallows it, and that item is skipped.
                        ResultsEmailInspection rowData = (ResultsEmailInspection)row;

                        // deleteList must be non-null here. It is created by UpdateList, which
                        // runs from Page_Loaded and BackBtn_Click, and it is replaced with an empty
                        // list by the send-complete handlers.
                        if (rowData.isEmail && !(deleteList.Contains(rowData.InspectionId)))
                        {
                            emailList.Add(rowData.InspectionId);
                        }
                        if (rowData.isFax && !deleteList.Contains(rowData.InspectionId))
                        {
                            faxList.Add(rowData.InspectionId);
                        }
                        i += 1;
                    }
                }
                catch (Exception ex)
                {
                    //do nothing - just means that there is no children in the datagrid
                }
            }

            // All inputs are copied into the shared data before the thread starts, because the
            // thread reads them from there.
            sendEmailFaxThreadData.customerID= customerID;
            sendEmailFaxThreadData.emailList = emailList;
            App.myGlobals.logger.LogDebug("Email Count: "+emailList.Count);
            sendEmailFaxThreadData.faxList = faxList;
            App.myGlobals.logger.LogDebug("Fax Count: " + faxList.Count);
            sendEmailFaxThreadData.deleteList = deleteList;
            App.myGlobals.logger.LogDebug("Deleted Count: " + deleteList.Count);
            // emailText is emptied before the send, so the completion handler only shows text
            // produced by this send. faxText is not cleared here.
            sendEmailFaxThreadData.emailText = "";
            // Only one send thread runs at a time. While isThreadAlive is true, a press returns
            // before the shared data is touched.
            if (!sendEmailFaxThreadData.isThreadAlive)
            {
                // IsBackground means this thread does not keep the process alive when the
                // application exits. The thread is also recorded in the shared data.
                EmailAndFaxThreadObj = new SendEmailAndFaxesThread(sendEmailFaxThreadData, this);
                SendEmailsAndFaxesThread_Thread = new System.Threading.Thread(EmailAndFaxThreadObj.OverviewSend);
                SendEmailsAndFaxesThread_Thread.IsBackground = true;
                SendEmailsAndFaxesThread_Thread.Name = "SendEmailsAndFaxesThread";
                sendEmailFaxThreadData.emailFaxThread = SendEmailsAndFaxesThread_Thread;
                SendEmailsAndFaxesThread_Thread.Start();

                // The flag goes up only after Start and comes down only in OverviewSendComplete.
                // Until then both send buttons return early.
                sendEmailFaxThreadData.isThreadAlive = true;
            }
        }
        /// <summary>
        /// Finishes a customer send. state must be non-null, because its string form is compared
        /// with "Error". An error shows an alert and leaves the overview open. Otherwise the
        /// customer panel gives way to the browser panel, which shows emailText if it has content
        /// and faxText if not. The flags and deleteList are reset, and the progress window,
        /// isThreadAlive and customerID are cleared in either case.
        /// </summary>
        public void OverviewSendComplete(Object state)
        {
            isEmail = false;
            isFax = false;
            isEmailAndFax = false;

            // A fresh deleteList means the next send or delete toggle starts with no tickets left
            // out.
            deleteList = new List<int>();

            var overviewEventEnd = DateTime.Now;
            // Elapsed time runs from overviewEventStart, which the customer send button set.
            App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: OverviewSendBtn_Click: finished - " + overviewEventEnd + " time to finish: " + App.myGlobals.BRIROTORMainWindow.ToPrettyFormat(overviewEventEnd - overviewEventStart));
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Arrow;

            progress.Close();
            sendEmailFaxThreadData.isThreadAlive = false;
            customerID = 0;

            if (state.ToString().Equals("Error"))
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Error queueing emails/faxes. Please try again later.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
            else
            {
                CustomerPanel.Visibility = Visibility.Collapsed;
                BrowserPanel.Visibility = Visibility.Visible;
                OverviewSendBtn.Visibility = Visibility.Collapsed;

                //open the overview (if either were send)
                if (!String.IsNullOrWhiteSpace(sendEmailFaxThreadData.emailText) || !String.IsNullOrWhiteSpace(sendEmailFaxThreadData.faxText))
                {
                    try
                    {
                        myBrowser = null;
                        BrowserPanel.Children.Clear();
                        myBrowser = new System.Windows.Controls.WebBrowser();
                        myBrowser.Height = 600;
                        myBrowser.Width = 600;
                        BrowserPanel.Children.Add(myBrowser);
                        // Email text wins when both exist, so fax text is shown only when no email
                        // text came back.
                        if (!String.IsNullOrWhiteSpace(sendEmailFaxThreadData.emailText))
                        {
                            myBrowser.NavigateToString(sendEmailFaxThreadData.emailText);
                        }
                        else
                        {
                            myBrowser.NavigateToString(sendEmailFaxThreadData.faxText);
                        }
                    }
                    catch
                    {
                        // A failure while building or navigating the browser only changes what is
                        // displayed; this message tells the user the send itself went ahead.
                        RadWindow.Alert("Unable to display results data.\r\n Results have still been sent.");
                    }
                }
            }
        }

        /// <summary>
        /// Sends the EmailData rows selected in EmailGrid in a single WCF call, even when nothing
        /// is selected. Any exception from the call shows a connection-lost alert. The cursor
        /// returns to the arrow in both cases.
        /// </summary>
        private void SendBtn_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Wait;
            List<EmailData> listOfEmail = new List<EmailData>();
            foreach (EmailData data in EmailGrid.SelectedItems)
            {
                listOfEmail.Add(data);
            }

            try
            {
                App.WCFClient.SendEmailDataList(listOfEmail, App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception)
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Network connection was lost -- Emails not sent.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }

            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Arrow;
        }

        /// <summary>
        /// Clears deleteList and then asks the main window to refresh through ProoforPrint_GotFocus
        /// with "sendResults". Page_Loaded, BackBtn_Click and ConsigneeOverviewSendComplete all
        /// call it, and it is where deleteList first gets created.
        /// </summary>
        private void UpdateList()
        {
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Wait;
            deleteList = new List<int>();

            App.myGlobals.BRIROTORMainWindow.ProoforPrint_GotFocus("sendResults", null);

            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Arrow;

            getHeight();
        }

        /// <summary>
        /// Reloads the unsent results records from the service and rebuilds both party grids from
        /// them. If the service call throws, the old records stay and neither grid is rebuilt.
        /// deleteList has already been cleared by then.
        /// </summary>
        public void UpdateListFromRefresh()
        {
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Wait;
            deleteList = new List<int>();
            try
            {
                App.myGlobals.resultsEmailInspectionList = App.WCFClient.GetPrintedInspectionsThatHaveNoResultsSent(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                PopulateEmailGrid();
                PopulateConsigneeEmailGrid();
            }
            catch (Exception)
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Network connection was lost -- Could not load data.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }

            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Arrow;
            getHeight();
        }

        #region ConsigneeHandlers

        /// <summary>
        /// Consignee version of PopulateEmailGrid, keyed by ConsigneeId cast to int. It uses the
        /// consignee's own PreferredResults and never loads a missing Consignee. An inspection
        /// whose Consignee is not loaded, or whose preference is blank, adds nothing.
        /// </summary>
        public void PopulateConsigneeEmailGrid()
        {
            Dictionary<int, ConsigneeEmailData> list = new Dictionary<int, ConsigneeEmailData>();

            // Differs from the customer filter by requiring a ConsigneeId and checking
            // ConsigneeResultSentLogId instead of ResultSentLogId.
            List<Inspection> localInspections = App.myGlobals.inspectionList.Where(
                                        x => x.ConsigneeId != null && x.BoolProofed == true && x.BoolPrinted == false && !x.ConsigneeResultSentLogId.HasValue && x.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)" && x.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam"
                ).ToList();

            foreach (Inspection inspection in localInspections)
            {
                if (inspection.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)" && inspection.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam")
                {
                    if (list.ContainsKey((int)inspection.ConsigneeId))
                    {
                        list[(int)inspection.ConsigneeId].NumberOfTickets += 1;
                    }
                    else
                    {
                        ConsigneeEmailData a = new ConsigneeEmailData();
                        a.ConsigneeId = (int)inspection.ConsigneeId;
                        // The id is cast before this check. A consignee that fails the check is
                        // not added, so its later tickets are not counted either.
                        if (inspection.Consignee != null && !String.IsNullOrWhiteSpace(inspection.Consignee.PreferredResults))
                        {
                            a.ConsigneeName = inspection.Consignee.Name;
                            a.NumberOfTickets = 1;
                            a.PreferredResults = inspection.Consignee.PreferredResults;
                            a.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                            list.Add((int)inspection.ConsigneeId, a);
                        }
                    }
                }
            }

            // Records are kept only when they have a ConsigneeId, no ConsigneeResultsSentLogId and
            // a non-blank PreferredConsigneeResults.
            List<ResultsEmailInspection> results = App.myGlobals.resultsEmailInspectionList.Where(
                 x => x.ConsigneeId != null && !x.ConsigneeResultsSentLogId.HasValue && !String.IsNullOrWhiteSpace(x.PreferredConsigneeResults)).ToList();
            
            foreach (ResultsEmailInspection result in results)
            {
                if (result.ConsigneeId != null)
                {
                    if (list.ContainsKey((int)result.ConsigneeId))
                    {
                        list[(int)result.ConsigneeId].NumberOfTickets += 1;
                    }
                    else
                    {
                        if(!String.IsNullOrWhiteSpace(result.PreferredConsigneeResults))
                        {
                        ConsigneeEmailData data = new ConsigneeEmailData();
                        data.ConsigneeId = (int)result.ConsigneeId;
                        data.ConsigneeName = result.ConsigneeName;
                        data.NumberOfTickets = 1;
                        data.PreferredResults = result.PreferredConsigneeResults;
                        data.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                        list.Add((int)result.ConsigneeId, data);
                        }
                    }
                }
            }

            // Flattened and ordered by consignee name before binding, as in the customer grid.
            List<ConsigneeEmailData> consigneeEmailDataList = new List<ConsigneeEmailData>();
            foreach (KeyValuePair<int, ConsigneeEmailData> kvp in list)
            {
                consigneeEmailDataList.Add(kvp.Value);
            }
            ConsigneeEmailGrid.ItemsSource = consigneeEmailDataList.OrderBy(x => x.ConsigneeName);
            ConsigneeEmailGrid.Rebind();
            getHeight();
        }

        /// <summary>
        /// Builds the consignee overview. The label and preference use the consignee row's
        /// PreferredResults, parsed the same way as in PopulateEmailGridCustomerOverview. Each
        /// ticket row's isEmail and isFax come from the customer's PreferredResults instead.
        /// </summary>
        public void PopulateEmailGridConsigneeOverview(ConsigneeEmailData data)
        {
            ConsigneeNameLbl.Content = data.ConsigneeName;
            String prefers = "";
            if (data.PreferredResults.ToUpper().Contains("E") && data.PreferredResults.ToUpper().Contains("F"))
            {
                prefers += "Email & Fax";
                preference = "EF";
            }
            else
            {
                if (data.PreferredResults.ToUpper().Equals("F"))
                {
                    prefers += "Fax";
                    preference = "F";
                }
                if (data.PreferredResults.ToUpper().Equals("E"))
                {
                    prefers += "Email";
                    preference = "E";
                }
            }
            ConsigneePreferesLbl.Content = "Prefers: " + prefers;

            // Same certificate exclusions as the customer overview, restricted to this consignee
            // and to inspections whose consignee results are not yet sent.
            List<Inspection> inspectionsList = App.myGlobals.inspectionList.Where(x => x.ConsigneeId == data.ConsigneeId && x.BoolProofed == true && x.BoolPrinted == false && !x.ConsigneeResultSentLogId.HasValue && x.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)" && x.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)" && x.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam").ToList();
            List<ResultsEmailInspection> results = App.myGlobals.resultsEmailInspectionList.Where(
                                         x => x.ConsigneeId == data.ConsigneeId && !x.ConsigneeResultsSentLogId.HasValue).ToList();
            List<ResultsEmailInspection> resultsList = new List<ResultsEmailInspection>();
            foreach (Inspection inspection in inspectionsList)
            {
                if (inspection.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)" || inspection.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)" && inspection.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam")
                {
                    ResultsEmailInspection r = new ResultsEmailInspection();

                    r.ACC = inspection.ACCAbbreviation.Name;
                    r.ConsigneeId = inspection.ConsigneeId;
                    if (inspection.Consignee != null)
                    {
                        // consigneeID is taken only from rows whose Consignee is loaded; the last
                        // such row wins.
                        consigneeID = (int)inspection.ConsigneeId;
                        r.ConsigneeName = inspection.Consignee.Name;
                    }
                    else
                    {
                        r.ConsigneeName = "";
                    }
                    r.CustomerConfigId = inspection.CustomerConfigId;
                    r.CustomerId = inspection.CustomerConfig.CustomerId;
                    r.CustomerName = inspection.CustomerConfig.Name;
                    r.Grade = inspection.GradeText;
                    r.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                    r.InspectionId = inspection.InspectionId;
                    r.PanTicketNumber = inspection.PanTicketNumber;
                    r.PermitNumber = inspection.PermitNumber;
                    // A null customer preference is allowed here: the checks below then leave both
                    // isEmail and isFax false.
                    r.PreferredResults = inspection.CustomerConfig.Customer.PreferredResults;
                    r.ServicePointName = inspection.ServicePoint.Name;

                    if (r.PreferredResults != null && r.PreferredResults.Contains("E"))
                    {
                        r.isEmail = true;
                    }
                    if (r.PreferredResults != null && r.PreferredResults.Contains("F"))
                    {
                        r.isFax = true;
                    }

                    resultsList.Add(r);
                }
            }
            // The records were filtered on ConsigneeId equal to data.ConsigneeId, so the int cast
            // of the first record's id cannot meet a null.
            if (inspectionsList.Count == 0)
            {
                ResultsEmailInspection n = results.FirstOrDefault();
                if (n != null)
                {
                    consigneeID = (int)n.ConsigneeId;
                }
            }

            resultsList.AddRange(results);
            // Unlike the customer overview, nothing here selects all rows directly.
            // EmailGridConsigneeOverview_DataLoaded does that once the grid has loaded.
            EmailGridConsigneeOverview.ItemsSource = resultsList;
            EmailGridConsigneeOverview.Rebind();
            getHeight();
            // The same delayed, dispatcher-marshalled step as the customer overview, here applying
            // enableDisableConsignee.
            System.Threading.ThreadPool.QueueUserWorkItem(
                new WaitCallback(delegate(object state)
                {
                    Thread.Sleep(50);
                    this.Dispatcher.Invoke(new Action(() =>
                    {
                        enableDisableConsignee(preference);
                    }));
                })
            );
        }

        /// <summary>
        /// Consignee counterpart of EmailGrid_MouseDoubleClick. It shows the consignee panel and
        /// its send button but does not move focus to the button.
        /// </summary>
        private void ConsigneeEmailGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var originalSource = e.OriginalSource as UIElement;
            if (originalSource != null)
            {
                var dependencyParent = originalSource.ParentOfType<GridViewRow>();
                if (dependencyParent != null && dependencyParent.Item != null)
                {
                    OverallCompanyPanel.Visibility = Visibility.Collapsed;
                    OverallConsigneePanel.Visibility = Visibility.Collapsed;
                    ConsigneePanel.Visibility = Visibility.Visible;

                    BtnPanel.Visibility = Visibility.Visible;
                    OverviewSendBtn.Visibility = Visibility.Collapsed;
                    ConsigneeOverviewSendBtn.Visibility = Visibility.Visible;

                    ConsigneeEmailData rowData = (ConsigneeEmailData)dependencyParent.Item;
                    PopulateEmailGridConsigneeOverview(rowData);
                }
            }
        }

        /// <summary>
        /// Consignee counterpart of OverviewSendBtn_Click. It reads EmailGridConsigneeOverview,
        /// copies consigneeID instead of customerID, and starts the worker's ConsigneeOverviewSend.
        /// The same isThreadAlive guard applies, and deleteList must be non-null.
        /// </summary>
        private void ConsigneeOverviewSendBtn_Click(object sender, RoutedEventArgs e)
        {
            if (sendEmailFaxThreadData.isThreadAlive)
            {
                return;
            }
            consigneeOverviewEventStart = DateTime.Now;
            App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: start " + consigneeOverviewEventStart);
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Wait;
            progress = new radProgress("Queueing Results...", "Waiting For Response");
            progress.Owner = App.myGlobals.BRIROTORMainWindow;
            progress.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            progress.Show();
            progress.Activate();
            var dataGridRows = EmailGridConsigneeOverview.Items;
            List<int> emailList = new List<int>();
            List<int> faxList = new List<int>();
            int i = 0;

            foreach (var row in dataGridRows)
            {
                try
                {
                    if (row is GridViewNewRow)
                    {//DO NOT DELETE!!!
                    }
                    else
                    {
                        ResultsEmailInspection rowData = (ResultsEmailInspection)row;

                        // A row goes into each list only when its own flag is set and its id is
                        // not on deleteList. An id can therefore end up in both lists.
                        if (rowData.isEmail && !(deleteList.Contains(rowData.InspectionId)))
                        {
                            emailList.Add(rowData.InspectionId);
                        }
                        if (rowData.isFax && !deleteList.Contains(rowData.InspectionId))
                        {
                            faxList.Add(rowData.InspectionId);
                        }
                        i += 1;
                    }
                }
                catch (Exception ex)
                {
                    //do nothing - just means that there is no children in the datagrid
                }
            }

            sendEmailFaxThreadData.consigneeID = consigneeID;
            sendEmailFaxThreadData.emailList = emailList;
            sendEmailFaxThreadData.faxList = faxList;
            sendEmailFaxThreadData.deleteList = deleteList;
            sendEmailFaxThreadData.emailText = "";
            // isThreadAlive is raised after Start and lowered only in
            // ConsigneeOverviewSendComplete.
            if (!sendEmailFaxThreadData.isThreadAlive)
            {
                EmailAndFaxThreadObj = new SendEmailAndFaxesThread(sendEmailFaxThreadData, this);
                SendEmailsAndFaxesThread_Thread = new System.Threading.Thread(EmailAndFaxThreadObj.ConsigneeOverviewSend);
                SendEmailsAndFaxesThread_Thread.IsBackground = true;
                SendEmailsAndFaxesThread_Thread.Name = "SendEmailsAndFaxesThread";
                sendEmailFaxThreadData.emailFaxThread = SendEmailsAndFaxesThread_Thread;
                SendEmailsAndFaxesThread_Thread.Start();

                sendEmailFaxThreadData.isThreadAlive = true;
            }
        }
        /// <summary>
        /// Finishes a consignee send, like OverviewSendComplete, except that consigneeID is not
        /// reset. After a successful send, when neither text came back it returns to the lists
        /// through BackBtn_Click with null arguments. Either way the lists are then refreshed by
        /// UpdateList.
        /// </summary>
        public void ConsigneeOverviewSendComplete(Object state)
        {
            isEmail = false;
            isFax = false;
            isEmailAndFax = false;

            deleteList = new List<int>();

            var overviewEventEnd = DateTime.Now;
            // Elapsed time is measured from consigneeOverviewEventStart.
            App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: finished - " + overviewEventEnd + " time to finish: " + App.myGlobals.BRIROTORMainWindow.ToPrettyFormat(overviewEventEnd - consigneeOverviewEventStart));
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Arrow;

            progress.Close();
            sendEmailFaxThreadData.isThreadAlive = false;

            if (state.ToString().Equals("Error"))
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Error queueing emails/faxes. Please try again later.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
            else
            {
                ConsigneePanel.Visibility = Visibility.Collapsed;
                BrowserPanel.Visibility = Visibility.Visible;
                ConsigneeOverviewSendBtn.Visibility = Visibility.Collapsed;

                //open the overview (if either were send)
                if (!String.IsNullOrWhiteSpace(sendEmailFaxThreadData.emailText) || !String.IsNullOrWhiteSpace(sendEmailFaxThreadData.faxText))
                {
                    try
                    {
                        myBrowser = null;
                        BrowserPanel.Children.Clear();
                        myBrowser = new System.Windows.Controls.WebBrowser();
                        myBrowser.Height = 600;
                        myBrowser.Width = 600;
                        BrowserPanel.Children.Add(myBrowser);
                        if (!String.IsNullOrWhiteSpace(sendEmailFaxThreadData.emailText))
                        {
                            myBrowser.NavigateToString(sendEmailFaxThreadData.emailText);
                        }
                        else
                        {
                            myBrowser.NavigateToString(sendEmailFaxThreadData.faxText);
                        }
                    }
                    catch
                    {
                        RadWindow.Alert("Unable to display results data.\r\n Results have still been sent.");
                    }
                }
                else
                {
                    // BackBtn_Click uses neither of its arguments, so passing null is enough. It
                    // also runs UpdateList, so in this branch the lists are refreshed twice.
                    BackBtn_Click(null, null);
                }

                UpdateList();
            }
        }
        #endregion

        /// <summary>
        /// Toggles one overview row between included and left out. A row on deleteList is restored:
        /// its checkbox cells are enabled, its flags are set back according to the open channel
        /// mode, its background turns white, the button reads "Delete" and the row is reselected.
        /// Otherwise the reverse happens: flags are cleared, checkboxes disabled, background set to
        /// #ffe5e5, the button reads "Undo" and the row is deselected. Example in "EF" mode: id 42
        /// is added to deleteList with isEmail and isFax false, so neither send list gets it. A
        /// second click removes it and sets both flags back to true.
        /// </summary>
        private void DeleteBtn_Click(object sender, RoutedEventArgs e)
        {
            var originalSource = e.OriginalSource as UIElement;
            if (originalSource != null)
            {
                GridViewRow dependencyParent = (originalSource as UIElement).ParentOfType<GridViewRow>();
                if (dependencyParent != null && dependencyParent.Item != null)
                {
                    ResultsEmailInspection rowData = (ResultsEmailInspection)((GridViewRow)dependencyParent).Item;
                    // deleteList must already exist, which UpdateList or a send-complete handler
                    // ensures.
                    if (deleteList.Contains(rowData.InspectionId))
                    {
                        CheckBox email = null;
                        if (isEmail || isEmailAndFax)
                        {
                            // Cells are found by column name so that the same code serves both
                            // grids: "Email" or "EmailCon", and "Fax" or "FaxCon". First throws if
                            // the row has no such column.
                            email = (CheckBox)(((GridViewRow)dependencyParent).Cells.Where(x => x.Column.Name == "Email" || x.Column.Name == "EmailCon").First().Content);
                            rowData.isEmail = true;
                        }
                        CheckBox fax = null;
                        // Fax-only mode restores only isFax. In "EF" mode the else-if restores
                        // both flags, as the email branch above has already set isEmail.
                        if (isFax)
                        {
                            fax = (CheckBox)(((GridViewRow)dependencyParent).Cells.Where(x => x.Column.Name == "Fax" || x.Column.Name == "FaxCon").First().Content);
                            rowData.isFax = true;
                        }
                        else if (isEmailAndFax)
                        {
                            fax = (CheckBox)(((GridViewRow)dependencyParent).Cells.Where(x => x.Column.Name == "Fax" || x.Column.Name == "FaxCon").First().Content);
                            rowData.isEmail = true;
                            rowData.isFax = true;
                        }
                        if (email != null)
                            email.IsEnabled = true;
                        if (fax != null)
                            fax.IsEnabled = true;

                        // The green path ends here with return, after the button content is
                        // rebuilt below.
                        deleteList.Remove(rowData.InspectionId);
                        //reset the colors
                        ((Control)dependencyParent).Background = (Brush)Brushes.White;

                        StackPanel btnContentPanel = new StackPanel();
                        btnContentPanel.Orientation = System.Windows.Controls.Orientation.Horizontal;
                        Image img = new Image();
                        // The icon path is relative; each press builds a new content panel for the
                        // button.
                        ImageSource imageSource = new BitmapImage(new System.Uri("../images/ico_exit.png", System.UriKind.Relative));
                        img.Width = 14;
                        img.Height = 14;
                        img.Source = imageSource;
                        img.Margin = new Thickness(0, 0, 5, 0);
                        btnContentPanel.Children.Add(img);

                        Label btnLabel = new Label();
                        btnLabel.Content = "Delete";
                        btnContentPanel.Children.Add(btnLabel);
                        btnContentPanel.VerticalAlignment = System.Windows.VerticalAlignment.Center;

                        (((RadButton)e.OriginalSource)).Content = btnContentPanel;
                        ((RadRowItem)dependencyParent).IsSelected = true;
                        return;
                    }
                    else
                    {
                        CheckBox email = null;
                        // The flags cleared here mirror the restore branch above, chosen by the
                        // same isEmail, isFax and isEmailAndFax values.
                        if (isEmail || isEmailAndFax)
                        {
                            email = (CheckBox)(((GridViewRow)dependencyParent).Cells.Where(x => x.Column.Name == "Email" || x.Column.Name == "EmailCon").First().Content);
                            rowData.isEmail = false;
                        }
                        CheckBox fax = null;
                        if (isFax)
                        {
                            fax = (CheckBox)(((GridViewRow)dependencyParent).Cells.Where(x => x.Column.Name == "Fax" || x.Column.Name == "FaxCon").First().Content);
                            rowData.isFax = false;
                        }
                        else if (isEmailAndFax)
                        {
                            fax = (CheckBox)(((GridViewRow)dependencyParent).Cells.Where(x => x.Column.Name == "Fax" || x.Column.Name == "FaxCon").First().Content);
                            rowData.isEmail = false;
                            rowData.isFax = false;
                        }
                        if (email != null)
                            email.IsEnabled = false;
                        if (fax != null)
                            fax.IsEnabled = false;

                        // The id is added once per exclusion. The branch above removes it again on
                        // the next click, so the list does not collect duplicates through this
                        // handler.
                        deleteList.Add(rowData.InspectionId);
                        //set the default color
                        ((Control)dependencyParent).Background = (Brush)new BrushConverter().ConvertFrom("#ffe5e5");

                        StackPanel btnContentPanel = new StackPanel();
                        btnContentPanel.Orientation = System.Windows.Controls.Orientation.Horizontal;
                        Image img = new Image();
                        ImageSource imageSource = new BitmapImage(new System.Uri("../images/ico_jump_back.png", System.UriKind.Relative));
                        img.Width = 16;
                        img.Height = 16;
                        img.Source = imageSource;
                        img.Margin = new Thickness(0, 0, 5, 0);
                        btnContentPanel.Children.Add(img);

                        Label btnLabel = new Label();
                        btnLabel.Content = "Undo";
                        btnContentPanel.Children.Add(btnLabel);
                        btnContentPanel.VerticalAlignment = System.Windows.VerticalAlignment.Center;

                        (((RadButton)e.OriginalSource)).Content = btnContentPanel;
                        ((RadRowItem)dependencyParent).IsSelected = false;
                    }
                }
            }
        }

        /// <summary>
        /// Selects every consignee overview row once the grid has loaded.
        /// </summary>
        private void EmailGridConsigneeOverview_DataLoaded(object sender, EventArgs e)
        {
            EmailGridConsigneeOverview.SelectAll();
            getHeight();
        }

        /// <summary>
        /// Selects every customer overview row again once the grid has loaded, after the SelectAll
        /// in PopulateEmailGridCustomerOverview.
        /// </summary>
        private void EmailGridCustomerOverview_DataLoaded(object sender, EventArgs e)
        {
            EmailGridCustomerOverview.SelectAll();
            getHeight();
        }
        
        /// <summary>
        /// Measures the page against a 1000-wide, 100000-tall bound and only logs the desired
        /// height. Nothing else reads the result. Exceptions from the measure pass are logged and
        /// go no further.
        /// </summary>
        public void getHeight()
        {
            var constraint = new Size(1000, 100000);
            try
            {
                var constrainedSize = MeasureOverride(constraint);
                var desiredHeight = constrainedSize.Height;
                App.myGlobals.logger.LogInfo("Desired Height = " + desiredHeight);
            }
            catch (Exception e)
            {
                App.myGlobals.logger.LogInfo("Error in getHeight() \r\n" + e.ToString());
            }
        }
        #endregion

        /// <summary>
        /// Only logs the new measured height through getHeight.
        /// </summary>
        private void Page_SizeChanged(object sender, EventArgs e)
        {
            getHeight();
        }

        /// <summary>
        /// UpdateList creates deleteList before any send can read it. The arrow cursor here ends
        /// the wait cursor that the constructor set.
        /// </summary>
        private void Page_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            UpdateList();
            getHeight();

            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Arrow;
        }

        /// <summary>
        /// Finds the EmailGrid row whose first cell holds the clicked button and opens that
        /// customer's overview, just like a double-click. ChildrenOfType searches the grid's visual
        /// tree, so only rows present as GridViewRow elements are matched. The loop stops at the
        /// first match.
        /// </summary>
        private void viewBtn_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            var dataGridRows = EmailGrid.ChildrenOfType<GridViewRow>();
            foreach (var row in dataGridRows)
            {
                if (row is GridViewNewRow)
                {//DO NOT DELETE!!!
                }
                else
                {
                    RadButton rb = ((GridViewRow)row).Cells[0].ChildrenOfType<RadButton>().FirstOrDefault();
                    if (rb != null && rb == btn)
                    {
                        if ((object)((RadRowItem)row).Item != null)
                        {
                            OverallCompanyPanel.Visibility = Visibility.Collapsed;
                            OverallConsigneePanel.Visibility = Visibility.Collapsed;
                            CustomerPanel.Visibility = Visibility.Visible;

                            BtnPanel.Visibility = Visibility.Visible;
                            OverviewSendBtn.Visibility = Visibility.Visible;
                            ConsigneeOverviewSendBtn.Visibility = Visibility.Collapsed;
                            EmailData rowData = (EmailData)((RadRowItem)row).Item;
                            PopulateEmailGridCustomerOverview(rowData);
                            OverviewSendBtn.Focus();
                            break;
                        }

                    }
                }
            }
        }

        #region selectAllHandlers

        /// <summary>
        /// Sets isEmail on the item of every GridViewRow found in the customer overview's visual
        /// tree. Items without such a row element keep their current value, and the send loop reads
        /// that value. Rows that fail the cast are skipped silently.
        /// </summary>
        private void CheckAllEmails(bool isChecked)
        {
            var dataGridRows = EmailGridCustomerOverview.ChildrenOfType<GridViewRow>();
            foreach (var row in dataGridRows)
            {
                try
                {
                    if (row is GridViewNewRow)
                    {//DO NOT DELETE!!!
                    }
                    else
                    {
                        ResultsEmailInspection rowData = (ResultsEmailInspection)((RadRowItem)row).Item;
                        rowData.isEmail = isChecked;
                    }
                }
                catch (Exception ex)
                {
                    //do nothing - just means that there is no children in the datagrid
                }
            }
        }
        /// <summary>
        /// Fax counterpart of CheckAllEmails, with the same visual-tree reach.
        /// </summary>
        private void CheckAllFaxes(bool isChecked)
        {
            var dataGridRows = EmailGridCustomerOverview.ChildrenOfType<GridViewRow>();
            foreach (var row in dataGridRows)
            {
                try
                {
                    if (row is GridViewNewRow)
                    {//DO NOT DELETE!!!
                    }
                    else
                    {
                        ResultsEmailInspection rowData = (ResultsEmailInspection)((RadRowItem)row).Item;
                        rowData.isFax = isChecked;
                    }
                }
                catch (Exception ex)
                {
                    //do nothing - just means that there is no children in the datagrid
                }
            }
        }
        /// <summary>
        /// These four handlers are raised when the customer select-all boxes change, including when
        /// enableDisableCustomer checks them and BackBtn_Click unchecks them.
        /// </summary>
        private void faxSelectAll_Checked(object sender, RoutedEventArgs e)
        {
            CheckAllFaxes(true);
        }
        private void emailSelectAll_Checked(object sender, RoutedEventArgs e)
        {
            CheckAllEmails(true);
        }
        private void faxSelectAll_UnChecked(object sender, RoutedEventArgs e)
        {
            CheckAllFaxes(false);
        }
        private void emailSelectAll_UnChecked(object sender, RoutedEventArgs e)
        {
            CheckAllEmails(false);
        }

        ////////////////////////// CON ///////////////////////////////
        private void CheckConAllEmails(bool isChecked)
        {
            // Consignee counterpart of CheckAllEmails, walking EmailGridConsigneeOverview.
            var dataGridRows = EmailGridConsigneeOverview.ChildrenOfType<GridViewRow>();
            foreach (var row in dataGridRows)
            {
                try
                {
                    if (row is GridViewNewRow)
                    {//DO NOT DELETE!!!
                    }
                    else
                    {
                        ResultsEmailInspection rowData = (ResultsEmailInspection)((RadRowItem)row).Item;
                        rowData.isEmail = isChecked;
                    }
                }
                catch (Exception ex)
                {
                    //do nothing - just means that there is no children in the datagrid
                }
            }
        }
        private void CheckConAllFaxes(bool isChecked)
        {
            // Consignee counterpart of CheckAllFaxes.
            var dataGridRows = EmailGridConsigneeOverview.ChildrenOfType<GridViewRow>();
            foreach (var row in dataGridRows)
            {
                try
                {
                    if (row is GridViewNewRow)
                    {//DO NOT DELETE!!!
                    }
                    else
                    {
                        ResultsEmailInspection rowData = (ResultsEmailInspection)((RadRowItem)row).Item;
                        rowData.isFax = isChecked;
                    }
                }
                catch (Exception ex)
                {
                    //do nothing - just means that there is no children in the datagrid
                }
            }
        }
        /// <summary>
        /// These handlers follow the consignee select-all boxes, which enableDisableConsignee
        /// checks and BackBtn_Click clears.
        /// </summary>
        private void faxConSelectAll_Checked(object sender, RoutedEventArgs e)
        {
            CheckConAllFaxes(true);
        }
        private void emailConSelectAll_Checked(object sender, RoutedEventArgs e)
        {
            CheckConAllEmails(true);
        }
        private void faxConSelectAll_UnChecked(object sender, RoutedEventArgs e)
        {
            CheckConAllFaxes(false);
        }
        private void emailConSelectAll_UnChecked(object sender, RoutedEventArgs e)
        {
            CheckConAllEmails(false);
        }
        #endregion

        /// <summary>
        /// Consignee counterpart of viewBtn_Click: it matches the clicked button against the first
        /// cell of each ConsigneeEmailGrid row and opens that consignee's overview without moving
        /// focus to the send button.
        /// </summary>
        private void conviewBtn_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            var dataGridRows = ConsigneeEmailGrid.ChildrenOfType<GridViewRow>();
            foreach (var row in dataGridRows)
            {
                if (row is GridViewNewRow)
                {//DO NOT DELETE!!!
                }
                else
                {
                    RadButton rb = ((GridViewRow)row).Cells[0].ChildrenOfType<RadButton>().FirstOrDefault();
                    if (rb != null && rb == btn)
                    {
                        if ((object)((RadRowItem)row).Item != null)
                        {
                            OverallCompanyPanel.Visibility = Visibility.Collapsed;
                            OverallConsigneePanel.Visibility = Visibility.Collapsed;
                            ConsigneePanel.Visibility = Visibility.Visible;

                            BtnPanel.Visibility = Visibility.Visible;
                            OverviewSendBtn.Visibility = Visibility.Collapsed;
                            ConsigneeOverviewSendBtn.Visibility = Visibility.Visible;

                            ConsigneeEmailData rowData = (ConsigneeEmailData)((RadRowItem)row).Item;
                            PopulateEmailGridConsigneeOverview(rowData);
                            break;
                        }
                    }
                }
            }
        }
    }
}

#pragma warning restore 1591
