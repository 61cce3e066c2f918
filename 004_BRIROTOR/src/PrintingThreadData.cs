/*
 * Holds the state that the printing loop shares with the code that feeds it: the pending and
 * failed inspection queues, the thread, and the stop and progress flags.
 */
using System.Collections.Generic;
using POCO_Entities;
using System.Threading;

using BRIROTOR;
using O2S.Components.PDFRender4NET.Printing;

namespace BRIROTOR
{
    public class PrintingThreadData
    {
        public Queue<Inspection> printQueue;
        public Thread printingThread;
        public bool isPrintThreadAlive;
        public bool isError;
        public bool isPrinting;
        public Queue<Inspection> errorQueue;

        /// <summary>
        /// The constructor assigns nothing, so both queues start null and must be set before the
        /// printing loop runs.
        /// </summary>
        public PrintingThreadData()
        {
        }


    }
}
