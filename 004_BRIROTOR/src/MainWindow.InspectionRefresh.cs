/*
 * Keeps the shared list of unprinted inspections in App.myGlobals in step with the server. The
 * first call does a full paged load; every later call does an incremental update keyed on
 * last-modified times. Refresh must run off the UI thread. It restarts the upload thread if
 * needed, lets a pass through its flag gate, and waits for pending uploads. It then fetches
 * inspections, links each one to cached lookup objects and stamps lastInspectionRefreshTime. All
 * UI work (progress text, refresh text, tree rebuild, certificate view) is queued to the
 * Dispatcher, and the state argument only picks what the final tree rebuild receives.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Drawing.Printing;
using System.Timers;
using System.Printing;
using System.Threading;
using Telerik.Windows.Controls;
using Telerik.Windows;
using Telerik.Windows.Controls.TreeView;
using Telerik.Windows.Documents;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml.Serialization;

using POCO_Entities;
using O2S.Components.PDFRender4NET;
using System.Drawing.Imaging;
using System.Diagnostics;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        #region Refresh
        /// <summary>
        /// Polls available inspections from server
        /// </summary>
        /// <param name="state"></param>
        public void Refresh(object state)
        {
            // Taken before any work so the closing log line can report the total time for the
            // refresh plus the tree rebuild.
            DateTime start = System.DateTime.Now;
            App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: start " + start);

            // restart the upload thread if it is no longer running
            if (App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState == System.Threading.ThreadState.Stopped
                || App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState == System.Threading.ThreadState.Aborted
                || App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState == System.Threading.ThreadState.AbortRequested)
            {
                // This check sits before the refreshMutex gate, so a call that is turned away
                // below still restarts a stopped or aborted upload thread.
                App.myGlobals.BRIROTORMainWindow.StartUploadThread(App.myGlobals.BRIROTORMainWindow.uploadData);
            }

            // Acts as a one-pass gate: the first caller that finds it true clears it and does the
            // work, and any caller that finds it false only logs and returns. This method only
            // clears the flag and never sets it again.
            if (refreshMutex)
            {
                refreshMutex = false;
                // Holds the refresh while the upload side is saving or either update queue still
                // has items. This thread spins with an empty loop body until both queues are empty
                // and no save is running, or until five minutes have passed. After that it
                // continues regardless of what is still queued.
                if (uploadData.tryingToSave || uploadData.updatePrintedListQueue.Count > 0 || uploadData.updateProofedListQueue.Count > 0)
                {
                    if (progress != null)
                        this.Dispatcher.BeginInvoke(new Action(() => { progress.UpdateProgressMessage("Loading Data...", @"Waiting for Inspections to Upload."); }));
                    DateTime waitStart = System.DateTime.Now;
                    TimeSpan max = new TimeSpan(0, 5, 0); // 5 mintues
                    do
                    {
                        
                    } while (!(System.DateTime.Now - waitStart > max) && (uploadData.tryingToSave || uploadData.updatePrintedListQueue.Count != 0 || uploadData.updateProofedListQueue.Count != 0));
                }

                // BeginInvoke only queues the call on the UI thread and does not wait, so the
                // refresh text may update after the fetch below has started.
                this.Dispatcher.BeginInvoke(new Action(() => { UpdateRefreshText(null); }));

                // A null timestamp means no full load has finished yet. It is only set after a
                // successful pass, so a full load that throws leaves it null and the next call
                // starts the full load again.
                if (App.myGlobals.lastInspectionRefreshTime == null)
                {
                    try
                    {
                        // The list is emptied and then replaced by a new instance two lines down.
                        // Anything still holding the old reference keeps the emptied list, not the
                        // one filled below.
                        if (App.myGlobals.inspectionList.Count > 0)
                            App.myGlobals.inspectionList.Clear();

                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: count inspections not printed by company");
                        // This first count is only logged; the loop recounts on every pass, so the
                        // target follows inspections that are added or printed on the server while
                        // paging.
                        int numInspNotPrinted = (int)App.WCFClient.CountInspectionsNotPrintedbyCompany(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: inspections not printed: " + numInspNotPrinted);
                        App.myGlobals.inspectionList = new List<Inspection>();

                        // get all inspections not printed by company
                        int fetchNumber = 50;
                        // Pages through the server in steps of fetchNumber, skipping as many as
                        // are already held. Example with 120 unprinted: pass 1 asks for 50 at skip
                        // 0, pass 2 asks for 50 at skip 50, pass 3 has 20 left and asks for 20 at
                        // skip 100, then the count reaches 120 and the loop ends.
                        do
                        {
                            // Declared inside the loop, so each queued progress message keeps the
                            // count from its own pass.
                            int count = App.myGlobals.inspectionList.Count;
                            if (progress != null)
                                this.Dispatcher.BeginInvoke(new Action(() => { progress.UpdateProgressMessage("Loading Data...", @"Loading Inspections - " + count); }));
                            
                            numInspNotPrinted = (int)App.WCFClient.CountInspectionsNotPrintedbyCompany(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                            // Fewer than a full page remain, so only the exact remainder is
                            // requested.
                            if (numInspNotPrinted - App.myGlobals.inspectionList.Count < fetchNumber)
                            {
                                if (numInspNotPrinted - App.myGlobals.inspectionList.Count > 0)
                                {
                                    App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: get " + (numInspNotPrinted - App.myGlobals.inspectionList.Count) + " inspections");
                                    App.myGlobals.inspectionList.AddRange(App.WCFClient.getAllInspectionsNotPrintedbyCompany(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.inspectionList.Count, numInspNotPrinted - App.myGlobals.inspectionList.Count, App.myGlobals.session.ActiveSessionId));
                                    App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: done getting " + (numInspNotPrinted - App.myGlobals.inspectionList.Count) + " inspections");
                                }
                                else
                                {
                                    // Reached when the server count is at or below what is already
                                    // held, for example 0 unprinted on the first pass. Setting the
                                    // target to the list size makes the while condition false so
                                    // the loop ends.
                                    numInspNotPrinted = App.myGlobals.inspectionList.Count;
                                }
                            }
                            else
                            {
                                App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: get " + fetchNumber + " inspections");
                                // A full page of fetchNumber is requested, starting at the current
                                // list size as the skip offset.
                                App.myGlobals.inspectionList.AddRange(App.WCFClient.getAllInspectionsNotPrintedbyCompany(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.inspectionList.Count, fetchNumber, App.myGlobals.session.ActiveSessionId));
                                App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: done getting " + fetchNumber + " inspections");
                            }
                        } while (App.myGlobals.inspectionList.Count < numInspNotPrinted);

                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: done fetching inspections not printed by company, apply objects");

                        if (progress != null)
                            this.Dispatcher.BeginInvoke(new Action(() => { progress.UpdateProgressMessage("Loading Data...", @"Initializing data."); }));

                        // apply objects
                        int counter = 0; // used to count inspections for on screen text
                        // Links each inspection to shared objects by id. Lookups that use only
                        // cached lists leave the property null when nothing matches, because
                        // FirstOrDefault returns null.
                        foreach (Inspection i in App.myGlobals.inspectionList)
                        {
                            counter++;

                            if (progress != null)
                                this.Dispatcher.BeginInvoke(new Action(() => { progress.UpdateProgressMessage("Loading Data...", @"Initializing Inspections - " + counter); }));

                            i.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == i.ACCAbbreviationId).FirstOrDefault();                            

                            // Customer configs are resolved in three tiers: customerList, then
                            // custconfigListALL, then a server call. The server is only asked when
                            // neither cached list has the id.
                            i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault();
                            if (i.CustomerConfig == null)
                            {
                                i.CustomerConfig = App.myGlobals.custconfigListALL.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault();
                                if (i.CustomerConfig == null)
                                {
                                    i.CustomerConfig = App.WCFClient.getCustomerConfig(i.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                                }
                            }

                            // When the config came from a cached list, this sets Customer on that
                            // shared object. Later inspections that use the same config then find
                            // Customer filled and skip the server call.
                            if (i.CustomerConfig != null && i.CustomerConfig.Customer == null)
                            {
                                i.CustomerConfig.Customer = App.WCFClient.getCustomer(i.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                            }

                            // Same three-tier lookup as above, using the location id instead of
                            // the customer config id.
                            i.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigLocationId).FirstOrDefault();
                            if (i.CustomerConfigLocation == null)
                            {
                                i.CustomerConfigLocation = App.myGlobals.custconfigListALL.Where(x => x.CustomerConfigId == i.CustomerConfigLocationId).FirstOrDefault();
                                if (i.CustomerConfigLocation == null)
                                {
                                    i.CustomerConfigLocation = App.WCFClient.getCustomerConfig(i.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);
                                }
                            }

                            if (i.CustomerConfigLocation != null && i.CustomerConfigLocation.Customer == null)
                            {
                                i.CustomerConfigLocation.Customer = App.WCFClient.getCustomer(i.CustomerConfigLocation.CustomerId, App.myGlobals.session.ActiveSessionId);
                            }

                            // These references come only from cached lists and have no server
                            // fallback, so an unknown id leaves the property null.
                            i.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.CompanyCarrierSampleMethodId == i.CompanyCarrierSampleMethodId).FirstOrDefault();
                            i.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == i.CertificateTypeServiceTypeId).FirstOrDefault();
                            i.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.InspectionTypeId == i.InspectionTypeId).FirstOrDefault();
                            i.Consignee = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == i.ConsigneeId).FirstOrDefault();
                            i.Inspector = App.myGlobals.inspectorList.Where(x => x.InspectorId == i.InspectorId).FirstOrDefault();
                            i.InspectionCompanyConfig = App.myGlobals.inspectionCompanyConfigList.Where(x => x.InspectionCompanyConfigId == i.InspectionCompanyConfigId).FirstOrDefault();

                            // The only server fallback among the company-level references; it is
                            // used when the cached config list lacks the id.
                            if (i.InspectionCompanyConfig == null)
                            {
                                i.InspectionCompanyConfig = App.WCFClient.getInspectionCompanyConfig(i.InspectionCompanyConfigId, App.myGlobals.session.ActiveSessionId);
                            }

                            if (i.InspectionCompanyConfig != null)
                            {
                                // Overwrites InspectionCompany with the current company's object,
                                // including on configs shared through the cached list.
                                i.InspectionCompanyConfig.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany; // same company
                            }

                            i.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == i.ServicePointId).FirstOrDefault();
                            // ServicePointId can be null. A server fetch happens only when the id
                            // is set and nonzero, so a null or zero id leaves ServicePoint null.
                            if (i.ServicePoint == null && i.ServicePointId != null)
                            {
                                if (i.ServicePointId != 0)
                                {
                                    i.ServicePoint = App.WCFClient.getServicePoint(i.ServicePointId, App.myGlobals.session.ActiveSessionId);
                                }
                            }

                            // Factors are matched only against factorList, so an unknown FactorId
                            // leaves Factor null on that data row.
                            foreach (InspectionFactorData data in i.InspectionFactorDatas)
                            {
                                data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
                            }
                        }

                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: done applying objects");
                        // Stamped only after every inspection has been linked. From now on, calls
                        // take the incremental branch and ask for changes since this moment.
                        App.myGlobals.lastInspectionRefreshTime = System.DateTime.Now;
                        this.Dispatcher.BeginInvoke(new Action(() => { UpdateRefreshText(null); }));
                    }
                    catch (Exception e)
                    {
                        App.myGlobals.logger.LogError("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: \r\n" + e.ToString());
                        // Matches the message used when a collection changes while it is being
                        // enumerated. In that case the tree is rebuilt and the method returns,
                        // skipping the memory log and the final tree update. Any other exception
                        // falls through to them with the timestamp still null.
                        if (e.ToString().Contains("was modified"))
                        {
                            this.Dispatcher.BeginInvoke(new Action(() => { UpdateRadTreeView(null); }));
                            return;
                        }
                    }
                }
                else
                {
                    // refresh inspections
                    try
                    {
                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: count inspections to be refreshed");
                        // The cast is valid because this branch is only taken when the timestamp
                        // is non-null. The dictionary maps inspection ids to server last-modified
                        // times.
                        Dictionary<int, DateTime> RefreshDictionary = App.WCFClient.getInspectionRefreshDictionary(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, (DateTime)App.myGlobals.lastInspectionRefreshTime, App.myGlobals.session.ActiveSessionId);
                        if (progress != null)
                            this.Dispatcher.BeginInvoke(new Action(() => { progress.UpdateProgressMessage("Loading Data...", @"Loading " + RefreshDictionary.Count + @" inspections...1"); }));

                        // Collects ids held locally but absent from the server dictionary. They
                        // are removed from the list only after the fetched inspections have been
                        // merged.
                        List<int> inspsNoRefresh = new List<int>();

                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: done fetching inspections not printed by company, apply objects");
                        
                        foreach (Inspection i in App.myGlobals.inspectionList)
                        {
                            if (!RefreshDictionary.ContainsKey(i.InspectionId))
                            {
                                inspsNoRefresh.Add(i.InspectionId);
                            }
                        }

                        int count = 0; // used to count inspections for on screen text
                        
                        List<int> inspectionsToUpdate = new List<int>();
                        // Queues an id for download when it is new locally or when the server time
                        // is later than the local LastModified. Example: local 10:00 and server
                        // 10:05 queues it, while equal times skip it.
                        foreach (KeyValuePair<int, DateTime> kvp in RefreshDictionary)
                        {
                            count++;
                            if (progress != null)
                                this.Dispatcher.BeginInvoke(new Action(() => { progress.UpdateProgressMessage("Loading Data...", @"Loading " + RefreshDictionary.Count + @" inspections... - " + count); }));

                            Inspection retrieved = App.myGlobals.inspectionList.Where(x => x.InspectionId == kvp.Key).FirstOrDefault();
                            if (retrieved != null)
                            {
                                if (retrieved.LastModified < kvp.Value)
                                {
                                    inspectionsToUpdate.Add(kvp.Key);
                                }
                            }
                            else
                            {
                                inspectionsToUpdate.Add(kvp.Key);
                            }
                        }

                        List<Inspection> refreshList = new List<Inspection>();
                        try
                        {
                                // Large updates are fetched in batches of 50. For 130 ids the
                                // batches are 50, 50 and 30. Each batch skips by the number of
                                // inspections already received, and stops when a batch returns
                                // no inspections.
                                if (inspectionsToUpdate.Count > 50)
                                {
                                    // maxindx only ever shrinks. It drops from 50 to the remainder
                                    // on the last batch and stays there, since no pass can need
                                    // more.
                                    int maxindx = 50;
                                    int before;
                                    do
                                    {
                                        // The count before each call is needed by the while
                                        // condition. If the server returns fewer inspections than
                                        // asked for, the next batch skips from the new total.
                                        before = refreshList.Count;
                                        if (inspectionsToUpdate.Count - refreshList.Count < 50)
                                        {
                                            maxindx = inspectionsToUpdate.Count - refreshList.Count;
                                        }

                                        if (progress != null)
                                            this.Dispatcher.BeginInvoke(new Action(() => { progress.UpdateProgressMessage("Loading Data...", @"Load " + maxindx + @" inspections from server... " + refreshList.Count); }));

                                        // With nothing received yet, Take alone starts at the
                                        // first id. That gives the same batch Skip(0) would.
                                        if (refreshList.Count == 0)
                                        {
                                            refreshList.AddRange(App.WCFClient.getRefreshInspections(inspectionsToUpdate.Take(maxindx).ToList(), App.myGlobals.session.ActiveSessionId));
                                        }
                                        else
                                        {
                                            refreshList.AddRange(App.WCFClient.getRefreshInspections(inspectionsToUpdate.Skip(refreshList.Count).Take(maxindx).ToList(), App.myGlobals.session.ActiveSessionId));
                                        }
                                    } while (refreshList.Count < inspectionsToUpdate.Count && refreshList.Count > before);
                                }
                                else
                                {
                                    // Fifty or fewer ids go in a single call. An empty id list
                                    // still makes this call.
                                    refreshList = App.WCFClient.getRefreshInspections(inspectionsToUpdate, App.myGlobals.session.ActiveSessionId);
                                }
                        }
                        catch (Exception except)
                        {
                            // The error is logged and not rethrown. Any batches already added to
                            // refreshList are still merged below, and the rest wait for the next
                            // refresh.
                            App.myGlobals.logger.LogCritical("Error in refresh getting inspections from server: " + except.ToString());
                        }


                        foreach (Inspection i in refreshList)
                        {
                            // A null entry from the server is skipped, so it neither replaces nor
                            // adds an inspection.
                            if (i != null)
                            {
                                // Same linking steps as in the full load. Each fetched inspection
                                // is resolved before it goes into the shared list.
                                i.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == i.ACCAbbreviationId).FirstOrDefault();

                                i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault();
                                if (i.CustomerConfig == null)
                                {
                                    i.CustomerConfig = App.myGlobals.custconfigListALL.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault();
                                    if (i.CustomerConfig == null)
                                    {
                                        i.CustomerConfig = App.WCFClient.getCustomerConfig(i.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                                    }
                                }

                                if (i.CustomerConfig != null && i.CustomerConfig.Customer == null)
                                {
                                    i.CustomerConfig.Customer = App.WCFClient.getCustomer(i.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                                }

                                i.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigLocationId).FirstOrDefault();
                                if (i.CustomerConfigLocation == null)
                                {
                                    i.CustomerConfigLocation = App.myGlobals.custconfigListALL.Where(x => x.CustomerConfigId == i.CustomerConfigLocationId).FirstOrDefault();
                                    if (i.CustomerConfigLocation == null)
                                    {
                                        i.CustomerConfigLocation = App.WCFClient.getCustomerConfig(i.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);
                                    }
                                }

                                if (i.CustomerConfigLocation != null && i.CustomerConfigLocation.Customer == null)
                                {
                                    i.CustomerConfigLocation.Customer = App.WCFClient.getCustomer(i.CustomerConfigLocation.CustomerId, App.myGlobals.session.ActiveSessionId);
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


                                if (i.InspectionCompanyConfig != null)
                                {
                                    i.InspectionCompanyConfig.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany; // same company
                                }


                                i.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == i.ServicePointId).FirstOrDefault();
                                if (i.ServicePoint == null && i.ServicePointId != null)
                                {
                                    if (i.ServicePointId != 0)
                                    {
                                        i.ServicePoint = App.WCFClient.getServicePoint(i.ServicePointId, App.myGlobals.session.ActiveSessionId);
                                    }
                                }

                                foreach (InspectionFactorData data in i.InspectionFactorDatas)
                                {
                                    data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
                                }

                                // Tries reference equality first, then falls back to matching
                                // InspectionId. An existing entry is replaced at its index so the
                                // list order holds, and only an unseen id is appended. This keeps
                                // one entry per id as long as the list had one per id before.
                                int listIndex = App.myGlobals.inspectionList.IndexOf(i);
                                if (listIndex < 0)
                                {
                                    Inspection existingInspection = App.myGlobals.inspectionList.Where(x => x.InspectionId == i.InspectionId).FirstOrDefault();
                                    if (existingInspection == null)
                                    {
                                        App.myGlobals.inspectionList.Add(i);
                                    }
                                    else
                                    {
                                        int existingIndx = App.myGlobals.inspectionList.IndexOf(existingInspection);
                                        App.myGlobals.inspectionList[existingIndx] = i;
                                    }
                                }
                                else
                                {
                                    App.myGlobals.inspectionList[listIndex] = i;
                                }
                            }
                        }

                        if (progress != null)
                        {
                            // The progress call is wrapped so a failure to queue it cannot stop
                            // the removal step below.
                            try
                            {
                                this.Dispatcher.BeginInvoke(new Action(() => { progress.UpdateProgressMessage("Loading Data...", @"Removing printed inspections."); }));
                            }
                            catch { }
                        }

                        // remove inspections that are no longer waiting to be printed
                        foreach (int id in inspsNoRefresh)
                        {
                            // Looks up the item by id at removal time because the merge above may
                            // have replaced the object that held the id earlier.
                            Inspection printedInspection = App.myGlobals.inspectionList.Where(x => x.InspectionId == id).FirstOrDefault();
                            if (printedInspection != null)
                            {
                                App.myGlobals.inspectionList.Remove(printedInspection);
                            }
                        }

                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: done applying objects");
                        // This uses the local clock, and the next incremental call sends it as the
                        // since-time for the server dictionary.
                        App.myGlobals.lastInspectionRefreshTime = System.DateTime.Now;
                        this.Dispatcher.BeginInvoke(new Action(() => { UpdateRefreshText(null); }));
                    }
                    catch (Exception e)
                    {
                        App.myGlobals.logger.LogError("MainWindow.xaml.cs: ProoforPrint_GotFocus: Refresh: \r\n" + e.ToString());

                        // Same handling as in the full load: a collection-modified error rebuilds
                        // the tree and returns before the tree is re-enabled.
                        if (e.ToString().Contains("was modified"))
                        {
                            this.Dispatcher.BeginInvoke(new Action(() => { UpdateRadTreeView(null); }));
                            return;
                        }
                    }

                    // Blocks this thread until the UI thread has logged and enabled the tree view.
                    // The certificate check below then runs with the tree already usable. Calling
                    // Refresh on the UI thread would leave WaitOne waiting forever, because the
                    // queued action could never run.
                    AutoResetEvent resetEvent = new AutoResetEvent(false);
                    this.Dispatcher.BeginInvoke(new Action(() => { App.myGlobals.logger.LogStatus("Refresh - mainwindow.radtreeview.isenabled: " + App.myGlobals.BRIROTORMainWindow.radTreeView.IsEnabled); App.myGlobals.BRIROTORMainWindow.radTreeView.IsEnabled = true; resetEvent.Set(); }));
                    resetEvent.WaitOne();

                    // The certificate is redrawn only when an inspection is selected and the
                    // certificate page is loaded.
                    if (App.myGlobals.currentInspection != null && isCertificatePageLoaded)
                    {
                        this.Dispatcher.BeginInvoke(new Action(() => { viewCert(App.myGlobals.currentInspection); })); // refresh certificate if there is a change
                    }
                }

                        // Runs after either branch unless a collection-modified error returned
                        // early. PrivateMemorySize64 is divided twice by 1024 to log whole
                        // megabytes; for example, 314572800 bytes logs 300.
                        Process currentProcess = Process.GetCurrentProcess();
                        App.myGlobals.logger.LogStatus(@"Refresh - Current Memory: " + (currentProcess.PrivateMemorySize64 / 1024 / 1024).ToString());
                        App.myGlobals.logger.LogStatus(@"Refresh - Number of saved inspections: " + uploadData.savedInspectionCount.ToString());

                
                // When state is the string sendResults, that value is passed on to the tree
                // rebuild; every other state, including null, passes null.
                if (state == "sendResults")
                {
                    this.Dispatcher.BeginInvoke(new Action(() => { UpdateRadTreeView("sendResults"); }));
                }
                else
                {
                    this.Dispatcher.BeginInvoke(new Action(() => { UpdateRadTreeView(null); }));
                }



                DateTime dt3 = System.DateTime.Now;
                // Measures from the start of the call. The tree rebuild is only queued, so the
                // time shown does not include it finishing on the UI thread.
                App.myGlobals.logger.LogStatus(@"MainWindow.xaml.cs: ProofOrPrint_GotFocus finished - refresh + tree build completed - " + dt3 + " time to finish: " + ToPrettyFormat(dt3 - start));
            }
            else
            {
                // Nothing is fetched or rebuilt on this path, but the upload thread check above
                // has already run.
                App.myGlobals.logger.LogStatus("refresh thread already running, killing this one");
            }
        }
        #endregion
    }
}
