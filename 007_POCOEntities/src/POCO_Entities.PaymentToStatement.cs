/*
 * Defines entity classes whose references, foreign-key ids and child collections are kept
 * consistent in memory. Setting a single reference stores it and then calls its Fixup method. That
 * method takes the object out of the old parent's collection, adds it to the new parent's, and
 * copies the parent's id into the key property. Each collection property here is a lazily created
 * FixupCollection; its CollectionChanged handler points added items at the owner and clears the
 * reference on removed items that still point at it. Setting a key id that disagrees with the
 * current parent drops that parent first. Properties are virtual, so derived types can override
 * them.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Runtime.CompilerServices;


namespace POCO_Entities
{
    #region Payment

    /// <summary>
    /// Child of one Customer, linked both by CustomerId and by the Customer reference; the setters
    /// below keep the two in step.
    /// </summary>
    public class Payment
    {
        #region Primitive Properties
    
    
        public virtual int PaymentId { get; set; }
        /// <summary>
        /// Changing the id to one that differs from the attached Customer's detaches that Customer
        /// first. Example: Customer has id 7 and CustomerId is set to 9, so Customer becomes null,
        /// this payment leaves the old Payments list, and then the field becomes 9. Setting the
        /// current value does nothing.
        /// </summary>
        public virtual int CustomerId
        {
            get { return _customerId; }
            set
            {		
                if (_customerId != value)
                {
                    if (Customer != null && Customer.CustomerId != value)
                    {
                        Customer = null;
                    }
                    _customerId = value;
                }
            }
        }
        private int _customerId;
    
        public virtual string CheckNumber { get; set; }
        public virtual Nullable<decimal> Amount { get; set; }
        public virtual Nullable<System.DateTime> Date { get; set; }
        
        /// <summary>
        /// Plain wrapper over _boolVoid, which starts as false rather than null, so a new payment
        /// reads as not void until set.
        /// </summary>
        public virtual Nullable<bool> BoolVoid
        {
            get { return _boolVoid; }
            set
            {
                _boolVoid = value;
            }
        }
        private Nullable<bool> _boolVoid = false;
    
        #endregion

        #region Navigation Properties

        /// <summary>
        /// The reference comparison makes reassigning the same object a no-op, which is what ends
        /// the round trip when the parent's collection handler sets this back. The field is written
        /// before FixupCustomer runs, so the fixup already sees the new Customer.
        /// </summary>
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
        private Customer _customer;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Receives the old customer after the field already holds the new one. Setting Customer to
        /// null only removes this payment from the old list; CustomerId keeps its last value
        /// because an int key has no null to fall back to.
        /// </summary>
        private void FixupCustomer(Customer previousValue)
        {
            // Touches the old list only if it still holds this payment, which it does not when the
            // change began with that list's own Remove.
            if (previousValue != null && previousValue.Payments.Contains(this))
            {
                previousValue.Payments.Remove(this);
            }
    
            if (Customer != null)
            {
                // The Contains check keeps this payment from being added twice, for example when
                // the add into Customer.Payments is what led here.
                if (!Customer.Payments.Contains(this))
                {
                    Customer.Payments.Add(this);
                }
                // The key is synced after the link; the CustomerId setter then finds the ids equal
                // and leaves Customer in place.
                if (CustomerId != Customer.CustomerId)
                {
                    CustomerId = Customer.CustomerId;
                }
            }
        }

        #endregion

    }

    #endregion

    #region Product

    /// <summary>
    /// Parent entity that owns a Commodities list and holds no key to another entity here.
    /// </summary>
    [Serializable]
    public class Product
    {
        #region Primitive Properties
    
    
        public virtual long ProductId { get; set; }
        public virtual string Type { get; set; }
        public virtual string Abbreviation { get; set; }
        public virtual bool IsEnabled { get; set; }
        public virtual bool IsActive { get; set; }

        #endregion

        #region Navigation Properties

        /// <summary>
        /// Created on first read and subscribed to FixupCommodities, so the getter never returns
        /// null; after null is assigned, the next read builds a fresh empty list.
        /// </summary>
        public virtual FixupCollection<Commodity> Commodities
        {
            get
            {
                if (_commodities == null)
                {
                    var newCollection = new FixupCollection<Commodity>();
                    newCollection.CollectionChanged += FixupCommodities;
                    _commodities = newCollection;
                }
                return _commodities;
            }
            // Moves the handler from the old collection to the new one, so only the current list
            // drives fixup. Items already inside an assigned collection are not re-pointed; only
            // later adds and removes are.
            set
            {
                if (!ReferenceEquals(_commodities, value))
                {
                    if (_commodities != null)
                    {
                        _commodities.CollectionChanged -= FixupCommodities;
                    }
                    _commodities = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupCommodities;
                    }
                }
            }
        }
        private FixupCollection<Commodity> _commodities;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Runs after the collection has changed. Added commodities get Product set to this
        /// product. A removed commodity is cleared only if it still points here, so one already
        /// moved to another product keeps its new owner. A Clear on FixupCollection arrives as one
        /// Remove event per item, so each cleared commodity is detached.
        /// </summary>
        private void FixupCommodities(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Commodity item in e.NewItems)
                {
                    item.Product = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Commodity item in e.OldItems)
                {
                    if (ReferenceEquals(item.Product, this))
                    {
                        item.Product = null;
                    }
                }
            }
        }

        #endregion

    }

    #endregion

    #region RemarkKeyword

    /// <summary>
    /// Child of an InspectionCompany through InspectionCompanyId, and parent of a Shortcuts list.
    /// </summary>
    public class RemarkKeyword
    {
        #region Primitive Properties
    
    
        public virtual int RemarkKeywordId { get; set; }
        public virtual string Keyword { get; set; }
        public virtual string Remark { get; set; }
        /// <summary>
        /// Same rule as the other key setters: an id different from the attached
        /// InspectionCompany's clears that reference, which takes this keyword out of its
        /// RemarkKeywords, before the new value is stored.
        /// </summary>
        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {		
                if (_inspectionCompanyId != value)
                {
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }
        private int _inspectionCompanyId;

        #endregion

        #region Navigation Properties

        /// <summary>
        /// Write the field, then fix up the collections, as with Payment.Customer; the reference
        /// check stops the cycle when the company's list handler assigns this same object back.
        /// </summary>
        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }
        private InspectionCompany _inspectionCompany;
    
        /// <summary>
        /// Lazily built and wired to FixupShortcuts; replacing the collection moves the
        /// subscription but does not touch the items it already contains.
        /// </summary>
        public virtual FixupCollection<Shortcuts> Shortcuts
        {
            get
            {
                if (_shortcuts == null)
                {
                    var newCollection = new FixupCollection<Shortcuts>();
                    newCollection.CollectionChanged += FixupShortcuts;
                    _shortcuts = newCollection;
                }
                return _shortcuts;
            }
            set
            {
                if (!ReferenceEquals(_shortcuts, value))
                {
                    if (_shortcuts != null)
                    {
                        _shortcuts.CollectionChanged -= FixupShortcuts;
                    }
                    _shortcuts = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupShortcuts;
                    }
                }
            }
        }
        private FixupCollection<Shortcuts> _shortcuts;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Mirrors Payment's customer fixup, but works against InspectionCompany.RemarkKeywords;
        /// clearing the reference keeps the old InspectionCompanyId.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.RemarkKeywords.Contains(this))
            {
                previousValue.RemarkKeywords.Remove(this);
            }
    
            if (InspectionCompany != null)
            {
                if (!InspectionCompany.RemarkKeywords.Contains(this))
                {
                    InspectionCompany.RemarkKeywords.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }
    
        /// <summary>
        /// Completes the link from the parent side. Adding s inserts it first, then this handler
        /// sets s.RemarkKeyword to this keyword. The fixup in Shortcuts then finds s already in
        /// this list, so it adds nothing, and it copies RemarkKeywordId. Any later assignment of
        /// the same keyword hits the reference check and stops.
        /// </summary>
        private void FixupShortcuts(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Shortcuts item in e.NewItems)
                {
                    item.RemarkKeyword = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Shortcuts item in e.OldItems)
                {
                    // Example: s sat in k1's list and is added to k2's, so s.RemarkKeyword becomes
                    // k2 and its fixup removes it from k1's list; k1's handler then sees s
                    // pointing at k2 and leaves it alone.
                    if (ReferenceEquals(item.RemarkKeyword, this))
                    {
                        item.RemarkKeyword = null;
                    }
                }
            }
        }

        #endregion

    }

    #endregion

    #region ResultSentLog

    /// <summary>
    /// Has a plain nullable InspectionCompanyId with no reference beside it, so nothing here syncs
    /// it. It is the parent of an Inspections list.
    /// </summary>
    public class ResultSentLog
    {
        #region Primitive Properties
    
    
        public virtual int ResultSentLogId { get; set; }
        public virtual Nullable<System.DateTime> DateSent { get; set; }
        public virtual string Email { get; set; }
        public virtual string Text { get; set; }
        public virtual string Fax { get; set; }
        public virtual bool IsSent { get; set; }
        public virtual bool IsMarkedAsDeleted { get; set; }
        public virtual string CustomerName { get; set; }
        public virtual string CustomerNumber { get; set; }
        public virtual Nullable<int> InspectionCompanyId { get; set; }
        public virtual Nullable<bool> FailedToSend { get; set; }

        #endregion

        #region Navigation Properties

        /// <summary>
        /// Lazily created; each Inspection added here has its ResultSentLog set to this log by
        /// FixupInspections.
        /// </summary>
        public virtual FixupCollection<Inspection> Inspections
        {
            get
            {
                if (_inspections == null)
                {
                    var newCollection = new FixupCollection<Inspection>();
                    newCollection.CollectionChanged += FixupInspections;
                    _inspections = newCollection;
                }
                return _inspections;
            }
            set
            {
                if (!ReferenceEquals(_inspections, value))
                {
                    if (_inspections != null)
                    {
                        _inspections.CollectionChanged -= FixupInspections;
                    }
                    _inspections = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupInspections;
                    }
                }
            }
        }
        private FixupCollection<Inspection> _inspections;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Removed inspections lose their ResultSentLog only while it still refers to this log; one
        /// already reassigned elsewhere is left linked to its new log.
        /// </summary>
        private void FixupInspections(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.ResultSentLog = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    if (ReferenceEquals(item.ResultSentLog, this))
                    {
                        item.ResultSentLog = null;
                    }
                }
            }
        }

        #endregion

    }

    #endregion

    #region RightsDefinition

    /// <summary>
    /// Parent of two child lists. Each list has its own handler, and each handler only touches the
    /// RightsDefinition of its own item type.
    /// </summary>
    [Serializable]
    public class RightsDefinition
    {
        #region Primitive Properties
    
    
        public virtual int RightsDefinitionId { get; set; }
        public virtual string Description { get; set; }

        #endregion

        #region Navigation Properties

        /// <summary>
        /// Same lazy create and resubscribe rules as the other collection properties; the getter
        /// never returns null.
        /// </summary>
        public virtual FixupCollection<UserRight> UserRights
        {
            get
            {
                if (_userRights == null)
                {
                    var newCollection = new FixupCollection<UserRight>();
                    newCollection.CollectionChanged += FixupUserRights;
                    _userRights = newCollection;
                }
                return _userRights;
            }
            set
            {
                if (!ReferenceEquals(_userRights, value))
                {
                    if (_userRights != null)
                    {
                        _userRights.CollectionChanged -= FixupUserRights;
                    }
                    _userRights = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupUserRights;
                    }
                }
            }
        }
        private FixupCollection<UserRight> _userRights;
    
        /// <summary>
        /// Separate collection and handler from UserRights, so a change in one list never fixes up
        /// items of the other.
        /// </summary>
        public virtual FixupCollection<InspectionCompanyRight> InspectionCompanyRights
        {
            get
            {
                if (_inspectionCompanyRights == null)
                {
                    var newCollection = new FixupCollection<InspectionCompanyRight>();
                    newCollection.CollectionChanged += FixupInspectionCompanyRights;
                    _inspectionCompanyRights = newCollection;
                }
                return _inspectionCompanyRights;
            }
            set
            {
                if (!ReferenceEquals(_inspectionCompanyRights, value))
                {
                    if (_inspectionCompanyRights != null)
                    {
                        _inspectionCompanyRights.CollectionChanged -= FixupInspectionCompanyRights;
                    }
                    _inspectionCompanyRights = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupInspectionCompanyRights;
                    }
                }
            }
        }
        private FixupCollection<InspectionCompanyRight> _inspectionCompanyRights;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Assigns this definition to each added UserRight. A removed one is detached only if it
        /// still points here.
        /// </summary>
        private void FixupUserRights(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (UserRight item in e.NewItems)
                {
                    item.RightsDefinition = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (UserRight item in e.OldItems)
                {
                    if (ReferenceEquals(item.RightsDefinition, this))
                    {
                        item.RightsDefinition = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Same add and remove rules as FixupUserRights, applied to InspectionCompanyRight items.
        /// </summary>
        private void FixupInspectionCompanyRights(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (InspectionCompanyRight item in e.NewItems)
                {
                    item.RightsDefinition = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (InspectionCompanyRight item in e.OldItems)
                {
                    if (ReferenceEquals(item.RightsDefinition, this))
                    {
                        item.RightsDefinition = null;
                    }
                }
            }
        }

        #endregion

    }
    
    #endregion

    #region SalesTax

    /// <summary>
    /// Holds values only, with no references, collections or fixup; Tax may be null.
    /// </summary>
    public class SalesTax
    {
        #region Primitive Properties
    
    
        public virtual int SalesTaxId { get; set; }
        public virtual string State { get; set; }
        public virtual string City { get; set; }
        public virtual string SalesTaxCode { get; set; }
        public virtual Nullable<decimal> Tax { get; set; }

        #endregion
    }

    #endregion

    #region SampleMethod

    /// <summary>
    /// Parent of CompanyCarrierSampleMethod rows. SampleDepth is a non-nullable long, so it reads 0
    /// until set.
    /// </summary>
    [Serializable]
    public class SampleMethod
    {
        #region Primitive Properties
    
        public virtual long SampleMethodId { get; set; }
        public virtual string ProbeMethod { get; set; }
        public virtual string BottomNotSampledAction { get; set; }
        public virtual long SampleDepth { get; set; }
        public virtual string Abbreviation { get; set; }

        #endregion

        #region Navigation Properties

        /// <summary>
        /// Built on first read and hooked to FixupCompanyCarrierSampleMethods, so added rows point
        /// back at this sample method.
        /// </summary>
        public virtual FixupCollection<CompanyCarrierSampleMethod> CompanyCarrierSampleMethods
        {
            get
            {
                if (_companyCarrierSampleMethods == null)
                {
                    var newCollection = new FixupCollection<CompanyCarrierSampleMethod>();
                    newCollection.CollectionChanged += FixupCompanyCarrierSampleMethods;
                    _companyCarrierSampleMethods = newCollection;
                }
                return _companyCarrierSampleMethods;
            }
            set
            {
                if (!ReferenceEquals(_companyCarrierSampleMethods, value))
                {
                    if (_companyCarrierSampleMethods != null)
                    {
                        _companyCarrierSampleMethods.CollectionChanged -= FixupCompanyCarrierSampleMethods;
                    }
                    _companyCarrierSampleMethods = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupCompanyCarrierSampleMethods;
                    }
                }
            }
        }
        private FixupCollection<CompanyCarrierSampleMethod> _companyCarrierSampleMethods;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// New rows get SampleMethod set to this method; a removed row's SampleMethod is cleared
        /// only when it is still this method.
        /// </summary>
        private void FixupCompanyCarrierSampleMethods(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CompanyCarrierSampleMethod item in e.NewItems)
                {
                    item.SampleMethod = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (CompanyCarrierSampleMethod item in e.OldItems)
                {
                    if (ReferenceEquals(item.SampleMethod, this))
                    {
                        item.SampleMethod = null;
                    }
                }
            }
        }

        #endregion

    }
    
    #endregion

    #region ServicePoint

    /// <summary>
    /// Child of InspectionCompany through InspectionCompanyId, and parent of both Inspections and
    /// Invoices.
    /// </summary>
    public class ServicePoint
    {
        #region Primitive Properties
    
    
        /// <summary>
        /// Returns Name as it is, so an unnamed point gives null.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }
        
        public virtual int ServicePointId { get; set; }
        public virtual string Number { get; set; }
        public virtual string Phone { get; set; }
        public virtual string Fax { get; set; }
        public virtual string Email { get; set; }
        public virtual string Website { get; set; }
        public virtual string SalesTax { get; set; }
        /// <summary>
        /// An id that disagrees with the attached InspectionCompany's drops that reference first,
        /// which removes this point from the company's ServicePoints; then the value is stored.
        /// </summary>
        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {		
                if (_inspectionCompanyId != value)
                {
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }
        private int _inspectionCompanyId;
    
        /// <summary>
        /// Starts as false, not null; nothing here keeps it in step with DateOfObsolete.
        /// </summary>
        public virtual Nullable<bool> BoolObsolete
        {
            get { return _boolObsolete; }
            set
            {
                _boolObsolete = value;
            }
        }
        private Nullable<bool> _boolObsolete = false;
    
        public virtual Nullable<System.DateTime> DateOfObsolete { get; set; }
        public virtual string Name { get; set; }
        
        /// <summary>
        /// Starts as a new FullAddress instance, so a fresh point has an address object to fill in;
        /// the setter also accepts null.
        /// </summary>
        public virtual FullAddress FullAddress
        {
            get { return _fullAddress; }
            set
            {
                _fullAddress = value;
            }
        }
        private FullAddress  _fullAddress = new FullAddress();

        #endregion

        #region Navigation Properties

        /// <summary>
        /// An Inspection added here points back through ServicePoint. The same Inspection can also
        /// sit in a ResultSentLog's list, since the two links are separate references.
        /// </summary>
        public virtual FixupCollection<Inspection> Inspections
        {
            get
            {
                if (_inspections == null)
                {
                    var newCollection = new FixupCollection<Inspection>();
                    newCollection.CollectionChanged += FixupInspections;
                    _inspections = newCollection;
                }
                return _inspections;
            }
            set
            {
                if (!ReferenceEquals(_inspections, value))
                {
                    if (_inspections != null)
                    {
                        _inspections.CollectionChanged -= FixupInspections;
                    }
                    _inspections = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupInspections;
                    }
                }
            }
        }
        private FixupCollection<Inspection> _inspections;
    
        /// <summary>
        /// Reference check, field write, then fixup, in that order, so the fixup sees the new
        /// company and a repeat assignment ends the cycle.
        /// </summary>
        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }
        private InspectionCompany _inspectionCompany;
    
        /// <summary>
        /// Lazily created and subscribed to FixupInvoices, which sets ServicePoint on each added
        /// invoice.
        /// </summary>
        public virtual FixupCollection<Invoice> Invoices
        {
            get
            {
                if (_invoices == null)
                {
                    var newCollection = new FixupCollection<Invoice>();
                    newCollection.CollectionChanged += FixupInvoices;
                    _invoices = newCollection;
                }
                return _invoices;
            }
            set
            {
                if (!ReferenceEquals(_invoices, value))
                {
                    if (_invoices != null)
                    {
                        _invoices.CollectionChanged -= FixupInvoices;
                    }
                    _invoices = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupInvoices;
                    }
                }
            }
        }
        private FixupCollection<Invoice> _invoices;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Moves this point from the old company's ServicePoints to the new one's and copies the
        /// company's id. Setting null leaves InspectionCompanyId at its last value.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.ServicePoints.Contains(this))
            {
                previousValue.ServicePoints.Remove(this);
            }
    
            if (InspectionCompany != null)
            {
                if (!InspectionCompany.ServicePoints.Contains(this))
                {
                    InspectionCompany.ServicePoints.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }
    
        /// <summary>
        /// Added inspections get ServicePoint set to this point; removed ones are cleared only if
        /// they still point here.
        /// </summary>
        private void FixupInspections(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.ServicePoint = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    if (ReferenceEquals(item.ServicePoint, this))
                    {
                        item.ServicePoint = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Same add and remove rules as FixupInspections, applied to Invoice.ServicePoint.
        /// </summary>
        private void FixupInvoices(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Invoice item in e.NewItems)
                {
                    item.ServicePoint = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Invoice item in e.OldItems)
                {
                    if (ReferenceEquals(item.ServicePoint, this))
                    {
                        item.ServicePoint = null;
                    }
                }
            }
        }

        #endregion

    }
    
    #endregion

    #region ServiceType

    /// <summary>
    /// Parent of CertificateTypeServiceType links; Type, Value and Act are plain strings with no
    /// checks.
    /// </summary>
    [Serializable]
    public class ServiceType
    {
        #region Primitive Properties
    
    
        public virtual int ServiceTypeId { get; set; }
        public virtual string Type { get; set; }
        public virtual string Value { get; set; }
        public virtual string Act { get; set; }

        #endregion

        #region Navigation Properties

        public virtual FixupCollection<CertificateTypeServiceType> CertificateTypeServiceTypes
        {
            get
            {
                if (_certificateTypeServiceTypes == null)
                {
                    var newCollection = new FixupCollection<CertificateTypeServiceType>();
                    newCollection.CollectionChanged += FixupCertificateTypeServiceTypes;
                    _certificateTypeServiceTypes = newCollection;
                }
                return _certificateTypeServiceTypes;
            }
            set
            {
                if (!ReferenceEquals(_certificateTypeServiceTypes, value))
                {
                    if (_certificateTypeServiceTypes != null)
                    {
                        _certificateTypeServiceTypes.CollectionChanged -= FixupCertificateTypeServiceTypes;
                    }
                    _certificateTypeServiceTypes = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupCertificateTypeServiceTypes;
                    }
                }
            }
        }
        private FixupCollection<CertificateTypeServiceType> _certificateTypeServiceTypes;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Added links get ServiceType set to this type; a removed link is detached only if it
        /// still refers to this type.
        /// </summary>
        private void FixupCertificateTypeServiceTypes(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertificateTypeServiceType item in e.NewItems)
                {
                    item.ServiceType = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (CertificateTypeServiceType item in e.OldItems)
                {
                    if (ReferenceEquals(item.ServiceType, this))
                    {
                        item.ServiceType = null;
                    }
                }
            }
        }

        #endregion

    }
    
    #endregion

    #region Shortcuts

    /// <summary>
    /// Has three parents: a User with an int key, and a RemarkKeyword and a Factor with nullable
    /// keys. A shared _settingFK flag lets the fixups know when a key setter is the caller.
    /// </summary>
    public class Shortcuts
    {
        #region Primitive Properties
    
    
        public virtual long ShortcutId { get; set; }
        public virtual string Shortcut { get; set; }
        public virtual string Action { get; set; }
        /// <summary>
        /// Raises _settingFK around the change. FixupUser never reads the flag, because UserId
        /// cannot be nulled. The finally block lowers the flag even if the nested User = null
        /// throws.
        /// </summary>
        public virtual int UserId
        {
            get { return _userId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_userId != value)
                    {
                        if (User != null && User.UserId != value)
                        {
                            User = null;
                        }
                        _userId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        private int _userId;
    
        public virtual string Type { get; set; }
        /// <summary>
        /// Example: RemarkKeyword has id 3 and the key is set to 5. The flag goes up and
        /// RemarkKeyword = null runs FixupRemarkKeyword, which removes this from the old list and,
        /// seeing the flag, leaves the key alone; then the field becomes 5. With lifted comparison,
        /// null and 3 compare unequal, so moving between null and a value also counts as a change.
        /// </summary>
        public virtual Nullable<int> RemarkKeywordId
        {
            get { return _remarkKeywordId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_remarkKeywordId != value)
                    {
                        if (RemarkKeyword != null && RemarkKeyword.RemarkKeywordId != value)
                        {
                            RemarkKeyword = null;
                        }
                        _remarkKeywordId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        private Nullable<int> _remarkKeywordId;
    
        /// <summary>
        /// Same flow as RemarkKeywordId, but for the Factor parent and its nullable long key.
        /// </summary>
        public virtual Nullable<long> FactorId
        {
            get { return _factorId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_factorId != value)
                    {
                        if (Factor != null && Factor.FactorId != value)
                        {
                            Factor = null;
                        }
                        _factorId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        private Nullable<long> _factorId;
    
        public virtual long FunctionKey { get; set; }

        #endregion

        #region Navigation Properties

        /// <summary>
        /// Assigns the field, then runs FixupUser with the old user so this shortcut moves between
        /// the two users' Shortcuts lists.
        /// </summary>
        public virtual User User
        {
            get { return _user; }
            set
            {
                if (!ReferenceEquals(_user, value))
                {
                    var previousValue = _user;
                    _user = value;
                    FixupUser(previousValue);
                }
            }
        }
        private User _user;
    
        /// <summary>
        /// The field is written before FixupRemarkKeyword runs, so the fixup reads the new keyword
        /// through the property.
        /// </summary>
        public virtual RemarkKeyword RemarkKeyword
        {
            get { return _remarkKeyword; }
            set
            {
                if (!ReferenceEquals(_remarkKeyword, value))
                {
                    var previousValue = _remarkKeyword;
                    _remarkKeyword = value;
                    FixupRemarkKeyword(previousValue);
                }
            }
        }
        private RemarkKeyword _remarkKeyword;
    
        /// <summary>
        /// Same order as the other references: reference check, store, then FixupFactor with the
        /// previous value.
        /// </summary>
        public virtual Factor Factor
        {
            get { return _factor; }
            set
            {
                if (!ReferenceEquals(_factor, value))
                {
                    var previousValue = _factor;
                    _factor = value;
                    FixupFactor(previousValue);
                }
            }
        }
        private Factor _factor;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Set only while one of the three key setters runs. FixupRemarkKeyword and FixupFactor
        /// read it to tell a key-driven detach from a direct null assignment.
        /// </summary>
        private bool _settingFK;
    
        /// <summary>
        /// Unlike the two fixups below, a null User leaves UserId untouched, since the key is a
        /// plain int.
        /// </summary>
        private void FixupUser(User previousValue)
        {
            if (previousValue != null && previousValue.Shortcuts.Contains(this))
            {
                previousValue.Shortcuts.Remove(this);
            }
    
            if (User != null)
            {
                if (!User.Shortcuts.Contains(this))
                {
                    User.Shortcuts.Add(this);
                }
                if (UserId != User.UserId)
                {
                    UserId = User.UserId;
                }
            }
        }
    
        /// <summary>
        /// Setting RemarkKeyword to null directly, with the flag down, also sets RemarkKeywordId to
        /// null, so both say there is no keyword. When a key setter caused the null, the incoming
        /// value must survive, which is why the flag is checked.
        /// </summary>
        private void FixupRemarkKeyword(RemarkKeyword previousValue)
        {
            if (previousValue != null && previousValue.Shortcuts.Contains(this))
            {
                previousValue.Shortcuts.Remove(this);
            }
    
            if (RemarkKeyword != null)
            {
                if (!RemarkKeyword.Shortcuts.Contains(this))
                {
                    RemarkKeyword.Shortcuts.Add(this);
                }
                // Copying the id goes through the key setter, which finds the ids equal and keeps
                // the reference.
                if (RemarkKeywordId != RemarkKeyword.RemarkKeywordId)
                {
                    RemarkKeywordId = RemarkKeyword.RemarkKeywordId;
                }
            }
            else if (!_settingFK)
            {
                RemarkKeywordId = null;
            }
        }
    
        /// <summary>
        /// Same rules as FixupRemarkKeyword, applied to Factor.Shortcuts and FactorId: a direct
        /// null clears the key, and a key-driven null keeps it.
        /// </summary>
        private void FixupFactor(Factor previousValue)
        {
            if (previousValue != null && previousValue.Shortcuts.Contains(this))
            {
                previousValue.Shortcuts.Remove(this);
            }
    
            if (Factor != null)
            {
                if (!Factor.Shortcuts.Contains(this))
                {
                    Factor.Shortcuts.Add(this);
                }
                if (FactorId != Factor.FactorId)
                {
                    FactorId = Factor.FactorId;
                }
            }
            else if (!_settingFK)
            {
                FactorId = null;
            }
        }

        #endregion

    }

    #endregion

    #region Statement

    /// <summary>
    /// Child of Customer through CustomerId, like Payment. Its money totals are nullable decimals
    /// that nothing here computes, and Payments is an amount, not a list of Payment objects.
    /// </summary>
    public class Statement
    {
        #region Primitive Properties
    
    
        public virtual int StatementId { get; set; }
        public virtual Nullable<System.DateTime> Date { get; set; }
        public virtual Nullable<decimal> StartBalance { get; set; }
        public virtual Nullable<decimal> Balance { get; set; }
        public virtual Nullable<decimal> Payments { get; set; }
        public virtual Nullable<decimal> Charges { get; set; }
        /// <summary>
        /// A value that differs from the attached Customer's id drops that reference first, taking
        /// this statement out of the customer's Statements; equal values are ignored.
        /// </summary>
        public virtual int CustomerId
        {
            get { return _customerId; }
            set
            {		
                if (_customerId != value)
                {
                    if (Customer != null && Customer.CustomerId != value)
                    {
                        Customer = null;
                    }
                    _customerId = value;
                }
            }
        }
        private int _customerId;
    
        public virtual string Name { get; set; }
        public virtual Nullable<int> Number { get; set; }
        public virtual Nullable<decimal> SalesTaxTotal { get; set; }

        #endregion

        #region Navigation Properties

        /// <summary>
        /// Compares by reference before storing, so the customer's list handler can assign this
        /// same object back without looping.
        /// </summary>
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
        private Customer _customer;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Same as Payment's customer fixup, but against Customer.Statements. Clearing Customer
        /// keeps the last CustomerId.
        /// </summary>
        private void FixupCustomer(Customer previousValue)
        {
            if (previousValue != null && previousValue.Statements.Contains(this))
            {
                previousValue.Statements.Remove(this);
            }
    
            if (Customer != null)
            {
                if (!Customer.Statements.Contains(this))
                {
                    Customer.Statements.Add(this);
                }
                if (CustomerId != Customer.CustomerId)
                {
                    CustomerId = Customer.CustomerId;
                }
            }
        }

        #endregion

    }
    
    #endregion
}
