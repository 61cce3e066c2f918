/*
 * Marks the checked leaf inspections of the proofing or printing tree as proofed or printed and
 * queues their ids for a status update. When printing, it also attaches reference data to each
 * printed inspection and sends it either into email groups or to the print queue. Process_Click
 * reads the tree picked by the outlook bar and edits the shared App.myGlobals.inspectionList. It
 * hands its results to the uploadData and printData queues instead of sending them itself. The
 * email grouping relies on sorting by consignee and then customer, so that each id forms one run.
 * ToPrettyFormat renders the timings written to the log, and radWindowPrint shows a notice that
 * printing has started.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using POCO_Entities;
using BRIROTOR.ContentPages;
using System.Diagnostics;
using Telerik.Windows.Controls;

namespace BRIROTOR
{
    public partial class MainWindow : Window
    {
        private void Process_Click(System.Object sender, System.Windows.RoutedEventArgs e)
        {
            isProcessing = true;

            // Both durations logged at the end are measured from this one timestamp, so they
            // include the tree refresh as well as the processing.
            DateTime start = DateTime.Now;
            App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: start " + start);

            // set mouse cursor to a waiting or busy cursor meaning grading settings check
            this.Cursor = Cursors.Wait;

            // create and show Grading Setting Progress Bar Indicator
            progress = new radProgress("Processing Data...", string.Empty);
            // Owning the progress window by this window lets CenterOwner place it over the main
            // window.
            progress.Owner = this;
            progress.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            progress.Show();
            progress.Activate();
            

            // The selected pane picks the tree: "proofingBar" uses proofedRadTree and any other
            // pane uses printedRadTree. The print steps below test for "printingBar" separately,
            // so a pane that is neither is read from the printed tree but its items are only
            // marked proofed.
            RadOutlookBarItem selectedItem = radOutlookBar1.SelectedItem as RadOutlookBarItem;
            
            if (selectedItem.Name == "proofingBar")
            {                
                currentTree = proofedRadTree;                
            }
            else
            {                
                currentTree = printedRadTree;
            }

            
            App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: Process " + currentTree.CheckedItems.Count + " items [" + selectedItem.Name + "]");            
            // inspections collects only the items to print, while inspectionIds collects every
            // processed id. isToBePrinted starts false and becomes true once any item takes the
            // print branch.
            List<Inspection> inspections = new List<Inspection>();
            List<long> inspectionIds = new List<long>();
            isToBePrinted = false;
            foreach (object item in currentTree.CheckedItems)
            {
                
                RadTreeViewItem treeViewItem = currentTree.ContainerFromItemRecursive(item);//this is the tree node selected/checked
                
                //checked items will only be leaf items or tree node items with no children
                if ((treeViewItem != null) &&  (treeViewItem.IsRootItem == false))
                {
                    if (treeViewItem.Items.Count == 0)
                    {
                        
                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: apply new values to inspection");   
                        string owner = treeViewItem.FullPath.ToString();                    
                        // The owner (customer node) is the first segment of the tree path, before the
                        // first backslash; a path with no backslash makes IndexOf return -1 and
                        // Substring throw.
                        owner = owner.Substring(0, owner.IndexOf("\\"));
                        
                        //parse the id from the name of the object
                        var pattern = @"(\d+)$";
                        // The id is the run of digits at the end of the node name, so a node named
                        // "insp_1234" gives "1234" and then 1234.
                        var match = System.Text.RegularExpressions.Regex.Match(treeViewItem.Name, pattern);
                        long inspection_id = System.Convert.ToInt64(match.Value); //inspection_id is retrieved from tree name

                        Inspection inspection = App.myGlobals.inspectionList.Where(i => i.InspectionId == inspection_id).FirstOrDefault();//this is the order document opened
                        inspectionIds.Add(inspection.InspectionId);

                        //get the index of the listed inspection that is open
                        int listIndex = App.myGlobals.inspectionList.FindIndex(i => i.InspectionId == inspection_id);                                                                                                                                                

                     
                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: inspection id: " + inspection.InspectionId);

                        // Both panes set BoolProofed. Only the printing pane also sets
                        // BoolPrinted, stamps the certificate date with the current time and keeps
                        // the item for email or print.
                        inspection.BoolProofed = true;
                        if (selectedItem.Name == "printingBar") //print inspection cert
                        {                        
                            progress.UpdateProgressMessage("Processing Data...", "Printing Will Begin Shortly");
                            isToBePrinted = true;
                            inspection.BoolPrinted = true;
                            inspection.DateOfCertificate = DateTime.Now;   
                            inspections.Add(inspection);
                        }
                        
                        // The inspection is stored back into its slot before any removal, so the
                        // list holds the updated object up to that point.
                        App.myGlobals.inspectionList[listIndex] = inspection;

                        if (selectedItem.Name == "printingBar") //remove the printing item from the tree and the list
                        {                                                        
                            // Printed inspections are taken out of the shared list once they are
                            // updated. Proofed ones stay in it.
                            App.myGlobals.inspectionList.Remove(inspection);
                        }
                        

                    } //end if node has no children
                } //end if not root item
            } //end foreach checked item

            App.myGlobals.logger.LogStatus("inspections being printed: " + inspections.Count() + 
                                            " inspections being updated: " + inspectionIds.Count());
            
            //queue the inspection ids for the printed or proofed update.
            if (isToBePrinted) {
                DateTime startqueue = DateTime.Now;
                App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: queue items to be printed");
                // The whole id list goes to exactly one queue: the printed update if any item was
                // printed, otherwise the proofed update. With nothing checked on the printing
                // pane, isToBePrinted stays false and the empty list goes to the proofed queue.
                // The logged time covers only the enqueue.
                uploadData.updatePrintedListQueue.Enqueue(inspectionIds);
                DateTime finishqueue = DateTime.Now;
                App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: queue complete, time: " + ToPrettyFormat(finishqueue - startqueue));
            }
            else {
                DateTime startWCFCall = DateTime.Now;
                App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: send to wcf to update items to be proofed");               
                uploadData.updateProofedListQueue.Enqueue(inspectionIds);
                DateTime finishWCFCall = DateTime.Now;
                App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: update complete, time: " + ToPrettyFormat(finishWCFCall - startWCFCall));            
            }


            int consigneeEnqueueCount = 0, customerEnqueueCount = 0;
            //Email and Print.
            if (inspections.Count > 0) {

                // These hold the id of the previous email group. A different id starts a new
                // dictionary entry and a repeated id appends to the existing one.
                int lastconsigneeId = 0, lastcustomerId = 0;

                // The outer dictionary always has the two keys "consignee" and "customer". Each
                // maps a consignee id or a customer id to the inspection ids that are emailed to
                // it.
                Dictionary<string, Dictionary<int, List<int>>> certificateEmails = new Dictionary<string, Dictionary<int, List<int>>>();//{'consignee':{consignee_1_id:[insp_1_id,insp_2_id,insp_3_id,insp_4_id],consignee_2_id:[insp_5_id,insp_6_id,insp_7_id,insp_8_id],}},'customer':{customer_id:[insp_1_id,insp_2_id,insp_3_id,insp_4_id],customer_id:[insp_5_id,insp_6_id,insp_7_id,insp_8_id],}}
                certificateEmails.Add("consignee", new Dictionary<int, List<int>>());
                certificateEmails.Add("customer", new Dictionary<int, List<int>>());

                // ConsigneeId is nullable, and nulls sort first, so the customer-routed items come
                // first in customer id order. Sorting keeps equal ids next to each other, which
                // the last-id grouping needs. For example, consignees [5,7,5] sort to [5,5,7] and
                // give {5:[a,b],7:[c]}. Unsorted, the second 5 would differ from the last id 7 and
                // call Add on a key that already exists.
                foreach (Inspection i in inspections.OrderBy(x => x.ConsigneeId).ThenBy(x => x.CustomerConfig.CustomerId))
                {
                    try
                    {
                        // Each reference object is re-attached from the cached global lists by its
                        // id. FirstOrDefault leaves null when the id is not cached.
                        i.ACCAbbreviation = (from x in App.myGlobals.accAbbreviationList where x.ACCAbbreviationId == i.ACCAbbreviationId select x).FirstOrDefault<ACCAbbreviation>();
                        // On a cache miss the config is fetched from the service, and then the
                        // non-obsolete cached config with the same customer id is used instead.
                        // The attached config can therefore carry a different CustomerConfigId
                        // than i.CustomerConfigId.
                        i.CustomerConfig = (from x in App.myGlobals.customerList where x.CustomerConfigId == i.CustomerConfigId select x).FirstOrDefault<CustomerConfig>();
                        if (i.CustomerConfig == null)
                        {
                            //not set then reload and set
                            CustomerConfig tempConfig = App.WCFClient.getCustomerConfig(i.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                            if(tempConfig != null) {
                                i.CustomerConfig = (from x in App.myGlobals.customerList where x.CustomerId == tempConfig.CustomerId && x.BoolObsolete == false select x).FirstOrDefault<CustomerConfig>();
                            }
                        }

                        // The customer is fetched only when a config was found without one. The
                        // routing below needs its CertificateEmail.
                        if ((i.CustomerConfig != null) && i.CustomerConfig.Customer == null)
                        {
                            i.CustomerConfig.Customer = App.WCFClient.getCustomer(i.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                        }
                        // The location config goes through the same cache lookup, service fallback
                        // and customer fetch as CustomerConfig above.
                        i.CustomerConfigLocation = (from x in App.myGlobals.customerList where x.CustomerConfigId == i.CustomerConfigLocationId select x).FirstOrDefault<CustomerConfig>();
                        if (i.CustomerConfigLocation == null)
                        {
                            //not set then reload and set
                            CustomerConfig tempConfigLocation = App.WCFClient.getCustomerConfig(i.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);
                            if(tempConfigLocation != null) {
                                i.CustomerConfigLocation = (from x in App.myGlobals.customerList where x.CustomerId == tempConfigLocation.CustomerId && x.BoolObsolete == false select x).FirstOrDefault<CustomerConfig>();
                            }
                        }
                        if ((i.CustomerConfigLocation != null) && i.CustomerConfigLocation.Customer == null)
                        {
                            i.CustomerConfigLocation.Customer = App.WCFClient.getCustomer(i.CustomerConfigLocation.CustomerId, App.myGlobals.session.ActiveSessionId);
                        }

                        i.CompanyCarrierSampleMethod = (from x in App.myGlobals.companyCarrierSampleMethodList where x.CompanyCarrierSampleMethodId == i.CompanyCarrierSampleMethodId select x).FirstOrDefault<CompanyCarrierSampleMethod>();
                        i.CertificateTypeServiceType = (from x in App.myGlobals.certificateTypeList where x.CertificateTypeServiceTypeId == i.CertificateTypeServiceTypeId select x).FirstOrDefault<CertificateTypeServiceType>();
                        i.InspectionType = (from x in App.myGlobals.inspectionTypeList where x.InspectionTypeId == i.InspectionTypeId select x).FirstOrDefault<InspectionType>();
                        i.Consignee = (from x in App.myGlobals.consigneeList where x.ConsigneeId == i.ConsigneeId select x).FirstOrDefault<Consignee>();
                        i.Inspector = (from x in App.myGlobals.inspectorList where x.InspectorId == i.InspectorId select x).FirstOrDefault<Inspector>();
                        // The company config comes from the cache or, failing that, from the
                        // service. Whenever it is found, its InspectionCompany is replaced by the
                        // current company config's company.
                        i.InspectionCompanyConfig = (from x in App.myGlobals.inspectionCompanyConfigList where x.InspectionCompanyConfigId == i.InspectionCompanyConfigId select x).FirstOrDefault<InspectionCompanyConfig>();
                        if (i.InspectionCompanyConfig == null)
                        {
                            //retrieve from database
                            i.InspectionCompanyConfig = App.WCFClient.getInspectionCompanyConfig(i.InspectionCompanyConfigId, App.myGlobals.session.ActiveSessionId);
                        }
                        if (i.InspectionCompanyConfig != null)
                        {
                            //set reference value
                            i.InspectionCompanyConfig.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;
                        }
                        i.ServicePoint = (from x in App.myGlobals.servicePointList where x.ServicePointId == i.ServicePointId select x).FirstOrDefault<ServicePoint>();

                        // Factor data and remarks are fetched only when their collection is empty,
                        // so collections that are already loaded don't get duplicate rows from
                        // Add.
                        if (i.InspectionFactorDatas.Count() == 0)
                        {

                            //load objects
                            List<InspectionFactorData> dataList = App.WCFClient.GetInspectionFactorData(i.InspectionId, App.myGlobals.session.ActiveSessionId);
                            foreach (InspectionFactorData ifd in dataList)
                            {
                                i.InspectionFactorDatas.Add(ifd);
                            }
                        }
                        // Every factor data row gets its Factor re-attached from the cache,
                        // whether it was loaded just now or earlier.
                        foreach (InspectionFactorData data in i.InspectionFactorDatas)
                        {
                            data.Factor = (from x in App.myGlobals.factorList where x.FactorId == data.FactorId select x).FirstOrDefault<Factor>();
                        }

                        if (i.InspectionRemarksSpecialGrades.Count == 0)
                        {
                            List<InspectionRemarksSpecialGrades> remarksList = App.WCFClient.GetInspectionRemarksSpecialGrades(i.InspectionId, App.myGlobals.session.ActiveSessionId);
                            foreach (InspectionRemarksSpecialGrades remark in remarksList)
                            {
                                i.InspectionRemarksSpecialGrades.Add(remark);
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        // A failure is only logged, and the item still goes through the grouping
                        // with whatever was attached before the exception. For example, a
                        // Consignee left null sends a consignee item down the print path.
                        App.myGlobals.logger.LogCritical("ERROR IN ATTACH OBJECTS PRINTING: " + ex.ToString());
                    }


                    #region email grouping
                    //--------add information to dictionary for email
                    if (i.ConsigneeId != null)
                    {
                        // A consignee without a certificate email, or one that could not be loaded,
                        // is printed on paper, and only when the physical print box is checked;
                        // otherwise it is neither emailed nor printed.
                        if (i.Consignee == null || string.IsNullOrWhiteSpace(i.Consignee.CertEmail)) {
                            //consignee print
                            if(this.PhysicallyPrintCheckBox.IsChecked.Value) {
                                printData.printQueue.Enqueue(i);
                            }
                        }
                        else {
                            //email consignee
                            if (i.ConsigneeId != lastconsigneeId)
                            {
                                List<int> items = new List<int>();
                                items.Add(i.InspectionId);
                                certificateEmails["consignee"].Add((int)i.ConsigneeId, items);
                                lastconsigneeId = (int)i.ConsigneeId;
                            }
                            else
                            {
                                certificateEmails["consignee"][(int)i.ConsigneeId].Add(i.InspectionId);
                            }
                            consigneeEnqueueCount++;
                        }
                    }
                    else
                    {
                        // Items with no consignee are routed by the customer's certificate email;
                        // if the customer config or customer could not be loaded, the item takes the print path.
                        if (i.CustomerConfig != null && i.CustomerConfig.Customer != null && !string.IsNullOrWhiteSpace(i.CustomerConfig.Customer.CertificateEmail))
                        {
                            //email customer
                            if (i.CustomerConfig.CustomerId != lastcustomerId)
                            {
                                // This is the same run handling keyed by customer id. Sorting
                                // within the null-consignee block keeps each customer's items
                                // together.
                                List<int> items = new List<int>();
                                items.Add(i.InspectionId);
                                certificateEmails["customer"].Add(i.CustomerConfig.CustomerId, items);
                                lastcustomerId = i.CustomerConfig.CustomerId;
                            }
                            else
                            {
                                certificateEmails["customer"][i.CustomerConfig.CustomerId].Add(i.InspectionId);
                            }
                            customerEnqueueCount++;
                        }
                        else
                        {
                            //customer print
                            if (this.PhysicallyPrintCheckBox.IsChecked.Value)
                            {
                                printData.printQueue.Enqueue(i);
                            }
                        }
                    }                    
                    #endregion //email grouping

                }


                App.myGlobals.logger.LogStatus("Consignee enqueued: " + consigneeEnqueueCount + " Customer enqueued: " + customerEnqueueCount);
                // The dictionary is enqueued once for the whole batch, even when both inner
                // dictionaries are empty because every item took the print path or was skipped.
                uploadData.notificationQueue.Enqueue(certificateEmails);



            }


            DateTime processedTime = DateTime.Now;
            App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: finished, call refresh " + processedTime + " time to finish: " + ToPrettyFormat(processedTime - start));
            ProoforPrint_GotFocus(sender, e);
            
            this.Cursor = Cursors.Arrow;
            DateTime refreshtime = DateTime.Now;
            App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: completed " + refreshtime + " time to complete: " + ToPrettyFormat(refreshtime - start));
            // Both flags are cleared at the end, so isToBePrinted holds its value only while this
            // handler runs.
            isProcessing = false;
            isToBePrinted = false;
        }


        /// <summary>
        /// Builds the duration text from the TimeSpan's days, hours, minutes, seconds and
        /// milliseconds, using only the parts that are positive.
        /// </summary>
        public string ToPrettyFormat(TimeSpan span)
        {

            // Zero gives "0 minutes". A span that is negative, or positive but under one
            // millisecond, has no positive part and returns an empty string.
            if (span == TimeSpan.Zero) return "0 minutes";
            

            // Each part is appended with a trailing space, and an "s" is added when the value is
            // over 1. For example, 1 min 5.020 s gives "1 minute 5 seconds 20 milliseconds " with
            // the trailing space kept.
            var sb = new StringBuilder();
            if (span.Days > 0)
                sb.AppendFormat("{0} day{1} ", span.Days, span.Days > 1 ? "s" : String.Empty);
            if (span.Hours > 0)
                sb.AppendFormat("{0} hour{1} ", span.Hours, span.Hours > 1 ? "s" : String.Empty);
            if (span.Minutes > 0)
                sb.AppendFormat("{0} minute{1} ", span.Minutes, span.Minutes > 1 ? "s" : String.Empty);
            if (span.Seconds > 0)
                sb.AppendFormat("{0} second{1} ", span.Seconds, span.Seconds > 1 ? "s" : String.Empty);
            if (span.Milliseconds > 0)
                sb.AppendFormat("{0} millisecond{1} ", span.Milliseconds, span.Milliseconds > 1 ? "s" : String.Empty);
            
            return sb.ToString();
        }


        /// <summary>
        /// Shows a Telerik alert owned by the main window and centred on it. Closing the alert
        /// calls OnConfirmCloseRadPrint.
        /// </summary>
        private void radWindowPrint(object sender, RoutedEventArgs e)
        {


            DialogParameters param = new DialogParameters();
            param.Header = "Notification - Printing started";
            param.Closed += new EventHandler<WindowClosedEventArgs>(OnConfirmCloseRadPrint);
            param.Owner = App.myGlobals.BRIROTORMainWindow;
            param.DialogStartupLocation = WindowStartupLocation.CenterOwner;
            param.Content = "Printing Started.\r\nDocument(s) will be sent to the print queue every 60 seconds.\r\n" + "\nClick ok to continue.";
            param.OkButtonContent = "Ok";
            param.Theme = new Windows7Theme();
            // Alert shows the dialog from the parameters built above, with an OK button labelled
            // "Ok".
            RadWindow.Alert(param);
           
        }


    }
}
