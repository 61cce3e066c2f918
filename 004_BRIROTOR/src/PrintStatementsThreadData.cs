/*
 * Holds the inputs and working state for one statement-printing run: the statement and print-data
 * lists, the chosen customers, the date range, the printable area, the email flag with its summary
 * text, the worker thread with its alive flag, and the printer settings.
 */
using POCO_Entities;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Drawing.Printing;

namespace BRIROTOR
{
    public class PrintStatementsThreadData
    {
        public List<Statement> reportList;
        public List<PrintStatementData> dataList;
        public List<CustomerConfig> selectedCustomers;
        public DateTime startDateTime, endDateTime, statementDate;
        public double PrintableAreaHeight, PrintableAreaWidth;
        public bool emailBool;
        /// <summary>
        /// Starts with a fixed prefix that names follow; nothing in this class adds to it.
        /// </summary>
        public string emailSent = "Email statements sent for: ";
        public bool isThreadAlive;
        public Thread printStatementsThread;
        public string panticketText;
        public PrinterSettings settings;
    }
}
