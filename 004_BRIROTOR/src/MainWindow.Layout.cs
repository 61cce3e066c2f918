/*
 * Builds the main window's whole visual tree in code and handles several of its menu and outlook
 * bar actions. InitializeComponent lays out a menu row, an outlook bar of sections in the left
 * column, a scrollable content frame on the right and a status bar. Small factory helpers attach
 * each new element to its parent. At the end, every internal field that holds an element is named
 * and registered so that lookup by name works. Some handlers switch the ContentFrame page.
 * Proof_Click clears the proofed state of checked printed certificates in the shared global
 * inspection list, and OnConfirmClosed steers the outlook bar selection through the isDataClicked
 * flag. InitializeComponent must run before any handler, because they all read the fields it
 * fills.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Animation;
using System.Diagnostics;
using System.ServiceModel;
using Telerik.Windows.Controls;
using System.IO;
using FeeCalculation;
using BitFactory.Logging;
using System.Drawing.Printing;
using System.Configuration;
using System.Drawing;
using System.Printing;
using POCO_Entities;
using Telerik.Windows.Media.Imaging;
using Telerik.Windows.Controls.ComboBox;
using System.Web;
using O2S.Components.PDFView4NET;
using System.Text.RegularExpressions;
namespace BRIROTOR
{
    public partial class MainWindow : Window
    {
        #region Layout

        /// <summary>
        /// Self-reference set at the start of InitializeComponent. It is null until that method
        /// runs.
        /// </summary>
        internal MainWindow Window;
        /// <summary>
        /// Root grid with three rows and two columns. The menu row (0) and status row (2) size to
        /// their content, and the middle row takes the rest. Column 0 is fixed at 250 and holds the
        /// outlook bar, and column 1 takes the remaining width for the content area.
        /// </summary>
        internal Grid LayoutRoot;
        internal RadMenu radMenu1;
        internal RadMenuItem File_Customer;
        internal RadMenuItem File_Consignee;
        internal RadMenuItem File_Inspector;
        internal RadMenuItem File_Payment;
        internal RadMenuItem Reports_DailyActivity;
        internal RadMenuItem Reports_CustomerReport;
        internal RadMenuItem Reports_EndOfMonth;
        internal RadMenuItem Reports_PaymentHistory;
        internal RadMenuItem Reports_SendEmailsFaxes;
        internal RadMenuItem Reports_ResendEmailsFaxes;
        internal RadMenuItem Reports_VoidedCerts;
        internal RadMenuItem Reports_CALLENIX922;
        internal RadMenuItem Maintenance_Customers;
        internal RadMenuItem Maintenance_Consignees;
        internal RadMenuItem Maintenance_Inspectors;
        internal RadMenuItem Maintenance_Configuration;
        internal RadMenuItem Maintenance_ChangeComissionCompany;
        internal RadMenuItem Maintenance_FeeManagement;
        internal RadMenuItem Maintenance_CertificatePrinting;
        internal RadMenuItem Maintenance_ServicePoints;
        internal RadMenuItem Maintenance_Remarks;
        internal RadMenuItem Maintenance_Void;
        /// <summary>
        /// Proof_Click parses the string form of this bar's SelectedItem, so it relies on that
        /// string containing "Header:" and " Content:" parts.
        /// </summary>
        internal RadOutlookBar radOutlookBar1;
        internal RadOutlookBarItem dataEntry;
        /// <summary>
        /// Holds the data entry buttons, each directly followed by its collapsed name block.
        /// CreateCertTypeButton and CreateCertNameBlock both add to this panel, so it must be
        /// created before either of them is called.
        /// </summary>
        internal StackPanel DataEntryPanel;
        internal RadButton Official;
        internal TextBlock tbOfficial;
        internal RadButton Stowage_Exam;
        internal TextBlock OfficialStowage;
        internal TextBlock tbStowage_Exam;
        internal RadButton Submitted;
        internal TextBlock tbSubmitted;
        internal RadButton Export;
        internal TextBlock tbExport;
        internal RadButton Official_Commodity;
        internal TextBlock AMACommodity;
        internal TextBlock tbOfficial_Commodity;
        internal RadButton Commodity_Weights;
        internal TextBlock Commodity_WeightLbl;
        internal TextBlock tbCommodity_Weights;
        internal RadButton Submmitted_Commodity;
        internal TextBlock SubmittedCommodity;
        internal TextBlock tbSubmmitted_Commodity;
        internal RadButton OfficialSampleOnly;
        internal TextBlock OfficialTextBlock;
        internal TextBlock tbOfficialSampleOnly;
        internal RadButton Official_CommoditySampleOnly;
        internal TextBlock AMACommoditySampleOnly;
        internal TextBlock tbOfficial_CommoditySampleOnly;
        internal RadButton ClassX_Weights;
        internal TextBlock WeightsX;
        internal TextBlock tbClassX_Weights;
        internal RadButton ClassY_Weights;
        internal TextBlock WeightsY;
        internal TextBlock tbClassY_Weights;
        internal RadButton Classified_Weights;
        internal TextBlock Weights12;
        internal TextBlock tbClassified_Weights;
        internal RadButton Unofficial;
        internal TextBlock tbUnofficial;
        internal RadButton UnofficialStowageExam;
        internal TextBlock UnnoficialStowage;
        internal TextBlock tbUnofficialStowageExam;
        internal RadButton Warehouse;
        internal TextBlock tbWarehouse;
        internal RadButton Official_Commercial;
        internal TextBlock OCISOF;
        internal TextBlock tbOfficial_Commercial;
        internal RadButton Submitted_Commercial;
        internal TextBlock OCISSub;
        internal TextBlock tbSubmitted_Commercial;
        /// <summary>
        /// Proof_Click selects this item as its final step, whichever branch it took.
        /// </summary>
        internal RadOutlookBarItem proofingBar;
        /// <summary>
        /// The Refresh buttons on the proofing and printing tabs share ProoforPrint_GotFocus. The
        /// proofing Process button and the printing Print button share Process_Click.
        /// </summary>
        internal Button ProofRefresh;
        internal Button ProofProcess;
        internal Button SendResultsBtn;
        internal Button DeleteBtn;
        internal RadTreeView proofedRadTree;
        internal RadOutlookBarItem printingBar;
        internal Button PrintRefresh;
        internal Button Print;
        internal Button Proof;
        internal CheckBox PhysicallyPrintCheckBox;
        /// <summary>
        /// Proof_Click reads the checked items of this tree and returns them to proofing. Unlike
        /// the proofing tree, it has no Loaded handler.
        /// </summary>
        internal RadTreeView printedRadTree;
        internal RadOutlookBarItem billingBar;
        internal StackPanel billingPanel;
        internal RadButton EnterPaymentsBtn;
        internal RadButton PaymentHistoryBtn;
        internal RadButton EndOfMonthBtn;
        internal RadButton EditTransactionsBtn;
        internal RadButton PrintStatementsBtn;
        internal RadButton PrintCustomersBtn;
        internal RadButton InvoicingBtn;
        internal RadOutlookBarItem optionBar;
        internal StackPanel optionsPanel;
        internal RadOutlookBarItem SearchLinkItem;
        internal StackPanel searchLinkPanel;
        internal RadOutlookBarItem SearchBarItem;
        internal StackPanel searchPanel;
        internal TextBox PanTicketNumTxt;
        internal TextBox CertNumTxt;
        internal TextBox IdentificationTxt;
        internal RadComboBox ServicePointComboBox;
        internal RadComboBox companyList;
        internal RadComboBox CertTypeComboBox;
        internal RadioButton ProofedNoBtn;
        internal RadioButton ProofedYesBtn;
        internal RadioButton PrintedNoBtn;
        internal RadioButton PrintedYesBtn;
        internal RadDatePicker StartDatePicker;
        internal RadDatePicker EndDatePicker;
        internal RadButton ClearBtn;
        internal RadButton SearchBtn;
        /// <summary>
        /// Scroll viewer that wraps ScaleGrid, which in turn wraps ContentFrame. The content page
        /// can therefore scroll in both directions when it is larger than the visible area.
        /// </summary>
        internal ScrollViewer CC;
        internal Grid ScaleGrid;
        /// <summary>
        /// Pages are switched by setting Source to a relative URI under /ContentPages.
        /// </summary>
        internal Frame ContentFrame;
        internal TextBlock InspectionsQueuedBlock;
        internal TextBlock InspectionsSavedBlock;
        internal TextBlock StatusBlock;
        internal TextBlock ViewScalePercentage;
        /// <summary>
        /// The slider runs from 0.5 to 2.0 and starts at 1.0, so the full range is half size to
        /// double size around the default.
        /// </summary>
        internal RadSlider ViewScaleSlider;
        internal TextBlock RefreshStatus;

        /// <summary>
        /// The whole window is built in code. The order of the Add calls sets the visual order, so
        /// each certificate-type button is followed directly by its certificate name block.
        /// </summary>
        public void InitializeComponent()
        {
            Window = this;
            this.Title = "Grain Inspection Program";
            this.Closing += new System.ComponentModel.CancelEventHandler(Window_Closing);

            LayoutRoot = new Grid();
            LayoutRoot.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            LayoutRoot.RowDefinitions.Add(new RowDefinition());
            LayoutRoot.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            LayoutRoot.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(250) });
            LayoutRoot.ColumnDefinitions.Add(new ColumnDefinition());
            this.Content = LayoutRoot;

            // Menu
            radMenu1 = new RadMenu();
            Grid.SetRow(radMenu1, 0);
            Grid.SetColumnSpan(radMenu1, 2);
            LayoutRoot.Children.Add(radMenu1);

            RadMenuItem fileMenu = new RadMenuItem { Header = "File" };
            radMenu1.Items.Add(fileMenu);
            File_Customer = CreateMenuItem(fileMenu, "Customer", Customer_Click);
            File_Consignee = CreateMenuItem(fileMenu, "Consignee", Consignee_Click);
            File_Inspector = CreateMenuItem(fileMenu, "Inspector", Inspector_Click);
            File_Payment = CreateMenuItem(fileMenu, "Payment", EnterPaymentsBtn_Click);
            CreateMenuItem(fileMenu, "Exit", RadMenuItem_Exit_Click);

            RadMenuItem reportsMenu = new RadMenuItem { Header = "Reports" };
            radMenu1.Items.Add(reportsMenu);
            Reports_DailyActivity = CreateMenuItem(reportsMenu, "Daily Activity", DailyActivity_Click);
            Reports_CustomerReport = CreateMenuItem(reportsMenu, "Customer Report", CustomerList_Click);
            Reports_EndOfMonth = CreateMenuItem(reportsMenu, "End of Month", EndofMonth_Click);
            Reports_PaymentHistory = CreateMenuItem(reportsMenu, "Payment History", PaymentHistoryBtn_Click);
            Reports_SendEmailsFaxes = CreateMenuItem(reportsMenu, "Send Emails/Faxes", Send_Click);
            Reports_ResendEmailsFaxes = CreateMenuItem(reportsMenu, "Resend Emails/Faxes", Resend_Click);
            Reports_VoidedCerts = CreateMenuItem(reportsMenu, "Voided Certificates", Reports_VoidedCerts_Click);
            Reports_CALLENIX922 = CreateMenuItem(reportsMenu, "CALLENIX 922", Reports_CALLENIX922_Click);

            RadMenuItem maintenanceMenu = new RadMenuItem { Header = "Maintenance" };
            radMenu1.Items.Add(maintenanceMenu);
            Maintenance_Customers = CreateMenuItem(maintenanceMenu, "Customers", CustomerList_Click);
            Maintenance_Consignees = CreateMenuItem(maintenanceMenu, "Consignees", ConsigneeList_Click);
            Maintenance_Inspectors = CreateMenuItem(maintenanceMenu, "Inspectors", InspectorList_Click);
            Maintenance_Configuration = CreateMenuItem(maintenanceMenu, "Configuration", Configuration_Click);
            Maintenance_ChangeComissionCompany = CreateMenuItem(maintenanceMenu, "Change Commission Company", CommissionCompany_Click);
            Maintenance_FeeManagement = CreateMenuItem(maintenanceMenu, "Fee Management", FeeManagement_Click);
            Maintenance_CertificatePrinting = CreateMenuItem(maintenanceMenu, "Certificate Printing", CertPrinting_Click);
            Maintenance_ServicePoints = CreateMenuItem(maintenanceMenu, "Service Points", ServicePointList_Click);
            Maintenance_Remarks = CreateMenuItem(maintenanceMenu, "Remarks", RemarksList_Click);
            Maintenance_Void = CreateMenuItem(maintenanceMenu, "Void Certificates", Maintenance_Void_Click);

            RadMenuItem helpMenu = new RadMenuItem { Header = "Help" };
            radMenu1.Items.Add(helpMenu);
            CreateMenuItem(helpMenu, "About", About_Click);
            CreateMenuItem(helpMenu, "Help Topics", HelpTopics_Click);
            CreateMenuItem(helpMenu, "Help", Help_Click);

            // Outlook bar
            radOutlookBar1 = new RadOutlookBar();
            radOutlookBar1.SelectionChanged += new RadSelectionChangedEventHandler(OutlookBar_SelectionChanged);
            Grid.SetRow(radOutlookBar1, 1);
            Grid.SetColumn(radOutlookBar1, 0);
            LayoutRoot.Children.Add(radOutlookBar1);

            // Data entry
            dataEntry = new RadOutlookBarItem { Header = "Data Entry" };
            DataEntryPanel = new StackPanel();
            dataEntry.Content = DataEntryPanel;
            radOutlookBar1.Items.Add(dataEntry);

            Official = CreateCertTypeButton("Official");
            tbOfficial = CreateCertNameBlock("Official");

            OfficialStowage = new TextBlock { Text = "Official Stowage Exam" };
            Stowage_Exam = CreateCertTypeButton(OfficialStowage);
            tbStowage_Exam = CreateCertNameBlock("Stowage Exam (Official)");

            Submitted = CreateCertTypeButton("Submitted");
            tbSubmitted = CreateCertNameBlock("Submitted");

            Export = CreateCertTypeButton("Export");
            tbExport = CreateCertNameBlock("Export");

            AMACommodity = new TextBlock { Text = "AMA Commodity" };
            Official_Commodity = CreateCertTypeButton(AMACommodity);
            tbOfficial_Commodity = CreateCertNameBlock("Official Commodity (AMA)");

            Commodity_WeightLbl = new TextBlock { Text = "Commodity Weights" };
            Commodity_Weights = CreateCertTypeButton(Commodity_WeightLbl);
            tbCommodity_Weights = CreateCertNameBlock("Commodity Weights (AMA Official)");

            SubmittedCommodity = new TextBlock { Text = "Submitted Commodity" };
            Submmitted_Commodity = CreateCertTypeButton(SubmittedCommodity);
            tbSubmmitted_Commodity = CreateCertNameBlock("Submitted Commodity (AMA)");

            OfficialTextBlock = new TextBlock { Text = "Official Sample Only" };
            OfficialSampleOnly = CreateCertTypeButton(OfficialTextBlock);
            tbOfficialSampleOnly = CreateCertNameBlock("Official Sample Only");

            AMACommoditySampleOnly = new TextBlock { Text = "AMA Commodity Sample Only" };
            Official_CommoditySampleOnly = CreateCertTypeButton(AMACommoditySampleOnly);
            tbOfficial_CommoditySampleOnly = CreateCertNameBlock("Official Commodity (AMA) Sample Only");

            WeightsX = new TextBlock { Text = "Class X Weights" };
            ClassX_Weights = CreateCertTypeButton(WeightsX);
            tbClassX_Weights = CreateCertNameBlock("Class X Weights (Official)");

            WeightsY = new TextBlock { Text = "Class Y Weights" };
            ClassY_Weights = CreateCertTypeButton(WeightsY);
            tbClassY_Weights = CreateCertNameBlock("Class Y Weights (Official)");

            Weights12 = new TextBlock { Text = "Classified Weights" };
            Classified_Weights = CreateCertTypeButton(Weights12);
            tbClassified_Weights = CreateCertNameBlock("Classified Weights 1 and 2 (Unofficial)");

            Unofficial = CreateCertTypeButton("Unofficial");
            tbUnofficial = CreateCertNameBlock("Unofficial");

            UnnoficialStowage = new TextBlock { Text = "Unofficial Stowage Exam" };
            UnofficialStowageExam = CreateCertTypeButton(UnnoficialStowage);
            tbUnofficialStowageExam = CreateCertNameBlock("Unofficial Stowage Exam");

            Warehouse = CreateCertTypeButton("Warehouse");
            tbWarehouse = CreateCertNameBlock("Warehouse");

            OCISOF = new TextBlock { Text = "OCIS Official" };
            Official_Commercial = CreateCertTypeButton(OCISOF);
            tbOfficial_Commercial = CreateCertNameBlock("Official Commercial (OCIS)");

            OCISSub = new TextBlock { Text = "OCIS Submitted" };
            Submitted_Commercial = CreateCertTypeButton(OCISSub);
            tbSubmitted_Commercial = CreateCertNameBlock("Submitted Commercial (OCIS)");

            // Proofing
            proofingBar = new RadOutlookBarItem { Header = "Proofing" };
            Grid proofingGrid = new Grid();
            proofingGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            proofingGrid.RowDefinitions.Add(new RowDefinition());
            StackPanel proofingButtons = new StackPanel();
            proofingGrid.Children.Add(proofingButtons);
            ProofRefresh = CreateButton(proofingButtons, "Refresh", ProoforPrint_GotFocus);
            ProofProcess = CreateButton(proofingButtons, "Process", Process_Click);
            SendResultsBtn = CreateButton(proofingButtons, "Send Results", SendResultsBtn_Click);
            DeleteBtn = CreateButton(proofingButtons, "Delete", DeleteBtn_Click);
            proofedRadTree = new RadTreeView { IsOptionElementsEnabled = true };
            proofedRadTree.Loaded += new RoutedEventHandler(proofedRadTree_Loaded);
            Grid.SetRow(proofedRadTree, 1);
            proofingGrid.Children.Add(proofedRadTree);
            proofingBar.Content = proofingGrid;
            radOutlookBar1.Items.Add(proofingBar);

            // Printing
            printingBar = new RadOutlookBarItem { Header = "Printing" };
            Grid printingGrid = new Grid();
            printingGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            printingGrid.RowDefinitions.Add(new RowDefinition());
            StackPanel printingButtons = new StackPanel();
            printingGrid.Children.Add(printingButtons);
            PrintRefresh = CreateButton(printingButtons, "Refresh", ProoforPrint_GotFocus);
            Print = CreateButton(printingButtons, "Print", Process_Click);
            Proof = CreateButton(printingButtons, "Return to Proofing", Proof_Click);
            PhysicallyPrintCheckBox = new CheckBox { Content = "Physically Print" };
            printingButtons.Children.Add(PhysicallyPrintCheckBox);
            printedRadTree = new RadTreeView { IsOptionElementsEnabled = true };
            Grid.SetRow(printedRadTree, 1);
            printingGrid.Children.Add(printedRadTree);
            printingBar.Content = printingGrid;
            radOutlookBar1.Items.Add(printingBar);

            // Billing
            billingBar = new RadOutlookBarItem { Header = "Billing" };
            billingPanel = new StackPanel();
            billingBar.Content = billingPanel;
            radOutlookBar1.Items.Add(billingBar);
            EnterPaymentsBtn = CreatePanelButton(billingPanel, "Enter Payments", EnterPaymentsBtn_Click);
            PaymentHistoryBtn = CreatePanelButton(billingPanel, "Payment History", PaymentHistoryBtn_Click);
            EndOfMonthBtn = CreatePanelButton(billingPanel, "End of Month", EndOfMonthBtn_Click);
            EditTransactionsBtn = CreatePanelButton(billingPanel, "Edit Transactions", EditTransactionsBtn_Click);
            PrintStatementsBtn = CreatePanelButton(billingPanel, "Print Statements", PrintStatementsBtn_Click);
            PrintCustomersBtn = CreatePanelButton(billingPanel, "Print Customers", PrintCustomersBtn_Click);
            InvoicingBtn = CreatePanelButton(billingPanel, "Invoicing", InvoicingBtn_Click);

            // Options
            optionBar = new RadOutlookBarItem { Header = "Options" };
            optionsPanel = new StackPanel();
            optionBar.Content = optionsPanel;
            radOutlookBar1.Items.Add(optionBar);
            CreatePanelButton(optionsPanel, "Shortcuts", Shortcuts_Click);

            // Search link
            SearchLinkItem = new RadOutlookBarItem { Header = "Online Search" };
            SearchLinkItem.GotFocus += new RoutedEventHandler(SearchLinkItem_GotFocus);
            searchLinkPanel = new StackPanel();
            SearchLinkItem.Content = searchLinkPanel;
            radOutlookBar1.Items.Add(SearchLinkItem);

            // Search
            SearchBarItem = new RadOutlookBarItem { Header = "Search" };
            SearchBarItem.GotFocus += new RoutedEventHandler(SearchBarItem_GotFocus);
            searchPanel = new StackPanel();
            SearchBarItem.Content = searchPanel;
            radOutlookBar1.Items.Add(SearchBarItem);

            searchPanel.Children.Add(new TextBlock { Text = "Pan Ticket #" });
            PanTicketNumTxt = new TextBox();
            searchPanel.Children.Add(PanTicketNumTxt);
            searchPanel.Children.Add(new TextBlock { Text = "Certificate #" });
            CertNumTxt = new TextBox();
            searchPanel.Children.Add(CertNumTxt);
            searchPanel.Children.Add(new TextBlock { Text = "Identification" });
            IdentificationTxt = new TextBox();
            searchPanel.Children.Add(IdentificationTxt);
            searchPanel.Children.Add(new TextBlock { Text = "Service Point" });
            ServicePointComboBox = new RadComboBox();
            searchPanel.Children.Add(ServicePointComboBox);
            searchPanel.Children.Add(new TextBlock { Text = "Company" });
            companyList = new RadComboBox();
            searchPanel.Children.Add(companyList);
            searchPanel.Children.Add(new TextBlock { Text = "Certificate Type" });
            CertTypeComboBox = new RadComboBox();
            searchPanel.Children.Add(CertTypeComboBox);
            searchPanel.Children.Add(new TextBlock { Text = "Proofed" });
            ProofedNoBtn = new RadioButton { Content = "No", GroupName = "Proofed" };
            searchPanel.Children.Add(ProofedNoBtn);
            ProofedYesBtn = new RadioButton { Content = "Yes", GroupName = "Proofed" };
            searchPanel.Children.Add(ProofedYesBtn);
            searchPanel.Children.Add(new TextBlock { Text = "Printed" });
            PrintedNoBtn = new RadioButton { Content = "No", GroupName = "Printed" };
            searchPanel.Children.Add(PrintedNoBtn);
            PrintedYesBtn = new RadioButton { Content = "Yes", GroupName = "Printed" };
            searchPanel.Children.Add(PrintedYesBtn);
            searchPanel.Children.Add(new TextBlock { Text = "Start Date" });
            StartDatePicker = new RadDatePicker();
            searchPanel.Children.Add(StartDatePicker);
            searchPanel.Children.Add(new TextBlock { Text = "End Date" });
            EndDatePicker = new RadDatePicker();
            searchPanel.Children.Add(EndDatePicker);
            ClearBtn = CreatePanelButton(searchPanel, "Clear", ClearBtn_Click);
            SearchBtn = CreatePanelButton(searchPanel, "Search", SearchBtn_Click);

            // Content area
            CC = new ScrollViewer { HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
            Grid.SetRow(CC, 1);
            Grid.SetColumn(CC, 1);
            LayoutRoot.Children.Add(CC);
            ScaleGrid = new Grid();
            CC.Content = ScaleGrid;
            ContentFrame = new Frame();
            ScaleGrid.Children.Add(ContentFrame);

            // Status bar
            StackPanel statusPanel = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal };
            Grid.SetRow(statusPanel, 2);
            Grid.SetColumnSpan(statusPanel, 2);
            LayoutRoot.Children.Add(statusPanel);
            InspectionsQueuedBlock = new TextBlock { Margin = new Thickness(5, 0, 5, 0) };
            statusPanel.Children.Add(InspectionsQueuedBlock);
            InspectionsSavedBlock = new TextBlock { Margin = new Thickness(5, 0, 5, 0) };
            statusPanel.Children.Add(InspectionsSavedBlock);
            StatusBlock = new TextBlock { Margin = new Thickness(5, 0, 5, 0) };
            statusPanel.Children.Add(StatusBlock);
            ViewScalePercentage = new TextBlock { Margin = new Thickness(5, 0, 5, 0) };
            statusPanel.Children.Add(ViewScalePercentage);
            ViewScaleSlider = new RadSlider { Width = 150, Minimum = 0.5, Maximum = 2.0, Value = 1.0 };
            ViewScaleSlider.ValueChanged += new RoutedPropertyChangedEventHandler<double>(ViewScaleSlider_ValueChanged);
            statusPanel.Children.Add(ViewScaleSlider);
            RefreshStatus = new TextBlock { Margin = new Thickness(5, 0, 5, 0) };
            statusPanel.Children.Add(RefreshStatus);

            // Each layout element takes its field's name, as x:Name gives it, so that Name (the
            // outlook bar items, the certificate-type buttons) and FindName ("tb" + name) work.
            NameScope.SetNameScope(this, new NameScope());
            foreach (System.Reflection.FieldInfo field in GetType().GetFields(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic))
            {
                FrameworkElement element = field.GetValue(this) as FrameworkElement;
                if (field.IsAssembly && element != null)
                {
                    element.Name = field.Name;
                    RegisterName(field.Name, element);
                }
            }
        }

        /// <summary>
        /// The item is attached to its parent before it is returned, so callers that ignore the
        /// return value still get a working menu entry.
        /// </summary>
        private RadMenuItem CreateMenuItem(RadMenuItem parent, string header, Telerik.Windows.RadRoutedEventHandler handler)
        {
            RadMenuItem item = new RadMenuItem();
            item.Header = header;
            // The handler is attached before the item joins the parent. Once the item is in the
            // menu, it is already wired.
            item.Click += handler;
            parent.Items.Add(item);
            return item;
        }

        /// <summary>
        /// Every certificate-type button shares certType_Click, which has to tell them apart by
        /// sender. DataEntryPanel must already exist before this is called.
        /// </summary>
        private RadButton CreateCertTypeButton(object content)
        {
            RadButton button = new RadButton();
            button.Content = content;
            button.Click += new RoutedEventHandler(certType_Click);
            DataEntryPanel.Children.Add(button);
            return button;
        }

        /// <summary>
        /// The hidden block holds the certificate type (SelectedCertificate) of the button created
        /// before it; certType_Click finds it as "tb" + the button's name.
        /// </summary>
        private TextBlock CreateCertNameBlock(string certificate)
        {
            // Collapsed takes no layout space, so the name block adds no gap between neighbouring
            // buttons in the stack.
            TextBlock block = new TextBlock { Text = certificate, Visibility = Visibility.Collapsed };
            DataEntryPanel.Children.Add(block);
            return block;
        }

        /// <summary>
        /// Creates a plain WPF Button. It is used only for the proofing and printing button stacks,
        /// while the billing, options and search panels use CreatePanelButton.
        /// </summary>
        private Button CreateButton(StackPanel panel, string text, RoutedEventHandler handler)
        {
            Button button = new Button();
            button.Content = text;
            button.Click += handler;
            panel.Children.Add(button);
            return button;
        }

        /// <summary>
        /// Same as CreateButton, but it creates a RadButton. It is used for the billing, options
        /// and search panels.
        /// </summary>
        private RadButton CreatePanelButton(StackPanel panel, string text, RoutedEventHandler handler)
        {
            RadButton button = new RadButton();
            button.Content = text;
            button.Click += handler;
            panel.Children.Add(button);
            return button;
        }

        #endregion

        #region ActionDone

        /// <summary>
        /// Moves certificates back from the printing tab to the proofing tab. The sender's string
        /// form decides whether checked items are processed. The proofing tab is selected at the
        /// end in every case.
        /// </summary>
        public void Proof_Click(object sender, RoutedEventArgs e)
        {
            // If no outlook bar item is selected, SelectedItem is null and this call throws before
            // any other step runs.
            string selected = radOutlookBar1.SelectedItem.ToString();

            // When the sender's string form is "cert", the tree is skipped and only the
            // Proofreading tab is selected. Any other sender returns the checked printed
            // certificates to proofing first.
            if (sender.ToString() != "cert")
            {

                // Cuts the outlook bar item's text down to the part after the first colon and
                // before " Content:". For example, "X Header:Printing Content: ..." becomes
                // "Printing". If " Content:" is absent, IndexOf gives -1 and Substring
                // throws.
                int indexOfColon = selected.IndexOf(":");
                // Adding 1 skips past the colon. If there is no colon, IndexOf gives -1, so the
                // start index is 0 and the whole string is kept.
                selected = selected.Substring(indexOfColon + 1).Trim();
                selected = selected.Substring(0, selected.IndexOf(" Content:"));

                // From here on, currentTree points at the printed tree rather than the proofing
                // tree.
                currentTree = printedRadTree;
                List<Inspection> inspsToPrint = new List<Inspection>();
                // CheckedItems can include group nodes as well as certificates. The container test
                // below filters out the group nodes.
                foreach (var item in currentTree.CheckedItems)
                {
                    // Searches nested containers as well, so leaves under expanded groups are
                    // found. Leaves inside groups whose containers were never generated come back
                    // null.
                    RadTreeViewItem container = currentTree.ContainerFromItemRecursive(item);
                    // Only realized leaf items that are not roots are certificates. Group nodes,
                    // and items whose container is not generated (null), are passed over.
                    if (container != null && !container.IsRootItem && container.Items.Count == 0)
                    {
                        string header = container.Header.ToString();
                        // The leaf is not a root, so its full path normally contains at least one
                        // separator. For example, "Daily\\Cert 1042" is cut down to "Daily".
                        string path = container.FullPath.ToString();
                        // Keeps the path up to the first backslash, which is the top-level group
                        // that holds this leaf.
                        path = path.Substring(0, path.IndexOf("\\"));

                        // The inspection id is the run of digits at the end of the tree item's
                        // Name, e.g. "insp1042" gives 1042. A Name with no trailing digits yields
                        // an empty match, and Convert.ToInt64 throws on that.
                        string searchPattern = @"(\d+)$";
                        Match match = Regex.Match(container.Name, searchPattern);
                        Int64 id = Convert.ToInt64(match.Value);
                        // If no inspection in the global list has this id, FirstOrDefault returns
                        // null. The assignments below then throw a NullReferenceException.
                        Inspection i = App.myGlobals.inspectionList.Where(el => el.InspectionId == id).FirstOrDefault();

                        int listPos = App.myGlobals.inspectionList.FindIndex(el => el.InspectionId == id);
                        // Clearing the proofed flag together with both result-sent logs and their
                        // ids makes the certificate count as unproofed and unsent again. Results
                        // are therefore sent anew after re-proofing.
                        i.BoolProofed = false;
                        // Both the entity reference and its id are cleared for each log, so no
                        // stale link to the earlier send is left behind.
                        i.ResultSentLog = null;
                        i.ResultSentLogId = null;
                        i.ConsigneeResultSentLog = null;
                        i.ConsigneeResultSentLogId = null;


                        // Only the constructor is invoked; the instance is not kept. Each checked
                        // certificate is handed over one at a time, inside the loop.
                        SaveInspectionClass s = new SaveInspectionClass(i);
                    }
                }
            }

            // Selecting the proofing bar switches the outlook bar view. This assignment can
            // therefore raise the bar's SelectionChanged handling.
            proofingBar.IsSelected = true;
        }

        /// <summary>
        /// A confirmed dialog leaves data entry: the panel is hidden, the flag is cleared and the
        /// Home page is shown. A declined dialog sets the flag to "Yes" only for the length of the
        /// selection-change call, so that call sees the user staying put. The flag is then reset.
        /// </summary>
        private void OnConfirmClosed(object sender, WindowClosedEventArgs e)
        {
            // DialogResult is nullable. A dialog closed without a choice (null) takes the declined
            // branch, just like an explicit false.
            if (e.DialogResult.HasValue && e.DialogResult.Value)
            {
                // The panel is re-enabled even though it is hidden next. The next time it is
                // shown, it will accept input.
                DataEntryPanel.IsEnabled = true;
                // Hidden, unlike Collapsed, keeps the panel's layout space while it is not drawn.
                DataEntryPanel.Visibility = Visibility.Hidden;
                isDataClicked = "";
                // Runs only after isDataClicked is cleared, so the selection handler treats the
                // switch as unguarded.
                OutlookBar_SelectionChanged(this, new RoutedEventArgs());
                // Navigates through the global main window reference rather than this instance's
                // own ContentFrame.
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
            }
            else
            {
                isDataClicked = "Yes";
                OutlookBar_SelectionChanged(this, new RoutedEventArgs());
                isDataClicked = "";
            }
        }

        /// <summary>
        /// Re-enables the data entry panel, which may have been left disabled while another page
        /// was active.
        /// </summary>
        private void Maintenance_Void_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
        {
            ContentFrame.Source = new Uri("/ContentPages/VoidCertificates.xaml", UriKind.Relative);
            // Each report or maintenance page opened from the menu re-enables the data entry panel
            // in the same way.
            DataEntryPanel.IsEnabled = true;
        }

        /// <summary>
        /// GotFocus fires every time this bar item gains keyboard focus. The lookup page is
        /// therefore opened again each time the item is focused, not only once.
        /// </summary>
        private void SearchLinkItem_GotFocus(object sender, RoutedEventArgs e)
        {
            try
            {
                // Opens the lookup page with the system default handler. If that throws, Internet
                // Explorer is started directly, and an alert is shown only when both attempts
                // fail.
                System.Diagnostics.Process.Start("http://lookup.vendor-portal.example/");
            }
            catch
            {
                try
                {
                    // This second attempt names the browser executable explicitly and passes the
                    // address as its argument.
                    System.Diagnostics.Process.Start("IExplore.exe", "http://lookup.vendor-portal.example/");
                }
                catch
                {
                    // This line is reached only when both launch attempts have thrown. Any
                    // exception type is caught at both levels.
                    RadWindow.Alert("Unable to launch Internet Browser. \r\n Please contact support if problem persists");
                }
            }
        }

        /// <summary>
        /// Opens the voided certificate report in the content frame and, as the other menu pages
        /// do, re-enables the data entry panel.
        /// </summary>
        private void Reports_VoidedCerts_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
        {
            ContentFrame.Source = new Uri("/ContentPages/VoidedCertReport.xaml", UriKind.Relative);
            DataEntryPanel.IsEnabled = true;
        }

        /// <summary>
        /// Applies the tree focus once the proofing tree is first loaded, since its items only
        /// exist from that point on.
        /// </summary>
        private void proofedRadTree_Loaded(object sender, RoutedEventArgs e)
        {
            UpdateRadTreeFocus();
        }

        /// <summary>
        /// Opens the CALLENIX 922 report page and, as the other menu pages do, re-enables the data
        /// entry panel.
        /// </summary>
        private void Reports_CALLENIX922_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
        {
            ContentFrame.Source = new Uri("/ContentPages/922Report.xaml", UriKind.Relative);
            DataEntryPanel.IsEnabled = true;
        }

        #endregion
    }
}
