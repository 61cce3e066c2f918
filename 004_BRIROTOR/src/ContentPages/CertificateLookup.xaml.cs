/*
 * Shows an already fetched list of inspections as search results and opens one when it is
 * double-clicked. The constructor fills each inspection's related objects from the cached global
 * lists. It asks the service for any customer config the cache lacks, then binds the list to the
 * grid and writes the result count into the label. A double-click on a row picks the page by
 * state. Proofed inspections open the print page, and others open a weight or a standard
 * certificate view chosen by the certificate type name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using POCO_Entities;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;


namespace BRIROTOR.ContentPages
{

    public partial class CertificateLookup : Page
    {
        /// <summary>
        /// Window whose content frame hosts the pages opened from the grid.
        /// </summary>
        public MainWindow mainWindow;
        public DateTime certifictateLookupEventStart;
        public SearchThreadData searchThreadData;
        public SearchThread searchThread;
        public System.Threading.Thread searchThread_Thread;
        /// <summary>
        /// Search fields for criteria in the web call.
        /// </summary>
        public Int32 inspectionCompanyId;
        public String identification;
        public String panTicketNumber;
        public String certNumber;
        public ServicePoint servicePoint;
        public CustomerConfig customerConfig;
        public CertificateTypeServiceType certType;
        public Boolean? isPrinted = null;
        public Boolean? isProofed = null;
        public DateTime? startDate;
        public DateTime? endDate;

        /// <summary>
        /// Creation of a certificate lookup the goal here is to search of the identified certificate to edit,print,review the identificed cert in 
        /// certificate review.
        /// </summary>
        /// <param name="identification"></param>
        /// <param name="panTicketNumber"></param>
        /// <param name="certNumber"></param>
        /// <param name="servicePoint"></param>
        /// <param name="customerConfig"></param>
        /// <param name="certType"></param>
        /// <param name="isProofed"></param>
        /// <param name="isPrinted"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="main_window"></param>
        public CertificateLookup(String identification, String panTicketNumber, String certNumber, ServicePoint servicePoint, CustomerConfig customerConfig, CertificateTypeServiceType certType, Boolean? isProofed, Boolean? isPrinted, DateTime? startDate, DateTime? endDate, MainWindow main_window, List<POCO_Entities.Inspection> results)
        {
            mainWindow = main_window;
            InitializeComponent();

            //This is a performance optimization. The searching for the results of each search are searched for using a a where clause based on the Id that is being associated
            //with that inpsection.
            //Lets use a linq statement

            //CertTypeService
            foreach (POCO_Entities.Inspection i in results)
            {
                // Each lookup scans its cached list, so the cost grows with the number of results
                // times the list size, and an id with no match leaves the property null.
                i.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == i.CertificateTypeServiceTypeId).FirstOrDefault();
                i.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == i.ServicePointId).FirstOrDefault();
                i.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == i.ACCAbbreviationId).FirstOrDefault();
                i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault();
                //for some reason the customer list Id is not populating.
                if (i.CustomerConfig == null) {
                    // A customer missing from the cache is fetched from the service, with one call
                    // for each such inspection.
                    i.CustomerConfig = App.WCFClient.getCustomerConfig(i.CustomerConfigId,App.myGlobals.session.ActiveSessionId);
                }
            }

            // The cursor is reset to an arrow on both branches.
            if (results.Count != 0)
            {
                App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Arrow;
                SearchResultsLbl.Content = "Search Results: " + results.Count() + " results found.";
                CertGrid.ItemsSource = results;

            }
            else
            {
                App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Arrow;
                SearchResultsLbl.Content = "Search Results: No results found.";
                // With no results the grid is left unbound and the label states that nothing was
                // found.
                CertGrid.ItemsSource = null;
            }
            //clear the storage
            searchThreadData = null;
            // Setting results to null only drops the parameter's reference, and the grid keeps the
            // list it was bound to.
            results = null;
            // inspectionCompanyId and searchThreadData are fields, but the names assigned after
            // them are constructor parameters that hide the fields of the same name, so those
            // assignments change the parameters.
            inspectionCompanyId = 0;
            panTicketNumber = null;
            identification = null;
            certNumber = null;
            servicePoint = null;
            customerConfig = null;
            certType = null;
            isPrinted = null;
            isProofed = null;
            startDate = null;
            endDate = null;
        }

        private void radGridView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // OriginalSource is the element actually clicked, for example a cell's text, and
            // walking up from it finds the row, so clicks outside a row do nothing.
            UIElement element = e.OriginalSource as UIElement;

            if (element != null)
            {
                GridViewRow row = element.ParentOfType<GridViewRow>();

                if (row != null && row.Item != null)
                {
                    POCO_Entities.Inspection selectedModel = (POCO_Entities.Inspection)row.Item;
                    // BoolProofed must have a value here, and proofed inspections go straight to
                    // printing.
                    if (selectedModel.BoolProofed.Value)
                    {
                        mainWindow.ContentFrame.Navigate(new PrintCertificates(selectedModel, mainWindow));
                    }
                    else
                    {
                        if (selectedModel.CustomerConfigLocation == null)
                            selectedModel.CustomerConfigLocation = selectedModel.CustomerConfigLocation;

                        // A missing certificate type is looked up from the cached list by its id.
                        if (selectedModel.CertificateTypeServiceType == null)
                            selectedModel.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == selectedModel.CertificateTypeServiceTypeId).FirstOrDefault();
                        // These five certificate names, compared exactly and case-sensitively,
                        // open the weight certificate page, and any other name opens the general
                        // certificate page, which requires the type to have been found.
                        if (selectedModel.CertificateTypeServiceType.SelectedCertificate == "Stowage Exam (Official)" || selectedModel.CertificateTypeServiceType.SelectedCertificate == "Classified Weights 1 and 2 (Unofficial)" || selectedModel.CertificateTypeServiceType.SelectedCertificate == "Class X Weights (Official)" || selectedModel.CertificateTypeServiceType.SelectedCertificate == "Class Y Weights (Official)" || selectedModel.CertificateTypeServiceType.SelectedCertificate == "Commodity Weights (AMA Official)")
                            mainWindow.ContentFrame.Navigate(new WeightCertificate(selectedModel, "view", mainWindow,null,false,null,false));
                        else
                            mainWindow.ContentFrame.Navigate(new Certificate(selectedModel, "view", mainWindow));
                    }
                }
            }
        }
        private void GridHeightHack(object sender, RoutedEventArgs e)
        {
            // The grid may grow up to the content height minus 54.
            this.CertGrid.MaxHeight = App.myGlobals.contentHeight - 54;
        }
    }
}
