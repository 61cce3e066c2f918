/*
 * Holds the state shared between an email/fax page and its worker thread: the target IDs and ID
 * lists going in, the texts and sent-log lists coming back, and the thread handles with their
 * alive flags.
 */
using System.Collections.Generic;
using System.Threading;
using POCO_Entities;

namespace BRIROTOR
{
    public class SendEmailAndFaxesThreadData
    {
        //***********************************
        //Thread based class for email and fax page
        public int customerID;
        public int consigneeID;

        /// <summary>
        /// Filled by the page before the worker starts; the worker only reads these lists.
        /// </summary>
        public List<int> emailList;
        public List<int> faxList;
        public List<int> deleteList;
        public string emailText;
        public string faxText;
        public bool isThreadAlive;
        public Thread emailFaxThread;

        public List<ResultSentLog> resultsList;
        public List<ConsigneeResultSentLog> consgineeResultsList;
        public bool isResendEmailFaxThreadAlive;
        public Thread resendEmailFaxThread;
    }
}
