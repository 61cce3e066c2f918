/*
 * Runs the send and resend work of the email and fax pages on a worker thread, calling the WCF
 * client with the ID lists held in a shared SendEmailAndFaxesThreadData object and writing the
 * returned texts back into it. Each worker method ends by queuing a completion call on the owning
 * page's Dispatcher, so the page should read emailText, faxText or the result lists only once that
 * callback runs. Which page field is set depends on the constructor used: the two overview sends
 * need the send page, and the data fetch needs the resend page.
 */
using System;
using System.Linq;
using POCO_Entities;

namespace BRIROTOR
{
    public class SendEmailAndFaxesThread
    {
        #region Public fields
        /// <summary>
        /// Shared with the page that starts the thread; this class reads its IDs and lists and
        /// writes its texts and result lists.
        /// </summary>
        public SendEmailAndFaxesThreadData emailAndFaxThreadData;
        /// <summary>
        /// Set only by the first constructor and left null by the second, so OverviewSend and
        /// ConsigneeOverviewSend need an instance built with that constructor.
        /// </summary>
        public ContentPages.SendEmailsandFaxes emailsAndFaxesPage;
        /// <summary>
        /// Set only by the second constructor; GetResendEmailsAndFaxesData posts its completion
        /// here.
        /// </summary>
        public ContentPages.ResendEmailsAndFaxes resendEmailsAndFaxesPage;
        #endregion

        #region Constructors
        public SendEmailAndFaxesThread(SendEmailAndFaxesThreadData data, ContentPages.SendEmailsandFaxes classInstance)
        {
            emailAndFaxThreadData = data;
            emailsAndFaxesPage = classInstance;
        }

        public SendEmailAndFaxesThread(SendEmailAndFaxesThreadData data, ContentPages.ResendEmailsAndFaxes classInstance)
        {
            emailAndFaxThreadData = data;
            resendEmailsAndFaxesPage = classInstance;
        }
        #endregion

        #region Events and Methods
        #region Thread Methods
        //***********************************
        //Done by a thread
        public void OverviewSend()
        {
            // Reused for each of the up to three timed service calls below; each elapsed span is
            // logged through the main window's ToPrettyFormat.
            DateTime start, end;

            // These counts are logged before the customerID check, so all three lists must be
            // non-null even when nothing ends up being sent.
            App.myGlobals.logger.LogDebug("Email/Fax Thread - Email Count: " + emailAndFaxThreadData.emailList.Count);
            App.myGlobals.logger.LogDebug("Email/Fax Thread - Fax Count: " + emailAndFaxThreadData.faxList.Count);
            App.myGlobals.logger.LogDebug("Email/Fax Thread - Deleted Count: " + emailAndFaxThreadData.deleteList.Count);

            // Cleared first so that an empty list or a failed call leaves blank text instead of
            // text from an earlier run on the same data object.
            emailAndFaxThreadData.emailText = "";
            emailAndFaxThreadData.faxText = "";

            // A customerID of zero skips both sends; if no deletes are queued either, the method
            // goes straight to the Finished callback.
            if (emailAndFaxThreadData.customerID != 0)
            {
                start = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: OverviewSendBtn_Click: send items to wcf - SendEmailInspectionList");
                try
                {
                    // An empty email list makes no service call, so emailText stays empty. The
                    // three trailing flags mark the kind of list, and for email they are true,
                    // false, false.
                    if (emailAndFaxThreadData.emailList.Count > 0)
                        emailAndFaxThreadData.emailText = App.WCFClient.SendEmailInspectionList(emailAndFaxThreadData.emailList, "customer", emailAndFaxThreadData.customerID, true, false, false, App.myGlobals.session.ActiveSessionId);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogStatus("SendEmailsandFaxes: OverviewSendBtn_Click: (thread) Failed to send emails! reason: " + ex.Message);
                    App.myGlobals.logger.LogError("Error in SendEmailsAndFaxes Thread: OverViewSend():\r\n" + ex.ToString());
                    // BeginInvoke queues the callback on the page's UI thread and returns at once,
                    // so this thread carries on to the timing log and the fax step.
                    emailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        emailsAndFaxesPage.OverviewSendComplete("Error");
                    }));
                }
                end = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: OverviewSendBtn_Click: response received - SendEmailInspectionList completed - time to finish: " + App.myGlobals.BRIROTORMainWindow.ToPrettyFormat(end - start));

