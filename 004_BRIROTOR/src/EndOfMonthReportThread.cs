/*
 * Gathers end-of-month data from WCF services on a worker thread and hands it to the EndofMonth
 * page. Each of the three public methods fills lists on the shared EndOfMonthThreadData in batches
 * of numToGet, posts progress text through the page's Dispatcher, and finishes by queuing one
 * completion callback with "Finished" or "Error". Exceptions are logged, not rethrown.
 * GetEndOfMonthReportData builds the month's report rows and, for some companies, the sales-tax
 * table. GetStatementData fetches statements and tax rows for every customer. AdvanceMonth
 * rebuilds the report for the statement period and saves each customer's final balance as the new
 * start balance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using POCO_Entities;
using System.Threading;
using BRIROTOR.ContentPages;

namespace BRIROTOR
{
    public class EndOfMonthReportThread
    {
        /// <summary>
        /// Batch size for every paged request here, counted in customers. With 12 customers, the
        /// report loops request offsets 0, 5 and 10 with sizes 5, 5 and 2.
        /// </summary>
        int numToGet = 5;

        /// <summary>
        /// TaxDataTable is created here and never cleared, so it keeps its rows across calls on the
        /// same instance.
        /// </summary>
        public EndOfMonthReportThread(EndOfMonthThreadData data, EndofMonth classInstance)
        {
            this.eomThreadData = data;
            this.eom = classInstance;
            this.TaxDataTable = new List<EMTaxData>();
        }

        public void GetEndOfMonthReportData()
        {
            try
            {
                // Replaced on each run; a partial list stays on the data object if a later call
                // throws.
                eomThreadData.eomReport = new List<endMonthReport>();

                // Paging asks for one row per customer in customerList, and stops early when a
                // request returns no rows.
                int before;
                do
                {
                    before = eomThreadData.eomReport.Count;
                    // Once fewer than numToGet customers remain, only the remainder is requested,
                    // so no request reaches past the customer count.
                    if (App.myGlobals.customerList.Count - eomThreadData.eomReport.Count < numToGet)
                    {
                        eomThreadData.eomReport.InsertRange(eomThreadData.eomReport.Count, App.WCFClient.getEndOfMonthReport(App.myGlobals.currentCompanyConfig.InspectionCompanyId, eomThreadData.currentMonth, eomThreadData.nextMonth, eomThreadData.eomReport.Count, (App.myGlobals.customerList.Count - eomThreadData.eomReport.Count), App.myGlobals.session.ActiveSessionId));
                        eom.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                eom.UpdateProgress(eomThreadData.eomReport.Count + " Out of " + App.myGlobals.customerList.Count + " Customers done.");
                            }));
                    }
                    else
                    {
                        eomThreadData.eomReport.InsertRange(eomThreadData.eomReport.Count, App.WCFClient.getEndOfMonthReport(App.myGlobals.currentCompanyConfig.InspectionCompanyId, eomThreadData.currentMonth, eomThreadData.nextMonth, eomThreadData.eomReport.Count, numToGet, App.myGlobals.session.ActiveSessionId));
                        eom.Dispatcher.BeginInvoke(new Action(() =>
                             {
                                 eom.UpdateProgress(eomThreadData.eomReport.Count + " Out of " + App.myGlobals.customerList.Count + " Customers done.");
                             }));
                    }
                }
                while (eomThreadData.eomReport.Count < App.myGlobals.customerList.Count && eomThreadData.eomReport.Count > before);


                // Sales tax is fetched only for these four company IDs; for any other company,
                // emTaxTable receives TaxDataTable unchanged.
                if (App.myGlobals.currentCompanyConfig.InspectionCompanyId == 7 || App.myGlobals.currentCompanyConfig.InspectionCompanyId == 4 || App.myGlobals.currentCompanyConfig.InspectionCompanyId == 1 || App.myGlobals.currentCompanyConfig.InspectionCompanyId == 13)
                {
                    eom.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            eom.UpdateProgress("Calculating Sales Tax...");
                        }));

                    // A single request from offset 0 for as many rows as there are customers,
                    // appended after any rows already in TaxDataTable.
                    TaxDataTable.InsertRange(
                       TaxDataTable.Count,
                       App.WCFClient.getEOMTaxTable(
                                            App.myGlobals.currentCompanyConfig.InspectionCompanyId,
                                            eomThreadData.currentMonth,
                                            eomThreadData.nextMonth,
                                            0,
                                            App.myGlobals.customerList.Count,
                                            App.myGlobals.session.ActiveSessionId)
                                            );
                }
                // This shares the same list instance, so later additions to TaxDataTable also show
                // up in emTaxTable.
                eomThreadData.emTaxTable = TaxDataTable;
                eom.Dispatcher.BeginInvoke(new Action(() =>
                {
                    eom.GetEndOfMonthReportDataCompleted("Finished");
                }));
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("Error in EOM Report Thread: GetEndOfMonthReportData():\r\n" + ex.ToString());
                eom.Dispatcher.BeginInvoke(new Action(() =>
                {
                    eom.GetEndOfMonthReportDataCompleted("Error");
                }));
            }
        }

        public void GetStatementData()
        {
            //get all statements
            try
            { 
                // Only statementReport is reset; TaxDataTable keeps whatever earlier calls added.
                eomThreadData.statementReport = new List<Statement>();

                // IDs are copied in customerList order, so each batch below covers the next
                // consecutive slice.
                List<Int32> customerIds = new List<Int32>();

                foreach (CustomerConfig cc in App.myGlobals.customerList)
                {
                    customerIds.Add(cc.CustomerId);
                }

                // offset marks the next customer ID not yet sent.
                int offset = 0;
                do
                {
                    // With 12 customers the batches are GetRange(0,5), GetRange(5,5) and finally
                    // GetRange(10,2), after which offset is 12 and the loop ends. An empty list
                    // still runs once, with an empty range.
                    if (customerIds.Count - offset < numToGet)
                    {
                        eomThreadData.statementReport.InsertRange(eomThreadData.statementReport.Count, App.WCFClient.getAllStatementsbyCustomers(eomThreadData.start, eomThreadData.end, customerIds.GetRange(offset, customerIds.Count - offset), App.myGlobals.session.ActiveSessionId));
                        offset = customerIds.Count;
                        // Tax rows are paged alongside the statements, using TaxDataTable.Count as
                        // the offset. Rows left by an earlier call on this instance therefore push
                        // that offset forward.
                        TaxDataTable.InsertRange(
                                            TaxDataTable.Count,
                                            App.WCFClient.getEOMTaxTable(
                                            App.myGlobals.currentCompanyConfig.InspectionCompanyId,
                                            eomThreadData.currentMonth,
                                            eomThreadData.nextMonth,
                                            TaxDataTable.Count,
                                            App.myGlobals.customerList.Count - TaxDataTable.Count,
                                            App.myGlobals.session.ActiveSessionId)
                                            );
                        // Progress counts statements returned, not customers sent, so the two
                        // numbers need not match.
                        eom.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            eom.UpdateProgress(eomThreadData.statementReport.Count + " Out of " + App.myGlobals.customerList.Count + " Customers done.");
                        }));
                    }
                    else
                    {
                        eomThreadData.statementReport.InsertRange(eomThreadData.statementReport.Count, App.WCFClient.getAllStatementsbyCustomers(eomThreadData.start, eomThreadData.end, customerIds.GetRange(offset, numToGet), App.myGlobals.session.ActiveSessionId));
                        offset += numToGet;
                        TaxDataTable.InsertRange(
                                           TaxDataTable.Count,
                                            App.WCFClient.getEOMTaxTable(
                                            App.myGlobals.currentCompanyConfig.InspectionCompanyId,
                                            eomThreadData.currentMonth,
                                            eomThreadData.nextMonth,
                                            TaxDataTable.Count,
                                            numToGet,
                                            App.myGlobals.session.ActiveSessionId)
                                            );
                        eom.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            eom.UpdateProgress(eomThreadData.statementReport.Count + " Out of " + App.myGlobals.customerList.Count + " Customers done.");
                        }));
                    }
                }
                while (offset < customerIds.Count);

                // Assigned after the loop, so emTaxTable holds every tax row gathered with the
                // statements.
                eomThreadData.emTaxTable = TaxDataTable;

                eom.Dispatcher.BeginInvoke(new Action(() =>
                {
                    eom.GetStatementDataComplete("Finished");
                }));
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("Error in EOM Report Thread: GetStatementData():\r\n" + ex.ToString());
                eom.Dispatcher.BeginInvoke(new Action(() =>
                {
                    eom.GetStatementDataComplete("Error");
                }));
            }
        }

        public void AdvanceMonth()
        {
            try
            {
                // statementReport is emptied here and is not refilled in this method.
                eomThreadData.statementEOMReport = new List<endMonthReport>();
                eomThreadData.statementReport = new List<Statement>();

                int before;
                // Uses the same remainder-aware paging as GetEndOfMonthReportData, but over the
                // statement start and end months. It stops when the row count equals the customer
                // count or a request adds nothing.
                do
                {
                    before = eomThreadData.statementEOMReport.Count;
                    if (App.myGlobals.customerList.Count - eomThreadData.statementEOMReport.Count < numToGet)
                    {
                        eomThreadData.statementEOMReport.InsertRange(eomThreadData.statementEOMReport.Count, App.WCFClient.getEndOfMonthReport(
                             App.myGlobals.currentCompanyConfig.InspectionCompanyId,
                             eomThreadData.statementStartMonth,
                             eomThreadData.statementEndMonth,
                             eomThreadData.statementEOMReport.Count,
                             (App.myGlobals.customerList.Count - eomThreadData.statementEOMReport.Count),
                             App.myGlobals.session.ActiveSessionId));

                        eom.Dispatcher.BeginInvoke(new Action(() =>
                             {
                                 eom.UpdateProgress(eomThreadData.statementEOMReport.Count + " Out of " + App.myGlobals.customerList.Count + " Customers done.");
                             }));
                    }
                    else
                    {
                        eomThreadData.statementEOMReport.InsertRange(eomThreadData.statementEOMReport.Count, App.WCFClient.getEndOfMonthReport(
                             App.myGlobals.currentCompanyConfig.InspectionCompanyId,
                             eomThreadData.statementStartMonth,
                             eomThreadData.statementEndMonth,
                             eomThreadData.statementEOMReport.Count,
                             numToGet,
                             App.myGlobals.session.ActiveSessionId));

                        eom.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                eom.UpdateProgress(eomThreadData.statementEOMReport.Count + " Out of " + App.myGlobals.customerList.Count + " Customers done.");
                            }));
                    }
                }
                while (eomThreadData.statementEOMReport.Count != App.myGlobals.customerList.Count && eomThreadData.statementEOMReport.Count > before);


                // Customers whose start balance, charges and payments are all zero are left out,
                // so their stored start balances are not touched.
                eomThreadData.statementEOMReport = eomThreadData.statementEOMReport.Where(x => x.StartBalance != 0 || x.Charges != 0 || x.Payments != 0).ToList();

                // One-based position shown in progress text; it advances only after a customer's
                // save succeeds.
                var count = 1;
                
                foreach (endMonthReport endMonth in eomThreadData.statementEOMReport)
                {
                    try
                    {
                        eom.Dispatcher.BeginInvoke(new Action(() =>
                       {
                           eom.UpdateProgress2(count + " Out of " + eomThreadData.statementEOMReport.Count() + " Customers updated.");
                       }));

                        // The period's final balance becomes the customer's start balance for the
                        // next period.
                        var newStart = endMonth.FinalBalance;
                        decimal? returnedBalance = null;
                        int tryCount = 0;
                        // Retries until the service returns a balance equal to newStart. Failed
                        // calls are logged and retried at once, with no attempt limit, so this
                        // loop ends only on a matching reply.
                        while (true)
                        {
                            try
                            {
                                tryCount++;
                                // The first attempt runs without a message; later attempts show
                                // their number.
                                if (tryCount > 1)
                                {
                                    eom.Dispatcher.BeginInvoke(new Action(() =>
                                        {
                                            eom.UpdateProgress2("Updating Customer - Attempt " + tryCount.ToString());
                                        }));
                                }
                                returnedBalance = App.WCFClient.saveCustomerByInt(endMonth.CustId, newStart, eomThreadData.statementStartMonth, eomThreadData.statementEndMonth, App.myGlobals.session.ActiveSessionId);
                            }
                            catch (Exception ex1)
                            {
                                App.myGlobals.logger.LogCritical("EOM ERROR Updating Start Balance: " + ex1.ToString());
                                eom.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    eom.UpdateProgress2("Error updating customer. Retrying " + tryCount.ToString());
                                }));
                            }

                            // A call that throws leaves returnedBalance at its previous value,
                            // which is null until some call returns.
                            if (returnedBalance != null && returnedBalance == newStart)
                                break;
                        }

                        count++;
                    }
                    catch (Exception ex)
                    {
                        App.myGlobals.logger.LogCritical("EOM ERROR Advancing month: " + ex.ToString());
                    }
                }
                
                // Reported as "Finished" even when some customers reached the per-customer catch
                // above.
                eom.Dispatcher.BeginInvoke(new Action(() =>
                {
                    eom.AdavanceMonthComplete("Finished");
                }));
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("Error in EOM Report Thread: AdvanceMonth():\r\n" + ex.ToString());
                eom.Dispatcher.BeginInvoke(new Action(() =>
                {
                    eom.AdavanceMonthComplete("Error");
                }));
            }
        }

        public EndOfMonthThreadData eomThreadData;
        public EndofMonth eom;
        public radProgress progess;
        public List<EMTaxData> TaxDataTable;
    }
}
