/*
 * Holds one inspection's customer, consignee and result-delivery details. Only isEmail and isFax
 * raise PropertyChanged when set, so bound views refresh for those two flags alone; every other
 * property is a plain auto-property that notifies no one.
 */
using System.ComponentModel;
using System.Linq;

namespace POCO_Entities
{
    /// <summary>
    /// Data required from database when 3rd party companies emails/faxes inspection lab results
    /// </summary>
    public class ResultsEmailInspection : INotifyPropertyChanged
    {
        /// <summary>
        /// Backing fields for the two notifying flags. Both start false.
        /// </summary>
        private bool _isEmail, _isFax;


        public long CustomerConfigId { get; set; }

        public string CustomerName { get; set; }

        public int CustomerId { get; set; }

        public string PreferredResults { get; set; }

        public string PreferredConsigneeResults { get; set; }

        public int InspectionCompanyId { get; set; }

        public int? ConsigneeId { get; set; }

        public string ConsigneeName { get; set; }

        public long? ConsigneeResultsSentLogId { get; set; }

        public long? ResultsSentLogId { get; set; }

        public bool isEmail
        {
            get
            {
                return _isEmail;
            }
            set
            {
                _isEmail = value;
                // Raised on every set, even when the value is unchanged. The string must match the
                // property name exactly, because listeners match on it.
                OnPropertyChanged("isEmail");
            }
        }


        public bool isFax
        {
            get
            {
                return _isFax;
            }
            set
            {
                _isFax = value;
                OnPropertyChanged("isFax");
            }
        }

        public int InspectionId { get; set; }

        public string ServicePointName { get; set; }

        public string PermitNumber { get; set; }

        public string ACC { get; set; }

        public string PanTicketNumber { get; set; }

        public string Grade { get; set; }



        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate first means a handler removed after the null check cannot leave
            // a null reference to invoke.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
