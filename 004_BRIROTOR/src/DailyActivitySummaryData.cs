/*
 * Holds one fee line of the daily activity summary, with quantity and price as text and the amount
 * as a decimal.
 */
namespace BRIROTOR
{
    public class DailyActivitySummaryData
    {
        public long transCode { get; set; }
        public string feeDescription { get; set; }
        public string qty { get; set; }
        public string price { get; set; }
        public decimal Amount { get; set; }
        public string feeUnits { get; set; }
       
    }
}
