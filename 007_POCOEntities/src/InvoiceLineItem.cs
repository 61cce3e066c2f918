/*
 * Holds one invoice charge: name, date, quantity, price, total, units, user-fee and obsolete
 * flags, sales tax and display date, linked to an ACCAbbreviation, a FeeDefinition and an Invoice.
 * Each link pairs an id property with a reference. The three fixups keep the parent's
 * InvoiceLineItems collection and the id in step with the reference. None of the fixups clears its
 * id when the reference is set to null, so an unlinked item still carries the last parent key.
 * TotalAmount and SalesTax are stored as given and not computed from Quantity or Price.
 */
using System;
using System.Data.Objects.DataClasses;
using System.Linq;

namespace POCO_Entities
{
    public class InvoiceLineItem 
    {
        #region Primitive Properties
    
        public virtual long InvoiceLineItemId { get; set; }
        public virtual string Name { get; set; }
        public virtual System.DateTime Date { get; set; }
        public virtual decimal TotalAmount { get; set; }
        public virtual decimal Quantity { get; set; }
        public virtual decimal Price { get; set; }
        public virtual string Identification { get; set; }
        public virtual string Description { get; set; }
        public virtual string Units { get; set; }
        public virtual bool BoolUserFee { get; set; }
        public virtual Nullable<decimal> UserFeeAmount { get; set; }
        public virtual bool BoolObsolete { get; set; }
        /// <summary>
        /// A new key that disagrees with the attached ACCAbbreviation drops that reference and its
        /// collection entry before the field is stored.
        /// </summary>
        public virtual long ACCAbbreviationId
        {
            get { return _aCCAbbreviationId; }
            set
            {
                if (_aCCAbbreviationId != value)
                {
                    if (ACCAbbreviation != null && ACCAbbreviation.ACCAbbreviationId != value)
                    {
                        ACCAbbreviation = null;
                    }
                    _aCCAbbreviationId = value;
                }
            }
        }
        public virtual int FeeDefinitionId
        {
            get { return _feeDefinitionId; }
            set
            {
                if (_feeDefinitionId != value)
                {
                    if (FeeDefinition != null && FeeDefinition.FeeDefinitionId != value)
                    {
                        FeeDefinition = null;
                    }
                    _feeDefinitionId = value;
                }
            }
        }
        /// <summary>
        /// Example: the item is linked to invoice 4, then InvoiceId = 9. Invoice becomes null and
        /// FixupInvoice removes the item from invoice 4's collection; that invoice's handler sees
        /// Invoice already null and leaves it, and the field becomes 9. Assigning 4 again only
        /// stores 4; the reference is not restored.
        /// </summary>
        public virtual long InvoiceId
        {
            get { return _invoiceId; }
            set
            {
                if (_invoiceId != value)
                {
                    if (Invoice != null && Invoice.InvoiceId != value)
                    {
                        Invoice = null;
                    }
                    _invoiceId = value;
                }
            }
        }
        /// <summary>
        /// Backed by _salesTax with no extra logic; the value is stored as given.
        /// </summary>
        public virtual decimal SalesTax
        {

            get
            {
                return _salesTax;
            }
            set
            {
                _salesTax = value;
            }
        }
        public virtual Nullable<System.DateTime> DisplayDate { get; set; }

        #endregion
        #region Navigation Properties
    
        private long _aCCAbbreviationId;
        private int _feeDefinitionId;
        private long _invoiceId;
        private ACCAbbreviation _aCCAbbreviation;
        private decimal _salesTax;
        public virtual ACCAbbreviation ACCAbbreviation
        {
            get { return _aCCAbbreviation; }
            set
            {
                if (!ReferenceEquals(_aCCAbbreviation, value))
                {
                    var previousValue = _aCCAbbreviation;
                    _aCCAbbreviation = value;
                    FixupACCAbbreviation(previousValue);
                }
            }
        }
        private FeeDefinition _feeDefinition;
    
        public virtual FeeDefinition FeeDefinition
        {
            get { return _feeDefinition; }
            set
            {
                if (!ReferenceEquals(_feeDefinition, value))
                {
                    var previousValue = _feeDefinition;
                    _feeDefinition = value;
                    FixupFeeDefinition(previousValue);
                }
            }
        }
        private Invoice _invoice;
    
        /// <summary>
        /// The reference comparison ends the round trip through Invoice.InvoiceLineItems: when the
        /// invoice's handler sets this property to the same invoice, nothing runs again.
        /// </summary>
        public virtual Invoice Invoice
        {
            get { return _invoice; }
            set
            {
                if (!ReferenceEquals(_invoice, value))
                {
                    var previousValue = _invoice;
                    _invoice = value;
                    FixupInvoice(previousValue);
                }
            }
        }

        #endregion
        #region Association Fixup
    
        /// <summary>
        /// Moves this item from the previous abbreviation's InvoiceLineItems to the new one's and
        /// copies its key; the Contains checks keep repeated calls from adding it twice.
        /// </summary>
        private void FixupACCAbbreviation(ACCAbbreviation previousValue)
        {
            if (previousValue != null && previousValue.InvoiceLineItems.Contains(this))
            {
                previousValue.InvoiceLineItems.Remove(this);
            }
    
            if (ACCAbbreviation != null)
            {
                if (!ACCAbbreviation.InvoiceLineItems.Contains(this))
                {
                    ACCAbbreviation.InvoiceLineItems.Add(this);
                }
                if (ACCAbbreviationId != ACCAbbreviation.ACCAbbreviationId)
                {
                    ACCAbbreviationId = ACCAbbreviation.ACCAbbreviationId;
                }
            }
        }
    
        private void FixupFeeDefinition(FeeDefinition previousValue)
        {
            if (previousValue != null && previousValue.InvoiceLineItems.Contains(this))
            {
                previousValue.InvoiceLineItems.Remove(this);
            }
    
            if (FeeDefinition != null)
            {
                if (!FeeDefinition.InvoiceLineItems.Contains(this))
                {
                    FeeDefinition.InvoiceLineItems.Add(this);
                }
                if (FeeDefinitionId != FeeDefinition.FeeDefinitionId)
                {
                    FeeDefinitionId = FeeDefinition.FeeDefinitionId;
                }
            }
        }
    
        /// <summary>
        /// Adding to Invoice.InvoiceLineItems fires that invoice's handler, which sets Invoice to
        /// the same object and so returns at once; InvoiceId is copied afterwards. Example: setting
        /// Invoice to an invoice with key 15 makes InvoiceId 15, with the item listed once.
        /// </summary>
        private void FixupInvoice(Invoice previousValue)
        {
            if (previousValue != null && previousValue.InvoiceLineItems.Contains(this))
            {
                previousValue.InvoiceLineItems.Remove(this);
            }
    
            if (Invoice != null)
            {
                if (!Invoice.InvoiceLineItems.Contains(this))
                {
                    Invoice.InvoiceLineItems.Add(this);
                }
                if (InvoiceId != Invoice.InvoiceId)
                {
                    InvoiceId = Invoice.InvoiceId;
                }
            }
        }

        #endregion
    }
}
