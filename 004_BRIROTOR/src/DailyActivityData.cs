/*
 * Holds one row of the daily activity report, with the fee amount kept as text and the activity
 * date as a DateTime.
 */
using System;

namespace BRIROTOR
{
    public class DailyActivityData
    {
        public long transCode { get; set; }
        public string panTix { get; set; }
        public string cert { get; set; }
        public string customer { get; set; }
        public string identification { get; set; }
        public string grain { get; set; }

        public string feeDescription { get; set; }
        public string Amount { get; set; }

        public DateTime date { get; set; }

        public string userfee { get; set; }
    }
}