                start = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: OverviewSendBtn_Click: send items to wcf - SendFaxInspectionList");
                try
                {
                    // Same service call as the email step, but with the flags false, true, false
                    // marking the list as faxes; the returned text goes to faxText.
                    if (emailAndFaxThreadData.faxList.Count > 0)
                        emailAndFaxThreadData.faxText = App.WCFClient.SendEmailInspectionList(emailAndFaxThreadData.faxList, "customer", emailAndFaxThreadData.customerID, false, true, false, App.myGlobals.session.ActiveSessionId);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogStatus("SendEmailsandFaxes: OverviewSendBtn_Click: (thread) Failed to send emails! reason: " + ex.Message);
                    App.myGlobals.logger.LogError("Error in SendEmailsAndFaxes Thread: OverViewSend():\r\n" + ex.ToString());
                    emailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        emailsAndFaxesPage.OverviewSendComplete("Error");
                    }));
                }
                end = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: OverviewSendBtn_Click: response received - SendFaxInspectionList completed - time to finish: " + App.myGlobals.BRIROTORMainWindow.ToPrettyFormat(end - start));
            }
            
            // Deleted items are sent in their own call with the third flag set, only when a
            // customer is chosen and the list is non-empty; the text this call returns is not
            // kept.
            if (emailAndFaxThreadData.customerID != 0 && emailAndFaxThreadData.deleteList.Count > 0)
            {
                start = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: OverviewSendBtn_Click: send deleted items to wcf - SendEmailInspectionList");
                try
                {
                    App.WCFClient.SendEmailInspectionList(emailAndFaxThreadData.deleteList, "customer", emailAndFaxThreadData.customerID, false, false, true, App.myGlobals.session.ActiveSessionId);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogStatus("SendEmailsandFaxes: OverviewSendBtn_Click: (thread) Failed to send emails! reason: " + ex.Message);
                    App.myGlobals.logger.LogError("Error in SendEmailsAndFaxes Thread: OverViewSend():\r\n" + ex.ToString());
                    emailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        emailsAndFaxesPage.OverviewSendComplete("Error");
                    }));
                }
                end = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: OverviewSendBtn_Click: response received - SendEmailInspectionList completed - time to finish: " + App.myGlobals.BRIROTORMainWindow.ToPrettyFormat(end - start));
            }

            // Queued after all steps, so OverviewSendComplete runs on the UI thread once emailText
            // and faxText hold their final values.
            emailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
            {
                emailsAndFaxesPage.OverviewSendComplete("Finished");
            }));
        }

        /// <summary>
        /// Follows the same three-step sequence as OverviewSend, but is keyed on consigneeID, tags
        /// the lists "consignee" for the service, and reports through ConsigneeOverviewSendComplete
        /// on the send page.
        /// </summary>
        public void ConsigneeOverviewSend()
        {
            DateTime start, end;
            emailAndFaxThreadData.emailText = "";
            emailAndFaxThreadData.faxText = "";

            // A consigneeID of zero skips the email and fax sends, leaving both texts empty.
            if (emailAndFaxThreadData.consigneeID != 0)
            {
                start = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: send items to wcf - SendEmailInspectionList");
                try
                {
                    if (emailAndFaxThreadData.emailList.Count > 0)
                        emailAndFaxThreadData.emailText = App.WCFClient.SendEmailInspectionList(emailAndFaxThreadData.emailList, "consignee", emailAndFaxThreadData.consigneeID, true, false, false, App.myGlobals.session.ActiveSessionId);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: (thread) Sending emails failed! Reason: " + ex.Message);
                    App.myGlobals.logger.LogError("Error in SendEmailsAndFaxes Thread: ConsigneeOverViewSend(): (thread)\r\n" + ex.ToString());
                    emailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        emailsAndFaxesPage.ConsigneeOverviewSendComplete("Error");
                    }));
                }
                end = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: response received - SendEmailInspectionList completed - time to finish: " + App.myGlobals.BRIROTORMainWindow.ToPrettyFormat(end - start));

                start = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: send items to wcf - SendFaxInspectionList");
                try
                {
                    if (emailAndFaxThreadData.faxList.Count > 0)
                        emailAndFaxThreadData.faxText = App.WCFClient.SendEmailInspectionList(emailAndFaxThreadData.faxList, "consignee", emailAndFaxThreadData.consigneeID, false, true, false, App.myGlobals.session.ActiveSessionId);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: (thread) Sending emails failed! Reason: " + ex.Message);
                    App.myGlobals.logger.LogError("Error in SendEmailsAndFaxes Thread: ConsigneeOverViewSend(): (thread)\r\n" + ex.ToString());
                    emailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        emailsAndFaxesPage.ConsigneeOverviewSendComplete("Error");
                    }));
                }
                end = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: response received - SendFaxInspectionList completed - time to finish: " + App.myGlobals.BRIROTORMainWindow.ToPrettyFormat(end - start));
            }

            // Deletes go out only when a consignee is set and at least one deleted ID is queued.
            if (emailAndFaxThreadData.consigneeID != 0 && emailAndFaxThreadData.deleteList.Count > 0)
            {
                start = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: send deleted items to wcf - SendEmailInspectionList");
                try
                {
                    App.WCFClient.SendEmailInspectionList(emailAndFaxThreadData.deleteList, "consignee", emailAndFaxThreadData.consigneeID, false, false, true, App.myGlobals.session.ActiveSessionId);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogStatus("SendEmailsandFaxes: ConsigneeOverviewSendBtn_Click: (thread) Failed to send emails! reason: " + ex.Message);
                    App.myGlobals.logger.LogError("Error in SendEmailsAndFaxes Thread: ConsigneeOverViewSend():\r\n" + ex.ToString());
                    emailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        emailsAndFaxesPage.ConsigneeOverviewSendComplete("Error");
                    }));
                }
                end = DateTime.Now;
                App.myGlobals.logger.LogStatus("SendEmailsandFaxes.xaml.cs: ConsigneeOverviewSendBtn_Click: response received - SendEmailInspectionList completed - time to finish: " + App.myGlobals.BRIROTORMainWindow.ToPrettyFormat(end - start));
            }

            emailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
            {
                emailsAndFaxesPage.ConsigneeOverviewSendComplete("Finished");
            }));
        }

        /// <summary>
        /// Loads the customer and consignee sent logs for the current inspection company and
        /// session into the shared data, then signals the resend page through GetDataComplete.
        /// </summary>
        public void GetResendEmailsAndFaxesData()
        {
            try
            {
                emailAndFaxThreadData.resultsList = App.WCFClient.GetResultSentLogs(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                // Runs only if the first call succeeded; an exception from either call lands in
                // the catch, and any list not yet assigned keeps its previous value.
                emailAndFaxThreadData.consgineeResultsList = App.WCFClient.GetConsigneeResultSentLogs(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("Error in SendEmailsAndFaxes Thread (resend page): GetResendEmailsAndFaxesData():\r\n" + ex.ToString());
                resendEmailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
                {
                    resendEmailsAndFaxesPage.GetDataComplete("Error");
                }));
            }

            resendEmailsAndFaxesPage.Dispatcher.BeginInvoke((Action)(() =>
            {
                resendEmailsAndFaxesPage.GetDataComplete("Finished");
            }));
        }
        #endregion
        #endregion
    }
}
