/*
 * Plain holder for state shared with the upload thread: queues of pending, failed, proofed,
 * printed and notification work, the thread itself, its alive flag that App clears on fatal
 * errors, a saved count and status flags.
 */
using System.Collections.Generic;
using System.Threading;
using POCO_Entities;

namespace BRIROTOR
{
    public class UploadThreadData
    {
        public Queue<Inspection> saveQueue;
        public Thread uploadThread;
        public bool isUploadThreadAlive;
        public long savedInspectionCount;
        public bool isError;
        public Queue<Inspection> errorQueue;
        public bool tryingToSave;
        public Queue<List<long>> updateProofedListQueue;
        public Queue<List<long>> updatePrintedListQueue;
        public Queue<Dictionary<string, Dictionary<int, List<int>>>> notificationQueue;
    }
}
