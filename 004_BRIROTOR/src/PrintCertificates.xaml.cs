/*
 * Prepares an inspection for a certificate preview and then lets the user move on to correcting,
 * re-inspecting or proofing it. AttachObjects fills the inspection's related objects, mostly from
 * the cached lists in App.myGlobals, and calls the WCF service when some lookups miss or child
 * collections are empty. The constructor then builds a PDF with PDFCreator, rasterises its pages
 * into the pdfImage control and deletes the temporary PDF and page images. The three button
 * handlers send the same inspection to a data-entry page, choosing WeightCertificate or
 * Certificate from the selected certificate name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using POCO_Entities;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using O2S.Components.PDFRender4NET;

namespace BRIROTOR
{
    public partial class PrintCertificates : Page
    {
        public MainWindow mainWindow;
        public POCO_Entities.Inspection myInspect;

        /// <summary>
        /// Each foreign-key id is resolved against its cache with FirstOrDefault, so an id missing
        /// from the cache leaves that property null. The customer configs and the inspection
        /// company config are the exceptions: they fall back to the service. Child collections are
        /// fetched only while empty, so a second call does not append the same service rows again.
        /// </summary>
        public void AttachObjects(POCO_Entities.Inspection i)
        {
            i.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == i.ACCAbbreviationId).FirstOrDefault();
            i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault();
            if (i.CustomerConfig == null)
            {
                // On a cache miss the config is fetched by id, then replaced with the cached
                // non-obsolete config of the same CustomerId. If the cache holds no such config,
                // CustomerConfig stays null even though the service returned one.
                CustomerConfig tempConfig = App.WCFClient.getCustomerConfig(i.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                if (tempConfig != null)
                {
                    i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerId == tempConfig.CustomerId && x.BoolObsolete == false).FirstOrDefault();
                }
            }
            if (i.CustomerConfig != null)
            {
                // The Customer is fetched from the service only when the resolved config arrived
                // without one.
                if (i.CustomerConfig.Customer == null)
                {
                    i.CustomerConfig.Customer = App.WCFClient.getCustomer(i.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                }
            }
            // The location uses the same two-step resolution as CustomerConfig, and is also looked
            // up in customerList.
            i.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigLocationId).FirstOrDefault();
            if (i.CustomerConfigLocation == null)
            {
                CustomerConfig tempConfigLocation = App.WCFClient.getCustomerConfig(i.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);
                if (tempConfigLocation != null)
                {
                    i.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerId == tempConfigLocation.CustomerId && x.BoolObsolete == false).FirstOrDefault();
                }
            }
            if (i.CustomerConfigLocation != null)
            {
                if (i.CustomerConfigLocation.Customer == null)
                {
                    i.CustomerConfigLocation.Customer = App.WCFClient.getCustomer(i.CustomerConfigLocation.CustomerId, App.myGlobals.session.ActiveSessionId);
                }
            }
            i.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.CompanyCarrierSampleMethodId == i.CompanyCarrierSampleMethodId).FirstOrDefault();
            i.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == i.CertificateTypeServiceTypeId).FirstOrDefault();
            i.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.InspectionTypeId == i.InspectionTypeId).FirstOrDefault();
            i.Consignee = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == i.ConsigneeId).FirstOrDefault();
            i.Inspector = App.myGlobals.inspectorList.Where(x => x.InspectorId == i.InspectorId).FirstOrDefault();
            i.InspectionCompanyConfig = App.myGlobals.inspectionCompanyConfigList.Where(x => x.InspectionCompanyConfigId == i.InspectionCompanyConfigId).FirstOrDefault();
            if (i.InspectionCompanyConfig == null)
            {
                i.InspectionCompanyConfig = App.WCFClient.getInspectionCompanyConfig(i.InspectionCompanyConfigId, App.myGlobals.session.ActiveSessionId);
            }
            // Whichever source supplied the company config, its InspectionCompany is overwritten
            // with the current company's.
            if (i.InspectionCompanyConfig != null)
            {
                i.InspectionCompanyConfig.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;
            }
            i.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == i.ServicePointId).FirstOrDefault();

            // Factor rows come from the service only when none are attached. Afterwards every row,
            // old or new, has its Factor re-resolved from factorList.
            if (i.InspectionFactorDatas.Count() == 0)
            {
                List<InspectionFactorData> factorData = App.WCFClient.GetInspectionFactorData(i.InspectionId, App.myGlobals.session.ActiveSessionId);
                foreach (InspectionFactorData x in factorData)
                {
                    i.InspectionFactorDatas.Add(x);
                }

            }
            foreach (InspectionFactorData x in i.InspectionFactorDatas)
            {
                x.Factor = App.myGlobals.factorList.Where(y => y.FactorId == x.FactorId).FirstOrDefault();
            }
            if (i.Invoices.Count == 0)
            {
                List<Invoice> invoices = App.WCFClient.GetInvoicesByInspection(i.InspectionId, App.myGlobals.session.ActiveSessionId);
                foreach (Invoice x in invoices)
                {
                    // Invoices returned without line items are filled by fetching the full
                    // invoice; all items are attached, and those lacking a FeeDefinition get the
                    // fee looked up in the cache.
                    if (x.InvoiceLineItems.Count <= 0)
                    {
                        Invoice iInvoice = App.WCFClient.GetInvoice(x.InvoiceId, App.myGlobals.session.ActiveSessionId);
                        if (iInvoice != null)
                        {
                            foreach (var lineItem in iInvoice.InvoiceLineItems.ToList())
                            {
                                if (lineItem.FeeDefinition == null)
                                {
                                    lineItem.FeeDefinition = App.myGlobals.feeList.Where(y => y.FeeDefinitionId == lineItem.FeeDefinitionId).FirstOrDefault();
                                }
                                x.InvoiceLineItems.Add(lineItem);
                            }
                        }
                    }
                    i.Invoices.Add(x);
                }
            }

            // Special-grade remarks follow the same load-only-when-empty rule.
            if (i.InspectionRemarksSpecialGrades.Count == 0)
            {
                List<InspectionRemarksSpecialGrades> specialGrades = App.WCFClient.GetInspectionRemarksSpecialGrades(i.InspectionId, App.myGlobals.session.ActiveSessionId);
                foreach (InspectionRemarksSpecialGrades x in specialGrades)
                {
                    i.InspectionRemarksSpecialGrades.Add(x);
                }
            }
        }
        /// <summary>
        /// AttachObjects runs outside the try block below, so a service failure there propagates
        /// out of the constructor instead of reaching the message box.
        /// </summary>
        public PrintCertificates(POCO_Entities.Inspection cert, MainWindow main_window)
        {
            mainWindow = main_window;
            myInspect = cert;
            AttachObjects(cert);

            // PrintedAt is overwritten only when the user has a non-blank office location;
            // otherwise the inspection keeps its existing value.
            if (!string.IsNullOrWhiteSpace(App.myGlobals.currentUser.OfficeLocation))
            {
                myInspect.PrintedAt = App.myGlobals.currentUser.OfficeLocation;
            }

            InitializeComponent();
            // Templates and images are read from folders under the application base directory.
            // Output goes to a certs folder under the user's Personal (Documents) folder.
            PDFCreation.PDFCreator pdfCreator = new PDFCreation.PDFCreator(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, @".\Templates\"), System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, @".\images\"), System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\certs\\");
            try
            {

                pdfCreator.Create(myInspect, App.myGlobals.logger);
                PDFFile file = PDFFile.Open(pdfCreator.filename);
                file.SerialNumber = "PDFRENDER4NET-SERIAL-NUMBER";

                var fileNames = new List<string>();
                // Each page is rendered at 96 DPI and saved as a PNG. A copy is re-encoded as JPEG
                // into memory, and a BitmapImage built over those bytes becomes pdfImage's source.
                for (int i = 0; i < file.PageCount; i++)
                {
                    System.Drawing.Bitmap bitmap = file.GetPageImage(i, 96);
                    // The name is stamped to hundredths of a second and recorded so the cleanup
                    // below can delete it.
                    string FileName = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\certs\\" + "certImage" + DateTime.Now.ToString("yyyyMMddHHmmssff");
                    fileNames.Add(FileName);
                    bitmap.Save(FileName, System.Drawing.Imaging.ImageFormat.Png);

                    System.Drawing.Bitmap tempbmp = new System.Drawing.Bitmap(bitmap);
                    System.IO.MemoryStream ms = new System.IO.MemoryStream();
                    tempbmp.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg);

                    BitmapImage image = new BitmapImage();
                    image.BeginInit();
                    image.StreamSource = new System.IO.MemoryStream(ms.ToArray());
                    image.EndInit();
                    pdfImage.Source = image;
                }

                // The PDF is released before its file is deleted. Delete failures for the PDF and
                // each page image are caught and discarded, so cleanup never raises.
                file.Dispose();
                try
                {
                    File.Delete(pdfCreator.filename);
                }
                catch (Exception ee) { ee.ToString(); }

                foreach (string fn in fileNames)
                {
                    try
                    {
                        File.Delete(fn);
                    }
                    catch (Exception ee) { ee.ToString(); }
                }
            }
            catch (Exception ex)
            {
                // Any failure in creating, opening or rendering the PDF is reported only as its
                // message text.
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Opens data entry in "correct" mode. A SelectedCertificate containing "Weight" or
        /// "Stowage" routes to WeightCertificate, and anything else to Certificate. The check is
        /// case-sensitive, so "weight" in lower case would go to Certificate. The data-entry tab is
        /// then selected and its panel disabled.
        /// </summary>
        private void CorrectBtn_Click(object sender, RoutedEventArgs e)
        {
            if (myInspect.CertificateTypeServiceType.SelectedCertificate.Contains("Weight") || myInspect.CertificateTypeServiceType.SelectedCertificate.Contains("Stowage"))
            {
                mainWindow.ContentFrame.Navigate(new WeightCertificate(myInspect, "correct", mainWindow));
            }
            else
            {
                mainWindow.ContentFrame.Navigate(new Certificate(myInspect, "correct", mainWindow));
            }
            mainWindow.dataEntry.IsSelected = true;
            mainWindow.DataEntryPanel.IsEnabled = false;
        }
        /// <summary>
        /// Same routing and tab handling as the correct button, in "reinspect" mode.
        /// </summary>
        private void ReInspectBtn_Click(object sender, RoutedEventArgs e)
        {
            if (myInspect.CertificateTypeServiceType.SelectedCertificate.Contains("Weight") || myInspect.CertificateTypeServiceType.SelectedCertificate.Contains("Stowage"))
            {
                mainWindow.ContentFrame.Navigate(new WeightCertificate(myInspect, "reinspect", mainWindow));
            }
            else
            {
                mainWindow.ContentFrame.Navigate(new Certificate(myInspect, "reinspect", mainWindow));
            }
            mainWindow.dataEntry.IsSelected = true;
            mainWindow.DataEntryPanel.IsEnabled = false;
        }
        /// <summary>
        /// Clears the proofed flag and the result-sent log and id, then constructs
        /// SaveInspectionClass without keeping the instance. It then opens the certificate in
        /// "view" mode and selects the proofing tab rather than data entry.
        /// </summary>
        private void ProofBtn_Click(object sender, RoutedEventArgs e)
        {
            myInspect.BoolProofed = false;
            myInspect.ResultSentLog = null;
            myInspect.ResultSentLogId = null;
            new SaveInspectionClass(myInspect);
            if (myInspect.CertificateTypeServiceType.SelectedCertificate.Contains("Weight") || myInspect.CertificateTypeServiceType.SelectedCertificate.Contains("Stowage"))
            {
                mainWindow.ContentFrame.Navigate(new WeightCertificate(myInspect, "view", mainWindow));
            }
            else
            {
                mainWindow.ContentFrame.Navigate(new Certificate(myInspect, "view", mainWindow));
            }
            mainWindow.proofingBar.IsSelected = true;
        }
        /// <summary>
        /// The unload, load and size-change handlers have empty bodies.
        /// </summary>
        private void Page_Unloaded(object sender, RoutedEventArgs e)
        {
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
        }
        private void Page_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }
    }
}
