/*
 * Shows one customer's pending result inspections in a grid, where the user picks email or fax
 * delivery per row and marks rows for deletion. Page_Loaded builds the grid rows from two global
 * lists. The first is proofed, unprinted, unsent inspections for the customer config passed in as
 * EmailData, each converted to a ResultsEmailInspection. The second is existing
 * ResultsEmailInspection entries for that config. The Delete button toggles a row's inspection id
 * in deleteList and restyles the row. The header checkboxes copy their state to the row checkboxes
 * in realized rows, and the Test button reports how many email and fax boxes are checked.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using POCO_Entities;

namespace BRIROTOR.ContentPages
{
    public partial class TestPage : Page
    {
        /// <summary>
        /// Ends up holding the CustomerId of the last inspection converted in Page_Loaded. When no
        /// inspection matched, it holds the CustomerId of the first existing ResultsEmailInspection
        /// instead, and it stays 0 when both lists are empty.
        /// </summary>
        public int customerID = 0;
        /// <summary>
        /// Customer record from the constructor; Page_Loaded reads CustomerName, PreferredResults
        /// and CustConfigId from it. The local variable named data in DeleteBtn_Click hides this
        /// field inside that method.
        /// </summary>
        public EmailData data;
        /// <summary>
        /// Inspection ids the user has marked with a row's Delete button. DeleteBtn_Click removes
        /// an id that is already present and adds it otherwise, so each id appears at most once.
        /// </summary>
        public List<int> deleteList;

        public TestPage(EmailData emailData) 
        {
            data = emailData;
            // The list starts empty for each page instance, so marks never carry over from an
            // earlier visit.
            deleteList = new List<int>();
            InitializeComponent();
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            CustomerNameLbl.Content = data.CustomerName;

            // The label text comes from PreferredResults, compared case-insensitively. If it
            // contains both E and F, the result is "Email & Fax". Otherwise only an exact "E" or
            // "F" gives text. For example, "ef" gives "Email & Fax", "f" gives "Fax", and "EX" or
            // "" leaves it empty, so the label reads "Prefers: ".
            string preferedFormat = "";
            if (data.PreferredResults.ToUpper().Contains("E") && data.PreferredResults.ToUpper().Contains("F"))
            {
                preferedFormat += "Email & Fax";
            }
            else
            {
                if (data.PreferredResults.ToUpper().Equals("F"))
                {
                    preferedFormat += "Fax";
                }
                if (data.PreferredResults.ToUpper().Equals("E"))
                {
                    preferedFormat += "Email";
                }
            }

            CustomerPreferesLbl.Content = "Prefers: " + preferedFormat;


            // Candidate inspections must be proofed, not printed, belong to this customer config
            // and have no result-sent log id. Six certificate types are left out by exact text
            // match on SelectedCertificate.
            List<Inspection> inspectionsFromGrid = App.myGlobals.inspectionList
                .Where(x => x.BoolProofed == true
                            && x.BoolPrinted == false
                            && x.CustomerConfigId == data.CustConfigId
                            && x.ResultSentLogId == null
                            && x.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)"
                            && x.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)"
                            && x.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)"
                            && x.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)"
                            && x.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)"
                            && x.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam")
                .ToList();

            // Entries already present as ResultsEmailInspection for this config that have no
            // sent-log id yet. They are appended after the converted inspections.
            List<ResultsEmailInspection> inspectionAdded = App.myGlobals.resultsEmailInspectionList
                .Where(x => x.CustomerConfigId == data.CustConfigId
                            && x.ResultsSentLogId == null)
                .ToList();

            List<ResultsEmailInspection> inspections = new List<ResultsEmailInspection>();

            foreach (Inspection i in inspectionsFromGrid)
            {
                if (i.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)"
                    || i.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)"
                    || i.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)"
                    || i.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)"
                    || i.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)"
                    || i.CertificateTypeServiceType.SelectedCertificate != "Unofficial Stowage Exam")
                {
                    // Only inspections whose customer has a non-blank PreferredResults become
                    // rows. Others are dropped without notice.
                    if (!(string.IsNullOrWhiteSpace(i.CustomerConfig.Customer.PreferredResults)))
                    {
                        var tempInspection = new ResultsEmailInspection();
                        tempInspection.ACC = i.ACCAbbreviation.Name;
                        tempInspection.ConsigneeId = i.ConsigneeId;
                        if (i.Consignee != null)
                        {
                            // A missing Consignee gives an empty name rather than null, so the
                            // grid column shows blank.
                            tempInspection.ConsigneeName = i.Consignee.Name;
                        }
                        else
                        {
                            tempInspection.ConsigneeName = "";
                        }
                        tempInspection.CustomerConfigId = i.CustomerConfigId;
                        tempInspection.CustomerId = i.CustomerConfig.CustomerId;
                        // Overwritten on every converted row, so the last row in the filtered
                        // order decides the value.
                        customerID = i.CustomerConfig.CustomerId;
                        tempInspection.CustomerName = i.CustomerConfig.Name;
                        tempInspection.Grade = i.GradeText;
                        // The company id comes from the current company config, not from the
                        // inspection itself.
                        tempInspection.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                        tempInspection.InspectionId = i.InspectionId;
                        tempInspection.PanTicketNumber = i.PanTicketNumber;
                        tempInspection.PermitNumber = i.PermitNumber;
                        tempInspection.PreferredResults = i.CustomerConfig.Customer.PreferredResults;
                        tempInspection.ServicePointName = i.ServicePoint.Name;
                        inspections.Add(tempInspection);
                    }
                }
            }

            ResultsEmailInspection tempInsp = null; ;
            // Fallback used only when no inspection passed the filter. The customer id is then
            // taken from the first existing entry, if there is one.
            if (inspectionsFromGrid.Count == 0)
            {
                tempInsp = inspectionAdded.FirstOrDefault();
                if (tempInsp != null)
                {
                    customerID = tempInsp.CustomerId;
                }
            }

            // Existing entries are appended unchanged, so the grid shows converted inspections
            // first and existing entries after them.
            inspections.AddRange(inspectionAdded);

            // Rebinding and then selecting all rows makes every row start out selected;
            // DeleteBtn_Click later deselects the rows it marks.
            EmailGridCustomerOverview.ItemsSource = inspections;
            EmailGridCustomerOverview.Rebind();
            EmailGridCustomerOverview.SelectAll();
        }

        /// <summary>
        /// Runs whenever the grid finishes loading data, so rows come back fully selected after any
        /// reload.
        /// </summary>
        private void EmailGridCustomerOverview_DataLoaded(object sender, EventArgs e)
        {
            EmailGridCustomerOverview.SelectAll();
        }

        /// <summary>
        /// Changes the line color to pink and strike through the text of the row that contains the 
        /// delete button that was clicked. 
        /// </summary>
        /// <param name="sender">Button that was clicked</param>
        /// <param name="e">Event information</param>
        private void DeleteBtn_Click(object sender, RoutedEventArgs e)
        {
            // Walks up from the clicked element to its GridViewRow. Nothing happens if the source
            // is not a UIElement, is not inside a row, or the row has no item.
            UIElement element = e.OriginalSource as UIElement;

            if (element != null)
            {
                GridViewRow row = element.ParentOfType<GridViewRow>();
                if (row != null)
                {
                    if (row.Item != null)
                    {
                        ResultsEmailInspection data = row.Item as ResultsEmailInspection;
                        // Toggles the mark. An already-marked id is unmarked: white background, a
                        // 14x14 exit icon with "Delete", and the row is reselected. Otherwise the
                        // id is marked: pink #ffe5e5 background, a 16x16 jump-back icon with
                        // "Undo", and the row is deselected. This keeps a row's selection the
                        // opposite of its mark.
                        if (deleteList.Contains(data.InspectionId))
                        {
                            deleteList.Remove(data.InspectionId);
                            row.Background = System.Windows.Media.Brushes.White;

                            StackPanel tempPanel = new StackPanel();
		                    tempPanel.Orientation = Orientation.Horizontal;
		                    Image tempTestImage = new Image();
                            
                            // The icon path is relative, so it resolves against the page's own
                            // location.
                            System.Windows.Media.ImageSource conSource = new System.Windows.Media.Imaging.BitmapImage(new Uri("../images/ico_exit.png", UriKind.Relative));
		                    tempTestImage.Width = 14;
		                    tempTestImage.Height = 14;
		                    tempTestImage.Source = conSource;
		                    tempTestImage.Margin = new Thickness(0, 0, 5, 0);
		                    tempPanel.Children.Add(tempTestImage);
		                    Label tempLabel = new Label();
		                    tempLabel.Content = "Delete";
		                    tempPanel.Children.Add(tempLabel);
		                    tempPanel.VerticalAlignment = VerticalAlignment.Center;

		                    (e.OriginalSource as RadButton).Content = tempPanel;
                            row.IsSelected = true;
                        }
                        else
                        {
                            deleteList.Add(data.InspectionId);
                            row.Background = new System.Windows.Media.BrushConverter().ConvertFrom("#ffe5e5") as System.Windows.Media.Brush;

                            StackPanel tempPanel = new StackPanel();
		                    tempPanel.Orientation = Orientation.Horizontal;
		                    Image tempTestImage = new Image();

                            System.Windows.Media.ImageSource conSource = new System.Windows.Media.Imaging.BitmapImage(new Uri("../images/ico_jump_back.png", UriKind.Relative));
		                    tempTestImage.Width = 16;
		                    tempTestImage.Height = 16;
		                    tempTestImage.Source = conSource;
		                    tempTestImage.Margin = new Thickness(0, 0, 5, 0);
		                    tempPanel.Children.Add(tempTestImage);
		                    Label tempLabel = new Label();
		                    tempLabel.Content = "Undo";
		                    tempPanel.Children.Add(tempLabel);
		                    tempPanel.VerticalAlignment = VerticalAlignment.Center;

		                    (e.OriginalSource as RadButton).Content = tempPanel;
                            row.IsSelected = false;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets each email box to the header's state (Checked and Unchecked both run this), so
        /// checking the header ticks every row, also those ticked by hand. Only
        /// realized rows are reached, and cast failures are
        /// ignored silently.
        /// </summary>
        private void CheckAllEmails()
        {
            var rows = EmailGridCustomerOverview.ChildrenOfType<GridViewRow>();

            foreach (var row in rows)
            {
                try
                {
                    //To avoid editing with the new row.
                    if (!(row is GridViewNewRow))
                    {
                        // Column 0 holds the email checkbox and column 1 the fax checkbox.
                        // TestBtn_Click relies on the same layout.
                        var emailCheckBox = (CheckBox)row.Cells[0].Content;
                        if (emailCheckBox != null)
                        {
                            emailCheckBox.IsChecked = emailSelectAll.IsChecked == true;
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Same as CheckAllEmails, but for the fax column at index 1, driven by the faxSelectAll
        /// header box.
        /// </summary>
        private void CheckAllFaxes()
        {
            var rows = EmailGridCustomerOverview.ChildrenOfType<GridViewRow>();

            foreach (var row in rows)
            {
                try
                {
                    //To avoid editing with the new row.
                    if (!(row is GridViewNewRow))
                    {
                        var faxCheckBox = (CheckBox)row.Cells[1].Content;
                        if (faxCheckBox != null)
                        {
                            faxCheckBox.IsChecked = faxSelectAll.IsChecked == true;
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Hands off to CheckAllFaxes, which reads the header's current IsChecked value.
        /// </summary>
        private void faxSelectAll_Checked(object sender, RoutedEventArgs e)
        {
            CheckAllFaxes();
        }

        /// <summary>
        /// Hands off to CheckAllEmails, which reads the header's current IsChecked value.
        /// </summary>
        private void emailSelectAll_Checked(object sender, RoutedEventArgs e)
        {
            CheckAllEmails();
        }

        /// <summary>
        /// Collects grid items for the checked email and fax boxes in realized rows, then shows
        /// only the two totals. A row is considered only when both its cells hold checkboxes. Rows
        /// that throw during the cast are skipped by the empty catch.
        /// </summary>
        private void TestBtn_Click(object sender, RoutedEventArgs e)
        {
            var rows = EmailGridCustomerOverview.ChildrenOfType<GridViewRow>();

            List<ResultsEmailInspection> emailData = new List<ResultsEmailInspection>();
            List<ResultsEmailInspection> faxData = new List<ResultsEmailInspection>();

            int count = 0;
            foreach (var row in rows)
            {
                try
                {
                    //To avoid editing with the new row.
                    if (!(row is GridViewNewRow))
                    {
                        var emailCheckBox = (CheckBox)row.Cells[0].Content;
                        var faxCheckBox = (CheckBox)row.Cells[1].Content;
                        if (emailCheckBox != null && faxCheckBox != null)
                        {
                            if (emailCheckBox.IsChecked == true)
                            {
                                emailData.Add((ResultsEmailInspection)EmailGridCustomerOverview.Items[count]);
                            }
                            if (faxCheckBox.IsChecked == true)
                            {
                                faxData.Add((ResultsEmailInspection)EmailGridCustomerOverview.Items[count]);
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

            // For example, three checked email boxes and one checked fax box give "EMAILS: 3
            // FAXES: 1".
            RadWindow.Alert(new DialogParameters()
            {
                Content = "EMAILS: " + emailData.Count() + " FAXES: " + faxData.Count(),
                Owner = App.myGlobals.BRIROTORMainWindow,
                DialogStartupLocation = WindowStartupLocation.CenterOwner
            });
        }
    }
}
