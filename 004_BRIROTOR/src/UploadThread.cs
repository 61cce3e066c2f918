/*
 * Drains the work queues held in an UploadThreadData on a background loop and sends their contents
 * to the WCF service. The work covers status changes for lists of inspection ids, certificate
 * notifications, and whole inspections with their factor data, remarks and invoices.
 * UploadThreadMain runs these in a fixed order each pass, calling UpdateProofedInspections,
 * UpdatePrintedInspections, SaveData and, only when the save queue is empty, TryToSaveErrorData.
 * Those four methods set tryingToSave while they work, and most failures put the item back on a
 * queue for a later try. Saved inspections are written into App.myGlobals.inspectionList, and
 * progress text is posted to the MainWindow through its Dispatcher.
 */
using FeeCalculation;
using POCO_Entities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace BRIROTOR
{
    public class UploadThread
    {
        /// <summary>
        /// Holds every queue and flag this class reads and writes; isError and tryingToSave are set
        /// here, and savedInspectionCount is incremented once per inspection whose own save
        /// succeeded.
        /// </summary>
        public UploadThreadData uploadData;
        /// <summary>
        /// Receives status text; every call to it goes through its Dispatcher with BeginInvoke,
        /// which queues the update on the window's thread and returns without waiting.
        /// </summary>
        public MainWindow mw;

        /// <summary>
        /// Only stores the two references; no work starts until UploadThreadMain is called.
        /// </summary>
        public UploadThread(UploadThreadData data, MainWindow mainWindow)
        {
            uploadData = data;
            mw = mainWindow;
        }

        /// <summary>
        /// isUploadThreadAlive is checked only after a whole pass, so at least one pass always
        /// runs. Within a pass the order is fixed: proofed status, then printed status, then
        /// notifications, then saves. Error retries and the two-second sleep happen only on a pass
        /// that finds the save queue empty, so while inspections keep arriving for saving, neither
        /// of them runs.
        /// </summary>
        public void UploadThreadMain()
        {
            do
            {
                //Update Statuses First

                //Update Status of all unimported inspections to Proofed
                if (uploadData.updateProofedListQueue.Count > 0)//Update Status of Inspection
                {
                    // The inner loop exits only when the queue is empty, so a list re-queued by a
                    // failed call is sent again at once, within this same pass.
                    do
                    {
                        // Try to save data
                        // if save fails, the ids are queued again
                        UpdateProofedInspections();
                    } while (uploadData.updateProofedListQueue.Count > 0);
                }

                //Update Status of unimported unofs to printed
                if (uploadData.updatePrintedListQueue.Count > 0)//Update Status of Inspection
                {
                    // Same pattern as the proofed queue; each list is sent together with the
                    // current user's office location.
                    do
                    {
                        // Try to save data
                        // if save fails, the ids are queued again
                        UpdatePrintedInspections();
                    } while (uploadData.updatePrintedListQueue.Count > 0);
                }

                if (uploadData.notificationQueue.Count > 0)//Send an Inspection Notification
                {
                    // Each dictionary is sent as its own service call, in queue order.
                    do
                    {
                        Dictionary<string,Dictionary<int, List<int>>> notification;
                        notification = uploadData.notificationQueue.Dequeue();
                        // A failed CreateCertificateNotification is logged and the dictionary is
                        // queued again for a later pass.
                        try
                        {
                            App.WCFClient.CreateCertificateNotification(notification, App.myGlobals.session.ActiveSessionId);
                        }
                        catch (Exception e)
                        {
                            App.myGlobals.logger.LogError("Error while sending certificate notification: \r\n" + e.ToString());
                            uploadData.notificationQueue.Enqueue(notification);//If error - save the data for later
                            // Breaking out leaves the rest of the queue, now ending with this
                            // dictionary, for the next pass after the saves. Without the break,
                            // the same failing call would repeat at once.
                            break;
                        }
                    } while (uploadData.notificationQueue.Count > 0);
                }

                //Save

                if (uploadData.saveQueue.Count > 0)//Save if there is something to save
                {
                    do
                    {
                        // isError still holds the result of the previous save attempt, so
                        // "Saving..." is not posted while the last attempt failed.
                        if (!uploadData.isError)
                            mw.Dispatcher.BeginInvoke((Action)(() => { mw.UpdateUploadStatus("Saving..."); }));
                        SaveData();
                        // An inspection for which SaveInspectionClass gave no result goes back on
                        // saveQueue, so this loop keeps retrying it and posts the connection
                        // message each time. An inspection that threw moves to errorQueue and
                        // leaves this loop.
                        if (!uploadData.isError)
                            mw.Dispatcher.BeginInvoke((Action)(() => { mw.UpdateUploadStatus("Saving..."); }));
                        else
                            mw.Dispatcher.BeginInvoke((Action)(() => { mw.UpdateUploadStatus("Unable to Save Data, Check Internet Connection.."); }));

                    } while (uploadData.saveQueue.Count > 0);
                }
                else // If no Save data in queue inform User
                {
                    // Idle is posted before any retry of errored inspections; the retry may then
                    // replace it with its own status text.
                    mw.Dispatcher.BeginInvoke((Action)(() => { mw.UpdateUploadStatus("Idle"); }));
                    if (uploadData.errorQueue.Count() > 0)//If there is an error on the last save try save again
                    {
                        TryToSaveErrorData();
                    }
                    Thread.Sleep(2000);//Wait a while, nothing to do!
                }
            } while (uploadData.isUploadThreadAlive);//While the upload thread is still alive
        }

        /// <summary>
        /// Takes the next inspection from saveQueue and saves it through SaveInspectionClass. It
        /// then sends the factor data, special remarks and invoices one call at a time and records
        /// the inspection in App.myGlobals.inspectionList. Only a failure of the inspection save
        /// itself sets isError; failures in the later calls are mostly logged and skipped, so the
        /// remaining calls still run. The caller checks that saveQueue has items before calling.
        /// </summary>
        public void SaveData()
        {
            // isNew is fixed before the save assigns an id. An inspection arriving with
            // InspectionId 0 counts as new, and that is what allows a calculated invoice later
            // when it already has invoices.
            bool isNew = false;
            // Reset on each call; UploadThreadMain reads isError after this returns to choose the
            // status text.
            uploadData.isError = false;
            uploadData.tryingToSave = true;
            POCO_Entities.Inspection inspection = uploadData.saveQueue.Dequeue();

            #region Saving Inspection
            if (inspection.IsImported == null)
                inspection.IsImported = false;//Make sure no blanks
            if (inspection.InspectionId == 0)
                isNew = true;
            try
            {
                SaveInspectionClass save = new SaveInspectionClass(inspection);
                // A null result puts the inspection at the back of saveQueue rather than
                // errorQueue. Otherwise the returned id is copied back, and every later call in
                // this method relies on inspection.InspectionId.
                if (save.Inspection == null)
                {
                    uploadData.saveQueue.Enqueue(inspection);
                    uploadData.isError = true;
                }
                else
                    inspection.InspectionId = save.Inspection.InspectionId;

            }
            catch(Exception e)
            {
                // An exception routes the inspection to errorQueue instead. Only
                // TryToSaveErrorData picks it up from there, on a pass that finds the save queue
                // empty.
                uploadData.errorQueue.Enqueue(inspection);
                uploadData.isError = true;
                mw.Dispatcher.BeginInvoke((Action)(() => { mw.UpdateUploadStatus("Error Saving");}));
                App.myGlobals.logger.LogError("Error while saving inspection with pan ticket number: " + inspection.PanTicketNumber + "\r\n" + e.ToString());
            }
            #endregion

            // Everything below runs only when the inspection itself was saved, since each later
            // call needs its InspectionId.
            if (!uploadData.isError)
            { 
                #region Factor Data Saving
                List<InspectionFactorData> factorDatas = inspection.InspectionFactorDatas.ToList(); //Make a copy of InspectionFactorDatas so the the collection isn't modified while foreach is looping
                foreach (InspectionFactorData factorData in factorDatas)
                {
                    factorData.InspectionId = inspection.InspectionId;
                    // The Inspection and Factor references are cleared before each service call
                    // and restored after it, so the factor data is sent without its linked
                    // objects.
                    factorData.Inspection = null;
                    factorData.Factor = null;
                    if (factorData.InspectionId != inspection.InspectionId)
                        factorData.InsepectionFactorDataId = 0;
                    factorData.InspectionId = inspection.InspectionId;
                    try
                    {
                        // A failed save is logged and the loop moves on; the inspection is not
                        // re-queued and isError stays false.
                        factorData.InsepectionFactorDataId = App.WCFClient.saveInspectionFactorData(factorData, App.myGlobals.session.ActiveSessionId);
                    }
                    catch (Exception ex)
                    {
                        App.myGlobals.logger.LogStatus("ERROR!!!!! \r\n" + ex.ToString());
                    }
                    factorData.Inspection = inspection;
                    // Factor is looked up again from the cached factorList by FactorId.
                    // SingleOrDefault gives null when no factor matches and throws when more than
                    // one does.
                    factorData.Factor = App.myGlobals.factorList.Where(x => x.FactorId == factorData.FactorId).SingleOrDefault();
                }
                #endregion

                #region Special Remarks

                // delete existing special remarks
                try
                {
                    // All remarks for the inspection are deleted on the service first, so the
                    // inserts below replace them rather than add to them. A failed delete is
                    // logged and the inserts still run.
                    App.WCFClient.deleteInspectionRemarks(inspection.InspectionId, App.myGlobals.session.ActiveSessionId);
                }
                catch (Exception e)
                {
                    App.myGlobals.logger.LogCritical("UT - Error deleting remarks: " + e.ToString());
                }
                List<InspectionRemarksSpecialGrades> specialRemarks = inspection.InspectionRemarksSpecialGrades.ToList(); //Make a copy of InspectionRemarksSpecialGrades so the the collection isn't modified while foreach is looping
                // Inserts happen only when NetWeight is null; the delete above runs either way.
                if (inspection.NetWeight == null)
                {
                    // insert all of them
                    foreach (InspectionRemarksSpecialGrades specialRemark in specialRemarks)
                    {
                        specialRemark.Inspection = null;
                        specialRemark.InspectionId = inspection.InspectionId;
                        // Example: a remark with FactorId -1 is sent with FactorId null; any other
                        // value is sent unchanged.
                        if (specialRemark.FactorId == -1 && specialRemark.FactorId != null)
                            specialRemark.FactorId = null; // null fits the foreign key relationship
                        try
                        {
                            // The id returned by the service is stored on the remark; a failure is
                            // logged and the remark keeps its old id.
                            specialRemark.InspectionRemarksSpecialGradesId = App.WCFClient.saveInspectionRemarks(specialRemark, App.myGlobals.session.ActiveSessionId);
                        }
                        catch (Exception e)
                        {
                            App.myGlobals.logger.LogCritical("UT - Error saving remarks: " + e.ToString());
                        }
                    }
                }
                #endregion

                #region Adding to inspectionList and Saving Invoice
                // The clone is taken after all child saves, so it carries the saved InspectionId.
                // It is the object added to the list when that id is 0, and it supplies the
                // InspectionId for re-sent invoices.
                POCO_Entities.Inspection clonedInspect = inspection.Clone();

                List<int> ids = new List<int>();

                foreach (POCO_Entities.Inspection a in App.myGlobals.inspectionList)
                {
                    ids.Add(a.InspectionId);
                }

                // A nonzero id puts the saved instance itself on the list, replacing any entry
                // with the same id. An id of 0 appends the clone, so each such save adds one more
                // entry.
                if (clonedInspect.InspectionId != 0)
                {
                    // If the remarks collection is empty at this point, the items in the copy
                    // taken before the insert loop are added back to it.
                    if (inspection.InspectionRemarksSpecialGrades.Count == 0)
                    {
                        // insert new inspection remarks
                        foreach (InspectionRemarksSpecialGrades r in specialRemarks)
                        {
                            inspection.InspectionRemarksSpecialGrades.Add(r);
                        }                       
                    }

                    // Example: the list holds a different object with InspectionId 42 and this
                    // instance also has id 42. IndexOf returns -1, the id search finds the other
                    // object, and this instance takes its slot, keeping one entry per id.
                    int index = App.myGlobals.inspectionList.IndexOf(inspection);
                    if (index < 0)//New Inspection was added but does not exist on the list yet
                    {
                        //Search for it by id because the instance on the list may be a different one.
                        POCO_Entities.Inspection listedInspection = App.myGlobals.inspectionList.Where(x => x.InspectionId == inspection.InspectionId).FirstOrDefault();
                        if (listedInspection == null)
                            App.myGlobals.inspectionList.Add(inspection);
                        else
                        {
                            index = App.myGlobals.inspectionList.IndexOf(listedInspection);
                            App.myGlobals.inspectionList[index] = inspection;
                        }
                    }
                    else//Inspection was already on the list
                        App.myGlobals.inspectionList[index] = inspection;
                }
                else
                    App.myGlobals.inspectionList.Add(clonedInspect);

                // Counted even if some factor, remark or invoice calls failed, since only the
                // inspection save decides success.
                uploadData.savedInspectionCount++;
                mw.Dispatcher.BeginInvoke((Action)(() => { mw.UpdateUploadStatus("Saving..."); }));
                #endregion
                #region Invoice Assembly
                // Free inspections skip invoice work entirely. Otherwise, when the inspection
                // already carries invoices, one of the listed certificate types means they are
                // sent as they are; any other type goes through the fee calculator.
                if (!inspection.BoolFree)
                {
                    if (inspection.Invoices.Count > 0)
                    {
                        if (inspection.CertificateTypeServiceType.SelectedCertificate == "Unofficial"
                        || inspection.CertificateTypeServiceType.SelectedCertificate == "Unofficial Stowage Exam"
                        || inspection.CertificateTypeServiceType.SelectedCertificate == "Class X Weights (Official)"
                        || inspection.CertificateTypeServiceType.SelectedCertificate == "Class Y Weights (Official)"
                        || inspection.CertificateTypeServiceType.SelectedCertificate == "Stowage Exam (Official)"
                        || inspection.CertificateTypeServiceType.SelectedCertificate == "Classified Weights 1 and 2 (Unofficial)"
                        || inspection.CertificateTypeServiceType.SelectedCertificate == "Commodity Weights (AMA Official)")
                        {
                            // Existing invoices for the inspection are removed on the service
                            // before the current ones are sent, so a re-save does not leave both
                            // sets.
                            App.WCFClient.DeleteInvoiceByInspection(inspection.InspectionId, App.myGlobals.session.ActiveSessionId);
                            foreach (Invoice mvInvoice in inspection.Invoices)
                            {
                                // The clone is what gets sent; the original mvInvoice stays on the
                                // inspection and receives the new id.
                                Invoice tempInvoice = mvInvoice.Clone();

                                //saving this with 0 - the invoice from the model view should have the right temp ID provisioned. must store the ID.
                                tempInvoice.InvoiceId = 0;

                                // Line items are set aside and the clone is stripped of its
                                // references. The invoice row is then saved alone, and each item
                                // is saved after it under the returned InvoiceId.
                                List<InvoiceLineItem> lineItemList = new List<InvoiceLineItem>();
                                foreach (InvoiceLineItem il in tempInvoice.InvoiceLineItems)
                                {
                                    lineItemList.Add(il);
                                }

                                tempInvoice.InvoiceLineItems = null;
                                tempInvoice.Inspection = null;

                                tempInvoice.InspectionId = clonedInspect.InspectionId;
                                tempInvoice.ServicePoint = null;
                                tempInvoice.Customer = null;

                                //save each invoice
                                try
                                {
                                    // If saveInvoice fails, the line items of that invoice are
                                    // skipped.
                                    mvInvoice.InvoiceId = App.WCFClient.saveInvoice(tempInvoice, App.myGlobals.session.ActiveSessionId);
                                }
                                catch (Exception e)
                                {
                                    App.myGlobals.logger.LogCritical("UT - Error saving invoice: " + e.ToString());
                                    continue;
                                }
                                foreach (InvoiceLineItem tempLineItem in lineItemList)
                                {
                                    // Id 0 makes each line item a new row under the new invoice,
                                    // in line with the delete of the old invoices above.
                                    tempLineItem.InvoiceLineItemId = 0;
                                    tempLineItem.Invoice = null;
                                    tempLineItem.FeeDefinition = null;
                                    tempLineItem.InvoiceId = mvInvoice.InvoiceId;
                                    try
                                    {
                                        App.WCFClient.saveInvoiceLineItem(tempLineItem, App.myGlobals.session.ActiveSessionId);
                                    }
                                    catch (Exception e)
                                    {
                                        App.myGlobals.logger.LogCritical("UT - Error saving invoicelineitem: " + e.ToString());
                                    }
                                }
                            }
                        }
                        else//Create a basic invoice
                        {
                            // CustomerConfig is fetched when missing because the SD tax branch and
                            // the company id 7 branch below need it; if the fetch fails, both of
                            // those branches are skipped.
                            if (inspection.CustomerConfig == null)
                            {
                                try
                                {
                                    CustomerConfig tmp = App.WCFClient.getCustomerConfig(inspection.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                                    inspection.CustomerConfig = tmp;
                                }
                                catch (Exception e)
                                {
                                    App.myGlobals.logger.LogCritical("UT - Error saving customer: " + e.ToString());
                                }
                            }

                            // determines the rule by whether or not the inspection is a new commodity inspection that should not have an invoice.
                            bool updateFeeCalc = true;
                            // Example: an existing inspection (isNew false) keeps updateFeeCalc
                            // false, so its invoices are re-sent as they are. Only a new,
                            // non-imported inspection of a type not listed here gets a calculated
                            // invoice.
                            if (inspection.CertificateTypeServiceType.SelectedCertificate == "Submitted Commodity (AMA)"
                                || inspection.CertificateTypeServiceType.SelectedCertificate == "Official Commodity (AMA)"
                                || inspection.IsImported == true
                                || inspection.CertificateTypeServiceType.SelectedCertificate == "Official Commodity (AMA) Sample Only")
                                updateFeeCalc = false;
                            if (!isNew)
                                updateFeeCalc = false;
                            if (inspection.IsImported != true)//If Ticket was imported, no fees
                            {
                                FeeCalculator runFeeCalc;
                                // The tax list depends on the branch: an IA company with a service
                                // point uses the service point's SalesTax, an SD company uses its
                                // customer's Password value, company id 7 with an IA customer uses
                                // SalesTax, and any other case gets an empty list. Branches are
                                // tried in order, so an IA company without a service point falls
                                // through to the later tests.
                                if (inspection.InspectionCompanyConfig.FullAddress.State == "IA" && inspection.ServicePoint != null)
                                {
                                    List<decimal> tmpTaxList = App.WCFClient.GetTaxRate(inspection.InspectionCompanyConfig.FullAddress.State, inspection.ServicePoint.SalesTax, App.myGlobals.session.ActiveSessionId);
                                    runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tmpTaxList);
                                }
                                else if (inspection.InspectionCompanyConfig.FullAddress.State == "SD" && inspection.CustomerConfig != null)
                                {
                                    List<decimal> tmpTaxList = App.WCFClient.GetTaxRate(inspection.InspectionCompanyConfig.FullAddress.State, inspection.CustomerConfig.Customer.Password, App.myGlobals.session.ActiveSessionId);
                                    runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tmpTaxList);
                                }
                                else if (inspection.InspectionCompanyConfig.InspectionCompanyId == 7 && inspection.ServicePoint != null && inspection.CustomerConfig != null && inspection.CustomerConfig.FullAddress.State == "IA")//If MN and the customer is an IA customer then they are taxable
                                {
                                    List<decimal> tmpTaxList = App.WCFClient.GetTaxRate(inspection.InspectionCompanyConfig.FullAddress.State, inspection.ServicePoint.SalesTax, App.myGlobals.session.ActiveSessionId);
                                    runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tmpTaxList);
                                }
                                else
                                {
                                    List<decimal> tempTaxList = new List<decimal>();
                                    runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tempTaxList);
                                }

                                // The delete runs before either branch below sends anything, so
                                // whatever invoices follow are the only ones left for this
                                // inspection.
                                App.WCFClient.DeleteInvoiceByInspection(inspection.InspectionId, App.myGlobals.session.ActiveSessionId);

                                // The calculated invoice is saved without line items to obtain its
                                // id. Each item from lineItemList is then saved under that id, and
                                // a failed item is logged and skipped.
                                if (updateFeeCalc)
                                {
                                    runFeeCalc.invoice.InspectionId = inspection.InspectionId;
                                    runFeeCalc.invoice.InvoiceLineItems = null;
                                    runFeeCalc.invoice.InvoiceId = App.WCFClient.saveInvoice(runFeeCalc.invoice, App.myGlobals.session.ActiveSessionId);
                                    foreach (InvoiceLineItem tempLineItem in runFeeCalc.lineItemList)
                                    {
                                        tempLineItem.Invoice = null;
                                        tempLineItem.InvoiceId = runFeeCalc.invoice.InvoiceId;
                                        try
                                        {
                                            App.WCFClient.saveInvoiceLineItem(tempLineItem, App.myGlobals.session.ActiveSessionId);
                                        }
                                        catch (Exception e)
                                        {
                                            App.myGlobals.logger.LogCritical("UT - Error saving invoicelineitem: " + e.ToString());
                                        }
                                    }

                                    //After foreach runs we must update the inspection's invoice tab
                                    inspection.Invoices = null;
                                    // The Invoices getter makes a new empty collection once it is
                                    // null, so this leaves the new invoice as the only one.
                                    inspection.Invoices.Add(runFeeCalc.invoice);

                                    // The same line items are attached to the in-memory invoice,
                                    // so the inspection reflects what was sent.
                                    foreach (InvoiceLineItem tempLineItem in runFeeCalc.lineItemList)
                                    {
                                        runFeeCalc.invoice.InvoiceLineItems.Add(tempLineItem);
                                    }
                                }
                                else
                                {
                                    // Without a calculated invoice, the inspection's own invoices
                                    // are re-sent as in the certificate branch, but InvoiceTotal
                                    // is first recomputed from their line items.
                                    foreach (Invoice mvInvoice in inspection.Invoices)
                                    {
                                        //saving this with 0 - the invoice from the model view should have the right temp ID provisioned. must store the ID.
                                        Invoice tempInvoice = mvInvoice.Clone();
                                        tempInvoice.InvoiceId = 0;
                                        decimal tempInvoiceTotal = 0;

                                        List<InvoiceLineItem> lineItemList = new List<InvoiceLineItem>();
                                        foreach (InvoiceLineItem il in tempInvoice.InvoiceLineItems)
                                        {
                                            lineItemList.Add(il);
                                            // Example: items of 3 at 1.50 and 1 at 10.00 give 4.50
                                            // + 10.00 = 14.50 as InvoiceTotal.
                                            tempInvoiceTotal = tempInvoiceTotal + (il.Quantity * il.Price);
                                        }

                                        tempInvoice.InvoiceLineItems = null;
                                        tempInvoice.Inspection = null;

                                        tempInvoice.InspectionId = clonedInspect.InspectionId;
                                        tempInvoice.ServicePoint = null;
                                        tempInvoice.Customer = null;
                                        tempInvoice.InvoiceTotal = tempInvoiceTotal;

                                        //save each invoice
                                        try
                                        {
                                            // There is no continue in this catch, so if this save
                                            // fails the line items below are still sent with
                                            // whatever InvoiceId mvInvoice already held.
                                            mvInvoice.InvoiceId = App.WCFClient.saveInvoice(tempInvoice, App.myGlobals.session.ActiveSessionId);
                                        }
                                        catch (Exception e)
                                        {
                                            App.myGlobals.logger.LogCritical("UT - Error saving invoice: " + e.ToString());
                                        }
                                        foreach (InvoiceLineItem tempLineItem in lineItemList)
                                        {
                                            tempLineItem.InvoiceLineItemId = 0;
                                            tempLineItem.Invoice = null;
                                            tempLineItem.FeeDefinition = null;
                                            // This path also clears ACCAbbreviation along with the
                                            // other references before sending.
                                            tempLineItem.ACCAbbreviation = null;
                                            tempLineItem.InvoiceId = mvInvoice.InvoiceId;
                                            try
                                            {
                                                App.WCFClient.saveInvoiceLineItem(tempLineItem, App.myGlobals.session.ActiveSessionId);
                                            }
                                            catch (Exception e)
                                            {
                                                App.myGlobals.logger.LogCritical("UT - Error saving invoicelineitem: " + e.ToString());
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        // The list entry is refreshed again after the invoice work, so it points
                        // to the inspection with any replaced Invoices collection.
                        if (inspection.InspectionId != 0)
                        {
                            int index = App.myGlobals.inspectionList.IndexOf(inspection);
                            if (index < 0)//New Inspection was added but does not exist on the list yet
                            {
                                POCO_Entities.Inspection listedInspection = App.myGlobals.inspectionList.Where(x => x.InspectionId == inspection.InspectionId).FirstOrDefault();
                                if (listedInspection == null)
                                    App.myGlobals.inspectionList.Add(inspection);
                                else
                                {
                                    index = App.myGlobals.inspectionList.IndexOf(listedInspection);
                                    App.myGlobals.inspectionList[index] = inspection;
                                }
                            }
                            else//Inspection was already on the list
                                App.myGlobals.inspectionList[index] = inspection;
                        }
                    }
                    else//Created for unimported prooflist inspections with 0 fees
                    {
                        // In this path the inspection has no invoices. CustomerConfig is fetched
                        // for the tax branches in the same way as above.
                        if (inspection.CustomerConfig == null)
                        {
                            try
                            {
                                CustomerConfig tempConfig = App.WCFClient.getCustomerConfig(inspection.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                                inspection.CustomerConfig = tempConfig;
                            }
                            catch (Exception ex)
                            {
                                App.myGlobals.logger.LogCritical("UT - Error saving customerconfig: " + ex.ToString());
                            }
                        }
                        // determines the rule by whether or not the inspection should not have an invoice.
                        bool updateFeeCalc = true;
                        // Besides commodity certificate types and imported tickets, a non-blank
                        // CorrectionDueTo with BoolCxCharge false also gives no invoice. isNew
                        // plays no part here, so an existing inspection can still get a calculated
                        // invoice.
                        if (inspection.CertificateTypeServiceType.SelectedCertificate == "Submitted Commodity (AMA)"
                            || inspection.CertificateTypeServiceType.SelectedCertificate == "Official Commodity (AMA)"
                            || inspection.IsImported == true
                            || (!string.IsNullOrWhiteSpace(inspection.CorrectionDueTo) && inspection.BoolCxCharge == false))
                            updateFeeCalc = false;
                        if (inspection.IsImported != true)//If Ticket was imported, no fees
                        {
                            FeeCalculator runFeeCalc;
                            if (inspection.InspectionCompanyConfig.FullAddress.State == "IA" && inspection.ServicePoint != null)
                            {
                                List<decimal> tmpTaxList = App.WCFClient.GetTaxRate(inspection.InspectionCompanyConfig.FullAddress.State, inspection.ServicePoint.SalesTax, App.myGlobals.session.ActiveSessionId);
                                runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tmpTaxList);
                            }
                            else if (inspection.InspectionCompanyConfig.FullAddress.State == "SD" && inspection.CustomerConfig != null)
                            {
                                List<decimal> tmpTaxList = App.WCFClient.GetTaxRate(inspection.InspectionCompanyConfig.FullAddress.State, inspection.CustomerConfig.Customer.Password, App.myGlobals.session.ActiveSessionId);
                                runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tmpTaxList);
                            }
                            else if (inspection.InspectionCompanyConfig.InspectionCompanyId == 7 && inspection.ServicePoint != null && inspection.CustomerConfig != null && inspection.CustomerConfig.FullAddress.State == "IA")//If MN and the customer is an IA customer then they are taxable
                            {
                                List<decimal> tmpTaxList = App.WCFClient.GetTaxRate(inspection.InspectionCompanyConfig.FullAddress.State, inspection.ServicePoint.SalesTax, App.myGlobals.session.ActiveSessionId);
                                runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tmpTaxList);
                            }
                            else
                            {
                                runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, new List<decimal>());
                            }

                            try
                            {
                                // Here the delete is wrapped, so a failure is logged and the
                                // calculated invoice is still saved.
                                App.WCFClient.DeleteInvoiceByInspection(inspection.InspectionId, App.myGlobals.session.ActiveSessionId);
                            }
                            catch (Exception e)
                            {
                                App.myGlobals.logger.LogCritical("UT - Error deleting invoice: " + e.ToString());
                            }

                            // The calculated invoice and its items are saved as in the other path,
                            // but inspection.Invoices is left unchanged.
                            if (updateFeeCalc)
                            {
                                runFeeCalc.invoice.InspectionId = inspection.InspectionId;
                                runFeeCalc.invoice.InvoiceLineItems = null;
                                runFeeCalc.invoice.InvoiceId = App.WCFClient.saveInvoice(runFeeCalc.invoice, App.myGlobals.session.ActiveSessionId);
                                foreach (InvoiceLineItem tempLineItem in runFeeCalc.lineItemList)
                                {
                                    tempLineItem.Invoice = null;
                                    tempLineItem.InvoiceId = runFeeCalc.invoice.InvoiceId;
                                    try
                                    {
                                        App.WCFClient.saveInvoiceLineItem(tempLineItem, App.myGlobals.session.ActiveSessionId);
                                    }
                                    catch (Exception e)
                                    {
                                        App.myGlobals.logger.LogCritical("UT - Error saving invoicelineitem: " + e.ToString());
                                    }
                                }
                            }
                        }

                        if (inspection.InspectionId != 0)
                        {
                            int index = App.myGlobals.inspectionList.IndexOf(inspection);
                            if (index < 0)//New Inspection was added but does not exist on the list yet
                            {
                                POCO_Entities.Inspection listedInspection = App.myGlobals.inspectionList.Where(x => x.InspectionId == inspection.InspectionId).FirstOrDefault();
                                if (listedInspection == null)
                                    App.myGlobals.inspectionList.Add(inspection);
                                else
                                {
                                    index = App.myGlobals.inspectionList.IndexOf(listedInspection);
                                    App.myGlobals.inspectionList[index] = inspection;
                                }
                            }
                            else//Inspection was already on the list
                                App.myGlobals.inspectionList[index] = inspection;
                        }
                    }
                }
                #endregion
            }
            uploadData.tryingToSave = false;
        }

        /// <summary>
        /// Retries each inspection that was in errorQueue when the call began. errorCount is read
        /// once, so items re-queued during the pass wait for a later call. Example: a queue of A,
        /// B, C where only A fails tries each of them once and leaves A queued. A factor data
        /// failure re-queues the inspection and returns, leaving any items not yet dequeued for a
        /// later call.
        /// </summary>
        public void TryToSaveErrorData()
        {
            //Try to Recover items from error queue

            App.myGlobals.logger.LogStatus("Attempt To Save Data That Errored");

            long errorCount = uploadData.errorQueue.Count();
            for (int i2 = 1; i2 <= errorCount; i2++)
            {

                uploadData.isError = false;
                uploadData.tryingToSave = true;
                POCO_Entities.Inspection inspection = uploadData.errorQueue.Dequeue();

                #region Saving Inspection
                try
                {
                    // A null result and an exception both put the inspection back on errorQueue,
                    // so it stays in the retry cycle.
                    SaveInspectionClass save = new SaveInspectionClass(inspection);
                    if (save.Inspection == null)
                    {
                        uploadData.errorQueue.Enqueue(inspection);
                        uploadData.isError = true;
                    }
                    else
                        inspection.InspectionId = save.Inspection.InspectionId;
                }
                catch (Exception e)
                {
                    uploadData.errorQueue.Enqueue(inspection);
                    uploadData.isError = true;
                    mw.Dispatcher.BeginInvoke((Action)(() => { mw.UpdateUploadStatus("Error Saving"); }));
                    App.myGlobals.logger.LogError("Error while saving inspection with pan ticket number: " + inspection.PanTicketNumber + "\r\n" + e.ToString());
                }
                #endregion

                if (!uploadData.isError)
                {
                    #region Factor Data Saving
                    // Unlike SaveData, only the factor data call in this retry path has a
                    // try/catch; a failure in the other service calls ends the worker thread.
                    List<InspectionFactorData> factorDatas = inspection.InspectionFactorDatas.ToList(); //Make a copy of InspectionFactorDatas so the the collection isn't modified while foreach is looping
                    foreach (InspectionFactorData factorData in factorDatas)
                    {
                        factorData.Inspection = null;
                        factorData.Factor = null;
                        factorData.InspectionId = inspection.InspectionId;
                        try
                        {
                            factorData.InsepectionFactorDataId = App.WCFClient.saveInspectionFactorData(factorData, App.myGlobals.session.ActiveSessionId);
                        }
                        catch (Exception e)
                        {
                            // The whole inspection is re-queued, so factor data already saved in
                            // this attempt is sent again on the next try.
                            App.myGlobals.logger.LogError("Error while saving factor data for pan ticket number: " + inspection.PanTicketNumber + "\r\n" + e.ToString());
                            factorData.Inspection = inspection;
                            factorData.Factor = App.myGlobals.factorList.Where(x => x.FactorId == factorData.FactorId).SingleOrDefault();
                            uploadData.errorQueue.Enqueue(inspection);
                            uploadData.isError = true;
                            uploadData.tryingToSave = false;
                            return;
                        }
                        factorData.Inspection = inspection;
                        factorData.Factor = App.myGlobals.factorList.Where(x => x.FactorId == factorData.FactorId).SingleOrDefault();
                    }
                    #endregion

                    #region InspectionRemarksSpecialGrades Saving
                    // Remarks are inserted here without the delete step and without the -1 to null
                    // FactorId mapping used in SaveData.
                    List<InspectionRemarksSpecialGrades> specialRemarks = inspection.InspectionRemarksSpecialGrades.ToList(); //Make a copy of InspectionRemarksSpecialGrades so the the collection isn't modified while foreach is looping
                    foreach (InspectionRemarksSpecialGrades specialRemark in specialRemarks)
                    {
                        specialRemark.Inspection = null;
                        specialRemark.InspectionId = inspection.InspectionId;
                        specialRemark.InspectionRemarksSpecialGradesId = App.WCFClient.saveInspectionRemarks(specialRemark, App.myGlobals.session.ActiveSessionId);
                    }
                    #endregion

                    #region Adding to inspectionList
                    // IsImported is defaulted here, after the save, whereas SaveData defaults it
                    // before saving.
                    if (inspection.IsImported == null)
                        inspection.IsImported = false;//Make sure no blanks

                    POCO_Entities.Inspection clonedInspect = inspection.Clone();

                    // Same list placement rule as in SaveData: a nonzero id replaces or adds the
                    // instance, and id 0 appends the clone.
                    if (clonedInspect.InspectionId != 0)
                    {
                        int index = App.myGlobals.inspectionList.IndexOf(inspection);
                        if (index < 0)//New Inspection was added but does not exist on the list yet
                        {
                            POCO_Entities.Inspection listedInspection = App.myGlobals.inspectionList.Where(x => x.InspectionId == inspection.InspectionId).FirstOrDefault();
                            if (listedInspection == null)
                                App.myGlobals.inspectionList.Add(inspection);
                            else
                            {
                                index = App.myGlobals.inspectionList.IndexOf(listedInspection);
                                App.myGlobals.inspectionList[index] = inspection;
                            }
                        }
                        else//Inspection was already on the list
                            App.myGlobals.inspectionList[index] = inspection;
                    }
                    else
                        App.myGlobals.inspectionList.Add(clonedInspect);

                    uploadData.savedInspectionCount++;
                    mw.Dispatcher.BeginInvoke((Action)(() => { mw.UpdateUploadStatus("Saving..."); }));
                    #endregion
                    #region Invoice Assembly
                    // Builds a FeeCalculator with a tax list chosen as in SaveData, except that
                    // the second branch tests IA with a customer config. No invoice or line item
                    // is sent from this method.
                    if (!inspection.BoolFree)
                    {
                        if (inspection.CustomerConfig == null)
                        {
                            CustomerConfig tempConfig = App.WCFClient.getCustomerConfig(inspection.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                            inspection.CustomerConfig = tempConfig;
                        }

                        FeeCalculator runFeeCalc;
                        if (inspection.InspectionCompanyConfig.FullAddress.State == "IA" && inspection.ServicePoint != null)
                        {                            
                            List<decimal> tmpTaxList = App.WCFClient.GetTaxRate(inspection.InspectionCompanyConfig.FullAddress.State, inspection.ServicePoint.SalesTax, App.myGlobals.session.ActiveSessionId);
                            runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tmpTaxList);
                        }
                        else if (inspection.InspectionCompanyConfig.FullAddress.State == "IA" && inspection.CustomerConfig != null)
                        {                            
                            List<decimal> tmpTaxList = App.WCFClient.GetTaxRate(inspection.InspectionCompanyConfig.FullAddress.State, inspection.CustomerConfig.Customer.Password, App.myGlobals.session.ActiveSessionId);
                            runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tmpTaxList);
                        }
                        else if (inspection.InspectionCompanyConfig.InspectionCompanyId == 7 && inspection.ServicePoint != null && inspection.CustomerConfig != null && inspection.CustomerConfig.FullAddress.State == "IA")//If MN and the customer is an IA customer then they are taxable
                        {                           
                            List<decimal> tmpTaxList = App.WCFClient.GetTaxRate(inspection.InspectionCompanyConfig.FullAddress.State, inspection.ServicePoint.SalesTax, App.myGlobals.session.ActiveSessionId);
                            runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, tmpTaxList);
                        }
                        else
                        {
                            runFeeCalc = new FeeCalculator(inspection, App.myGlobals.feeList, App.myGlobals.accAbbreviationList, App.myGlobals.commodityList, App.myGlobals.classList, App.myGlobals.subclassList, new List<decimal>());
                        }
                    }
                    #endregion
                }
                // Cleared after each item; the early return after a factor failure clears it
                // itself before leaving.
                uploadData.tryingToSave = false;
            }
        }

        /// <summary>
        /// Sends one queued list of ids per call, marking those inspections as proofed. A failed
        /// list goes to the back of the queue, behind any lists queued after it.
        /// </summary>
        public void UpdateProofedInspections()
        {
            uploadData.tryingToSave = true;
            List<long> inspectionIds = uploadData.updateProofedListQueue.Dequeue();
            try
            {
                App.WCFClient.UpdateInspectionsToBeProofed(inspectionIds, App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception e)
            {
                App.myGlobals.logger.LogError("Error while updating proofed inspections: \r\n" + e.ToString());
                uploadData.updateProofedListQueue.Enqueue(inspectionIds);//If error - save the data for later
            }
            uploadData.tryingToSave = false;
        }

        /// <summary>
        /// Works like UpdateProofedInspections, but marks the inspections as printed and also sends
        /// the current user's OfficeLocation.
        /// </summary>
        public void UpdatePrintedInspections()
        {
            uploadData.tryingToSave = true;
            List<long> inspectionIds = uploadData.updatePrintedListQueue.Dequeue();
            try
            {
                App.WCFClient.UpdateInspectionsToBePrinted(inspectionIds, App.myGlobals.currentUser.OfficeLocation, App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception e)
            {
                App.myGlobals.logger.LogError("Error while updating printed inspections: \r\n" + e.ToString());
                uploadData.updatePrintedListQueue.Enqueue(inspectionIds);//If error - save the data for later
            }
            uploadData.tryingToSave = false;
        }
    }
}
