using System;

namespace BRIROTOR
{
    /// <summary>
    /// One row of the customer search list: the customer config's id and the text shown for it.
    /// </summary>
    public class CustomerSimpleDisplay
    {
        public int CustId { get; set; }
        public Nullable<int> Number { get; set; }
        public string Name { get; set; }
        public string Location { get; set; }
        public string Address { get; set; }
        public string Phone { get; set; }
    }
}
