/*
 * Display row that pairs a customer config and a payment with flat name, date, check, amount and
 * customer-number values; Date may be null.
 */
using System;
using POCO_Entities;

namespace BRIROTOR
{
   public class PaymentHistoryData
   {
      public CustomerConfig custConfig { get; set; }
      public Payment payment { get; set; }
      public string Name { get; set; }
      public DateTime? Date { get; set; }
      public string Check { get; set; }
      public decimal Amount { get; set; }
      public int CustNumber { get; set; }
   }
}
