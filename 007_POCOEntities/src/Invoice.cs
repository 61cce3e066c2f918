/*
 * Holds one invoice: customer, service point, an optional inspection, posting date, totals and its
 * line items. Each parent link pairs an id property with a reference. Setting a reference runs a
 * fixup that updates the parent's Invoices collection and the id, and setting a mismatched id
 * detaches the reference. The InvoiceLineItems collection is created on demand, and its change
 * handler sets or clears each line item's Invoice, which in turn updates the item's InvoiceId.
 * Clone builds a new invoice sharing the same customer, service point and line items.
 */
using System;
using System.Collections.Specialized;
using System.Data.Objects.DataClasses;
using System.Linq;

namespace POCO_Entities
{
    public class Invoice : ICloneable
    {
        #region Primitive Properties
    
        public virtual long InvoiceId { get; set; }
        /// <summary>
        /// Nullable, so an invoice may have no inspection. Raising _settingFK around the body lets
        /// FixupInspection tell this setter's detach apart from a direct Inspection = null; only
        /// the direct case also sets InspectionId to null.
        /// </summary>
        public virtual Nullable<int> InspectionId
        {
            get { return _inspectionId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_inspectionId != value)
                    {
                        if (Inspection != null && Inspection.InspectionId != value)
                        {
                            Inspection = null;
                        }
                        _inspectionId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        public virtual int CustomerId
        {
            get { return _customerId; }
            set
            {
                // The flag is raised here too and lowered in finally, but FixupCustomer has no
                // else branch, so a customer cleared either way leaves CustomerId unchanged.
                try
                {
                    _settingFK = true;
                    if (_customerId != value)
                    {
                        if (Customer != null && Customer.CustomerId != value)
                        {
                            Customer = null;
                        }
                        _customerId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        public virtual Nullable<System.DateTime> DateOfPost { get; set; }
        public virtual Nullable<decimal> InvoiceTotal { get; set; }
        public virtual int ServicePointId
        {
            get { return _servicePointId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_servicePointId != value)
                    {
                        if (ServicePoint != null && ServicePoint.ServicePointId != value)
                        {
                            ServicePoint = null;
                        }
                        _servicePointId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        /// <summary>
        /// Plain wrapper over _salesTaxTotal. It is not derived from the line items' SalesTax
        /// values, and Clone does not copy it.
        /// </summary>
        public virtual Nullable<decimal> SalesTaxTotal
        {
            get { return _salesTaxTotal; }
            set { _salesTaxTotal = value; }
        }

        #endregion
        #region Navigation Properties

        private Nullable<int> _inspectionId;
        private int _customerId;
        private int _servicePointId;
        /// <summary>
        /// Starts at 0 rather than null, so a new invoice reports a zero tax total until one is
        /// assigned; InvoiceTotal has no such default and starts null.
        /// </summary>
        private Nullable<decimal> _salesTaxTotal = 0m;
        private Inspection _inspection;
    
        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }
        private Customer _customer;
    
        public virtual Customer Customer
        {
            get { return _customer; }
            set
            {
                if (!ReferenceEquals(_customer, value))
                {
                    var previousValue = _customer;
                    _customer = value;
                    FixupCustomer(previousValue);
                }
            }
        }
        private FixupCollection<InvoiceLineItem> _invoiceLineItems;
    
        /// <summary>
        /// Never null on read, because a fresh collection with FixupInvoiceLineItems attached is
        /// created on first access. Assigning a different collection detaches the handler from the
        /// old one and attaches it to the new one; items already in the new collection are not
        /// re-pointed.
        /// </summary>
        public virtual FixupCollection<InvoiceLineItem> InvoiceLineItems
        {
            get
            {
                if (_invoiceLineItems == null)
                {
                    var newCollection = new FixupCollection<InvoiceLineItem>();
                    newCollection.CollectionChanged += FixupInvoiceLineItems;
                    _invoiceLineItems = newCollection;
                }
                return _invoiceLineItems;
            }
            set
            {
                if (!ReferenceEquals(_invoiceLineItems, value))
                {
                    var previousValue = _invoiceLineItems;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInvoiceLineItems;
                    }
                    _invoiceLineItems = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupInvoiceLineItems;
                    }
                }
            }
        }
        private ServicePoint _servicePoint;
        private bool _settingFK;
    
        public virtual ServicePoint ServicePoint
        {
            get { return _servicePoint; }
            set
            {
                if (!ReferenceEquals(_servicePoint, value))
                {
                    var previousValue = _servicePoint;
                    _servicePoint = value;
                    FixupServicePoint(previousValue);
                }
            }
        }

        #endregion
        #region Association Fixup
    
        /// <summary>
        /// Example: inspection 40 is attached, then Inspection is set to null directly. The invoice
        /// leaves inspection 40's Invoices and, because no id setter is running, InspectionId
        /// becomes null. If InspectionId is instead set to 41, that setter nulls the reference with
        /// _settingFK raised, so the else branch is skipped and 41 is stored.
        /// </summary>
        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && previousValue.Invoices.Contains(this))
            {
                previousValue.Invoices.Remove(this);
            }
    
            if (Inspection != null)
            {
                if (!Inspection.Invoices.Contains(this))
                {
                    Inspection.Invoices.Add(this);
                }
                if (InspectionId != Inspection.InspectionId)
                {
                    InspectionId = Inspection.InspectionId;
                }
            }
            else if (!_settingFK)
            {
                InspectionId = null;
            }
        }
    
        /// <summary>
        /// Same steps as FixupInspection without the else branch, so clearing Customer leaves
        /// CustomerId at its last value.
        /// </summary>
        private void FixupCustomer(Customer previousValue)
        {
            if (previousValue != null && previousValue.Invoices.Contains(this))
            {
                previousValue.Invoices.Remove(this);
            }
    
            if (Customer != null)
            {
                if (!Customer.Invoices.Contains(this))
                {
                    Customer.Invoices.Add(this);
                }
                if (CustomerId != Customer.CustomerId)
                {
                    CustomerId = Customer.CustomerId;
                }
            }
        }
    
        /// <summary>
        /// Clearing ServicePoint likewise keeps ServicePointId.
        /// </summary>
        private void FixupServicePoint(ServicePoint previousValue)
        {
            if (previousValue != null && previousValue.Invoices.Contains(this))
            {
                previousValue.Invoices.Remove(this);
            }
    
            if (ServicePoint != null)
            {
                if (!ServicePoint.Invoices.Contains(this))
                {
                    ServicePoint.Invoices.Add(this);
                }
                if (ServicePointId != ServicePoint.ServicePointId)
                {
                    ServicePointId = ServicePoint.ServicePointId;
                }
            }
        }
    
        /// <summary>
        /// Example: line item L on invoice A is added to invoice B's collection. The handler sets
        /// L.Invoice = B, whose fixup removes L from A's collection. A's handler then sees L
        /// already points at B and leaves it, and L.InvoiceId becomes B's key. Removing L from B
        /// clears L.Invoice only if it still points at B, and L keeps its InvoiceId.
        /// </summary>
        private void FixupInvoiceLineItems(object sender, EventArgs e)
        {
            if (e is NotifyCollectionChangedEventArgs )
            {
                if (((NotifyCollectionChangedEventArgs)e).NewItems != null)
                {
                    foreach (InvoiceLineItem item in ((NotifyCollectionChangedEventArgs)e).NewItems)
                    {
                        item.Invoice = this;
                    }
                }
    
                if (((NotifyCollectionChangedEventArgs)e).OldItems != null)
                {
                    foreach (InvoiceLineItem item in ((NotifyCollectionChangedEventArgs)e).OldItems)
                    {
                        if (ReferenceEquals(item.Invoice, this))
                        {
                            item.Invoice = null;
                        }
                    }
                }
            }
        }

        #endregion
        #region ICloneable methods
        object ICloneable.Clone()
        {
            return Clone();

        }

        /// <summary>
        /// Copies references, not new parent or item objects, and keeps the source's InvoiceId.
        /// Setting Customer and ServicePoint runs their fixups, which add the copy to those
        /// parents' Invoices collections. The copy gets InspectionId but no Inspection reference,
        /// and SalesTaxTotal stays at its initial 0.
        /// </summary>
        public Invoice Clone()
        {
            Invoice newEntity = new Invoice();
                       
            newEntity.Customer = this.Customer;
            newEntity.CustomerId = this.CustomerId;
            newEntity.DateOfPost = this.DateOfPost;
            newEntity.InspectionId = this.InspectionId;
            newEntity.InvoiceId = this.InvoiceId ;
            // The clone gets its own collection holding the same items. It is filled before the
            // clone's handler is hooked on, so the items keep pointing at this invoice.
            var lineItems = new FixupCollection<InvoiceLineItem>();
            foreach (var item in this.InvoiceLineItems) lineItems.Add(item);
            newEntity.InvoiceLineItems = lineItems;
            newEntity.InvoiceTotal = this.InvoiceTotal;
            newEntity.ServicePoint = this.ServicePoint;
            newEntity.ServicePointId = this.ServicePointId;

            return newEntity;
        }


        #endregion

   
    }
}
