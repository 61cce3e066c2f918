/*
 * Plain entity classes whose parent references, key ids and child collections keep each other
 * consistent in memory whenever one side of a relationship changes. Setting a parent reference
 * stores the new object and then runs a private Fixup method. That method moves this entity out of
 * the old parent's child collection and into the new one, and copies the new parent's id into the
 * key property. Setting a key that no longer agrees with the loaded parent drops that parent
 * first. Child collections are created on first read and subscribed to CollectionChanged, so
 * adding or removing a child rewrites that child's reference back to the owner. Because the
 * setters call one another, one assignment can pass through several objects before it returns.
 */
using System;
using System.Collections.Generic;

namespace POCO_Entities
{
    /// <summary>
    /// Three optional parents (Subclass, Class, Commodity) are each held twice, as a nullable key
    /// and as an object, and kept in agreement. Five child collections hold items that point back
    /// here through their ACCAbbreviation property.
    /// </summary>
    [Serializable]
    public class ACCAbbreviation
    {
        /// <summary>
        /// Nullable key fields; null means no parent of that kind. They change only through the key
        /// setters, including the calls the Fixup methods make to those setters.
        /// </summary>
        private long? _subclassId;
        private long? _classId;
        private long? _commodityId;

        /// <summary>
        /// Parent object fields. Their setters send every change through the matching Fixup method,
        /// so the parent's ACCAbbreviations collection and the key follow along.
        /// </summary>
        private Subclass _subclass;
        private Class _class;
        private Commodity _commodity;

        /// <summary>
        /// Each collection stays null until its property getter first runs; that getter creates it
        /// and hooks its change handler.
        /// </summary>
        private FixupCollection<Limit> _limits;
        private FixupCollection<Inspection> _inspections;
        private FixupCollection<CommodityAnalyticalFactor> _commodityAnalyticalFactors;
        private FixupCollection<InvoiceLineItem> _invoiceLineItems;
        private FixupCollection<Grade> _grades;

        /// <summary>
        /// True while a key setter is running. When that setter detaches a parent whose id does not
        /// match, the Fixup method then skips writing null into the key just before the new value
        /// is stored. All three key setters share this one flag.
        /// </summary>
        private bool _settingFK;

        /// <summary>
        /// Returns Name unchanged, so an entity whose Name was never set gives null.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }

        public virtual long ACCAbbreviationId { get; set; }
        public virtual string Abbreviation { get; set; }
        public virtual string Name { get; set; }

        /// <summary>
        /// Example: Subclass is loaded and its SubclassId is 5. Setting this key to 7 sets Subclass
        /// to null, which removes this entity from that Subclass's ACCAbbreviations, and then
        /// stores 7. Setting the value it already holds changes nothing, and nullable comparison
        /// treats null as equal to null.
        /// </summary>
        public virtual long? SubclassId
        {
            get { return _subclassId; }
            set
            {
                try
                {
                    // The flag is raised first so that the nested Subclass = null below does not
                    // make FixupSubclass clear the key.
                    _settingFK = true;
                    if (_subclassId != value)
                    {
                        // Only a loaded parent whose own id differs is dropped. A parent that
                        // already carries the new id stays attached, which is the case when
                        // FixupSubclass itself calls this setter.
                        if (Subclass != null && Subclass.SubclassId != value)
                        {
                            Subclass = null;
                        }
                        _subclassId = value;
                    }
                }
                finally
                {
                    // Reset in finally, so that if detaching the old parent throws, later direct
                    // assignments of null to Subclass still clear the key.
                    _settingFK = false;
                }
            }
        }

        /// <summary>
        /// Same detach-then-store sequence as SubclassId, for the Class parent and ClassId. A
        /// change to 7 while a Class with id 5 is loaded removes this entity from that Class's
        /// ACCAbbreviations first.
        /// </summary>
        public virtual long? ClassId
        {
            get { return _classId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_classId != value)
                    {
                        if (Class != null && Class.ClassId != value)
                        {
                            Class = null;
                        }
                        _classId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }

        /// <summary>
        /// Same sequence again for Commodity. A key change that disagrees with the loaded Commodity
        /// detaches it before the new id is stored.
        /// </summary>
        public virtual long? CommodityId
        {
            get { return _commodityId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_commodityId != value)
                    {
                        if (Commodity != null && Commodity.CommodityId != value)
                        {
                            Commodity = null;
                        }
                        _commodityId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }

        public virtual bool IsUnofficial { get; set; }

        /// <summary>
        /// Assigning the instance already held does nothing. Any other value, null included, is
        /// stored before FixupSubclass runs with the old one, so inside the fixup the Subclass
        /// getter already returns the new parent.
        /// </summary>
        public virtual Subclass Subclass
        {
            get { return _subclass; }
            set
            {
                if (!ReferenceEquals(_subclass, value))
                {
                    var previousValue = _subclass;
                    _subclass = value;
                    FixupSubclass(previousValue);
                }
            }
        }

        /// <summary>
        /// Same store-then-fixup order as Subclass, for Class: the field takes the new value first,
        /// then FixupClass receives the old one.
        /// </summary>
        public virtual Class Class
        {
            get { return _class; }
            set
            {
                if (!ReferenceEquals(_class, value))
                {
                    var previousValue = _class;
                    _class = value;
                    FixupClass(previousValue);
                }
            }
        }

        /// <summary>
        /// Same store-then-fixup order for Commodity, with FixupCommodity receiving the replaced
        /// parent.
        /// </summary>
        public virtual Commodity Commodity
        {
            get { return _commodity; }
            set
            {
                if (!ReferenceEquals(_commodity, value))
                {
                    var previousValue = _commodity;
                    _commodity = value;
                    FixupCommodity(previousValue);
                }
            }
        }

        /// <summary>
        /// Lazy creation means the getter never returns null. FixupLimits is hooked at creation, so
        /// every Limit added later has its ACCAbbreviation set to this entity.
        /// </summary>
        public virtual FixupCollection<Limit> Limits
        {
            get
            {
                if (_limits == null)
                {
                    var newCollection = new FixupCollection<Limit>();
                    newCollection.CollectionChanged += FixupLimits;
                    _limits = newCollection;
                }
                return _limits;
            }
            // Swapping in another collection unhooks the handler from the old one, so the old
            // collection's later changes no longer touch this entity, and hooks the new one. Items
            // already in the new collection are not visited, so their back-references stay as they
            // were. Assigning null leaves the field null until the next get builds a fresh empty
            // collection.
            set
            {
                if (!ReferenceEquals(_limits, value))
                {
                    var previousValue = _limits;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupLimits;
                    }
                    _limits = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupLimits;
                    }
                }
            }
        }

        /// <summary>
        /// Lazy creation and hookup as for Limits, with FixupInspections keeping each Inspection's
        /// ACCAbbreviation in step.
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
            // Moves the handler from the old collection to the new one without touching the items
            // of either.
            set
            {
                if (!ReferenceEquals(_inspections, value))
                {
                    var previousValue = _inspections;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInspections;
                    }
                    _inspections = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupInspections;
                    }
                }
            }
        }

        /// <summary>
        /// Same lazy pattern for CommodityAnalyticalFactors, hooked to
        /// FixupCommodityAnalyticalFactors.
        /// </summary>
        public virtual FixupCollection<CommodityAnalyticalFactor> CommodityAnalyticalFactors
        {
            get
            {
                if (_commodityAnalyticalFactors == null)
                {
                    var newCollection = new FixupCollection<CommodityAnalyticalFactor>();
                    newCollection.CollectionChanged += FixupCommodityAnalyticalFactors;
                    _commodityAnalyticalFactors = newCollection;
                }
                return _commodityAnalyticalFactors;
            }
            // Replacing the collection rehooks the handler only; existing items keep whatever
            // ACCAbbreviation they had.
            set
            {
                if (!ReferenceEquals(_commodityAnalyticalFactors, value))
                {
                    var previousValue = _commodityAnalyticalFactors;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCommodityAnalyticalFactors;
                    }
                    _commodityAnalyticalFactors = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupCommodityAnalyticalFactors;
                    }
                }
            }
        }

        /// <summary>
        /// Same lazy pattern for InvoiceLineItems, hooked to FixupInvoiceLineItems.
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
            // Rehooks the handler on replacement, as the other collection setters do.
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

        /// <summary>
        /// Same lazy pattern for Grades, hooked to FixupGrades.
        /// </summary>
        public virtual FixupCollection<Grade> Grades
        {
            get
            {
                if (_grades == null)
                {
                    var newCollection = new FixupCollection<Grade>();
                    newCollection.CollectionChanged += FixupGrades;
                    _grades = newCollection;
                }
                return _grades;
            }
            // Rehooks the handler on replacement, as the other collection setters do; a null value
            // leaves the getter to recreate an empty collection.
            set
            {
                if (!ReferenceEquals(_grades, value))
                {
                    var previousValue = _grades;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupGrades;
                    }
                    _grades = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupGrades;
                    }
                }
            }
        }

        /// <summary>
        /// Runs after _subclass already holds the new value. Example: moving from Subclass A (id 5)
        /// to B (id 9) removes this entity from A.ACCAbbreviations, adds it to B.ACCAbbreviations
        /// if it is missing, then sets SubclassId to 9. Moving to null removes it from A and clears
        /// SubclassId, unless a key setter started the change.
        /// </summary>
        private void FixupSubclass(Subclass previousValue)
        {
            // The Contains check skips the removal when the old parent's collection no longer
            // holds this entity.
            if (previousValue != null && previousValue.ACCAbbreviations.Contains(this))
            {
                previousValue.ACCAbbreviations.Remove(this);
            }

            if (Subclass != null)
            {
                // Added only when missing, so assigning the same parent again never puts this
                // entity in its collection twice.
                if (!Subclass.ACCAbbreviations.Contains(this))
                {
                    Subclass.ACCAbbreviations.Add(this);
                }
                // The key setter called here finds Subclass already matching the new id, so it
                // stores the id without detaching the parent again.
                if (SubclassId != Subclass.SubclassId)
                {
                    SubclassId = Subclass.SubclassId;
                }
            }
            else if (!_settingFK)
            {
                // Reached only when Subclass was set to null outside a key setter. The key is
                // cleared so it no longer names the detached parent.
                SubclassId = null;
            }
        }

        /// <summary>
        /// Same three steps as FixupSubclass for Class: leave the old parent's ACCAbbreviations,
        /// join the new parent's, and then align ClassId with it or clear ClassId.
        /// </summary>
        private void FixupClass(Class previousValue)
        {
            if (previousValue != null && previousValue.ACCAbbreviations.Contains(this))
            {
                previousValue.ACCAbbreviations.Remove(this);
            }

            if (Class != null)
            {
                if (!Class.ACCAbbreviations.Contains(this))
                {
                    Class.ACCAbbreviations.Add(this);
                }
                if (ClassId != Class.ClassId)
                {
                    ClassId = Class.ClassId;
                }
            }
            else if (!_settingFK)
            {
                ClassId = null;
            }
        }

        /// <summary>
        /// Same three steps for Commodity and CommodityId, with the clear skipped while a
        /// CommodityId assignment is in progress.
        /// </summary>
        private void FixupCommodity(Commodity previousValue)
        {
            if (previousValue != null && previousValue.ACCAbbreviations.Contains(this))
            {
                previousValue.ACCAbbreviations.Remove(this);
            }

            if (Commodity != null)
            {
                if (!Commodity.ACCAbbreviations.Contains(this))
                {
                    Commodity.ACCAbbreviations.Add(this);
                }
                if (CommodityId != Commodity.CommodityId)
                {
                    CommodityId = Commodity.CommodityId;
                }
            }
            else if (!_settingFK)
            {
                CommodityId = null;
            }
        }

        /// <summary>
        /// Runs on every CollectionChanged of the Limits collection. A replace event carries both
        /// NewItems and OldItems, and the added items are handled before the removed ones.
        /// </summary>
        private void FixupLimits(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Limit item in e.NewItems)
                {
                    // Every added item is pointed here, even one whose ACCAbbreviation named
                    // another entity; that earlier value is overwritten without a check.
                    item.ACCAbbreviation = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (Limit item in e.OldItems)
                {
                    // The identity check leaves an item alone when its reference already names
                    // another ACCAbbreviation. This covers an item that was pointed elsewhere
                    // before it was removed from this collection.
                    if (ReferenceEquals(item.ACCAbbreviation, this))
                    {
                        item.ACCAbbreviation = null;
                    }
                }
            }
        }

        /// <summary>
        /// Same add-then-remove handling for Inspections: added items point here, and removed items
        /// are cleared only if they still point here.
        /// </summary>
        private void FixupInspections(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.ACCAbbreviation = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    if (ReferenceEquals(item.ACCAbbreviation, this))
                    {
                        item.ACCAbbreviation = null;
                    }
                }
            }
        }

        /// <summary>
        /// Same handling for CommodityAnalyticalFactors. A removed factor that already names
        /// another ACCAbbreviation is left pointing there.
        /// </summary>
        private void FixupCommodityAnalyticalFactors(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CommodityAnalyticalFactor item in e.NewItems)
                {
                    item.ACCAbbreviation = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (CommodityAnalyticalFactor item in e.OldItems)
                {
                    if (ReferenceEquals(item.ACCAbbreviation, this))
                    {
                        item.ACCAbbreviation = null;
                    }
                }
            }
        }

        /// <summary>
        /// Same handling for InvoiceLineItems; only a removed line item that still refers to this
        /// entity loses its reference.
        /// </summary>
        private void FixupInvoiceLineItems(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (InvoiceLineItem item in e.NewItems)
                {
                    item.ACCAbbreviation = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (InvoiceLineItem item in e.OldItems)
                {
                    if (ReferenceEquals(item.ACCAbbreviation, this))
                    {
                        item.ACCAbbreviation = null;
                    }
                }
            }
        }

        /// <summary>
        /// Same handling for Grades, keeping each grade's ACCAbbreviation in step with the
        /// collection it sits in.
        /// </summary>
        private void FixupGrades(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Grade item in e.NewItems)
                {
                    item.ACCAbbreviation = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (Grade item in e.OldItems)
                {
                    if (ReferenceEquals(item.ACCAbbreviation, this))
                    {
                        item.ACCAbbreviation = null;
                    }
                }
            }
        }
    }

    /// <summary>
    /// One InspectionCompany parent is held as a non-nullable int key and as an object. This class
    /// has no _settingFK flag, and no path here ever clears the key.
    /// </summary>
    public class ActiveSession
    {
        private int _inspectionCompanyId;

        private InspectionCompany _inspectionCompany;

        public virtual long ActiveSessionId { get; set; }
        public virtual long UserId { get; set; }
        public virtual DateTime LastActivity { get; set; }

        /// <summary>
        /// Example: InspectionCompany is loaded with id 3 and the key is set to 4. The company is
        /// set to null, which removes this session from its ActiveSessions, and then 4 is stored.
        /// The fixup has no null branch, so the detach leaves the key untouched without needing a
        /// flag.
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

        public virtual bool IsActive { get; set; }

        /// <summary>
        /// Store-then-fixup, as with the ACCAbbreviation parents; assigning the instance already
        /// held is a no-op.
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

        /// <summary>
        /// Moves this session between companies' ActiveSessions and copies the new company's id
        /// into the key. Setting the company to null has no branch that resets the key, so it keeps
        /// the old id. For example, a session at company 3 set to null still reports
        /// InspectionCompanyId 3.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.ActiveSessions.Contains(this))
            {
                previousValue.ActiveSessions.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.ActiveSessions.Contains(this))
                {
                    InspectionCompany.ActiveSessions.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }
    }

    /// <summary>
    /// Plain data holder with no relationships, no fixup logic and no computed members; every
    /// property is an independent auto-property.
    /// </summary>
    [Serializable]
    public class AflatoxinRemarks
    {
        public virtual long AflatoxinRemarksId { get; set; }
        public virtual string Remark { get; set; }
        public virtual string TestKit { get; set; }
        public virtual string TestMethod { get; set; }
        public virtual bool BoolApplicantRequest { get; set; }
        public virtual string FormatString { get; set; }
        public virtual string IDWFormat { get; set; }
    }

    /// <summary>
    /// Parent side only. The class owns an Inspections collection whose items point back through
    /// CertificateNotification, and it has no key or parent reference of its own.
    /// </summary>
    public class CertificateNotification
    {
        private FixupCollection<Inspection> _inspections;

        public virtual long CertificateNotificationId { get; set; }
        public virtual DateTime? DateSent { get; set; }
        public virtual string Email { get; set; }
        public virtual string Text { get; set; }
        public virtual bool IsSent { get; set; }
        public virtual bool? FailedToSend { get; set; }

        /// <summary>
        /// Built lazily and hooked to FixupInspections, like the ACCAbbreviation collections.
        /// Replacing it moves the handler to the new collection without visiting the new
        /// collection's items.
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
                    var previousValue = _inspections;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInspections;
                    }
                    _inspections = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupInspections;
                    }
                }
            }
        }

        /// <summary>
        /// Added inspections are pointed at this notification. Removed ones are cleared only if
        /// they still refer to it, so an inspection already reassigned to another notification
        /// keeps that link.
        /// </summary>
        private void FixupInspections(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.CertificateNotification = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    if (ReferenceEquals(item.CertificateNotification, this))
                    {
                        item.CertificateNotification = null;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Parent side of CertificateTypeServiceType; its only relationship is the child collection,
    /// whose items point back through CertificateType.
    /// </summary>
    [Serializable]
    public class CertificateType
    {
        private FixupCollection<CertificateTypeServiceType> _certificateTypeServiceTypes;

        public virtual int CertificateTypeId { get; set; }
        public virtual string Type { get; set; }

        /// <summary>
        /// Lazily created and hooked to FixupCertificateTypeServiceTypes; replacing it rehooks the
        /// handler and leaves existing items untouched.
        /// </summary>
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
                    var previousValue = _certificateTypeServiceTypes;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertificateTypeServiceTypes;
                    }
                    _certificateTypeServiceTypes = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupCertificateTypeServiceTypes;
                    }
                }
            }
        }

        /// <summary>
        /// Points each added link at this certificate type, and clears the reference on a removed
        /// link only when it still names this type.
        /// </summary>
        private void FixupCertificateTypeServiceTypes(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertificateTypeServiceType item in e.NewItems)
                {
                    item.CertificateType = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (CertificateTypeServiceType item in e.OldItems)
                {
                    if (ReferenceEquals(item.CertificateType, this))
                    {
                        item.CertificateType = null;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Joins a ServiceType and a CertificateType through two nullable int keys, using the same
    /// flag-guarded key and object pattern as ACCAbbreviation. It also owns an Inspections
    /// collection whose items refer back to it.
    /// </summary>
    [Serializable]
    public class CertificateTypeServiceType
    {
        private int? _serviceTypeId;
        private int? _certificateTypeId;

        private ServiceType _serviceType;
        private CertificateType _certificateType;

        private FixupCollection<Inspection> _inspections;

        /// <summary>
        /// Shared by both key setters. It stops the Fixup methods from nulling a key while that
        /// key's setter is storing a new value.
        /// </summary>
        private bool _settingFK;

        public virtual int CertificateTypeServiceTypeId { get; set; }

        /// <summary>
        /// Example: ServiceType is loaded with id 2 and the key is set to 6. ServiceType is
        /// dropped, which removes this link from its CertificateTypeServiceTypes; the flag stops
        /// FixupServiceType from clearing the key, and then 6 is stored.
        /// </summary>
        public virtual int? ServiceTypeId
        {
            get { return _serviceTypeId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_serviceTypeId != value)
                    {
                        if (ServiceType != null && ServiceType.ServiceTypeId != value)
                        {
                            ServiceType = null;
                        }
                        _serviceTypeId = value;
                    }
                }
                finally
                {
                    // Reset in finally so a failure while detaching does not leave later null
                    // assignments of ServiceType unable to clear the key.
                    _settingFK = false;
                }
            }
        }

        /// <summary>
        /// Same sequence for CertificateType: a mismatched loaded type is detached before the new
        /// id is stored, and an equal value is a no-op.
        /// </summary>
        public virtual int? CertificateTypeId
        {
            get { return _certificateTypeId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_certificateTypeId != value)
                    {
                        if (CertificateType != null && CertificateType.CertificateTypeId != value)
                        {
                            CertificateType = null;
                        }
                        _certificateTypeId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }

        public virtual string SelectedCertificate { get; set; }

        /// <summary>
        /// Stores the new ServiceType and then runs FixupServiceType with the old one, so the
        /// collections and the key follow.
        /// </summary>
        public virtual ServiceType ServiceType
        {
            get { return _serviceType; }
            set
            {
                if (!ReferenceEquals(_serviceType, value))
                {
                    var previousValue = _serviceType;
                    _serviceType = value;
                    FixupServiceType(previousValue);
                }
            }
        }

        /// <summary>
        /// Stores the new CertificateType and then runs FixupCertificateType with the old one.
        /// </summary>
        public virtual CertificateType CertificateType
        {
            get { return _certificateType; }
            set
            {
                if (!ReferenceEquals(_certificateType, value))
                {
                    var previousValue = _certificateType;
                    _certificateType = value;
                    FixupCertificateType(previousValue);
                }
            }
        }

        /// <summary>
        /// Lazy creation and handler hookup, as for the other child collections.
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
                    var previousValue = _inspections;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInspections;
                    }
                    _inspections = value;
                    if (value != null)
                    {
                        value.CollectionChanged += FixupInspections;
                    }
                }
            }
        }

        /// <summary>
        /// Removes this link from the old ServiceType's collection and adds it to the new one's if
        /// missing. It then copies the new id into ServiceTypeId, or clears that key when
        /// ServiceType was set to null directly.
        /// </summary>
        private void FixupServiceType(ServiceType previousValue)
        {
            if (previousValue != null && previousValue.CertificateTypeServiceTypes.Contains(this))
            {
                previousValue.CertificateTypeServiceTypes.Remove(this);
            }

            if (ServiceType != null)
            {
                if (!ServiceType.CertificateTypeServiceTypes.Contains(this))
                {
                    ServiceType.CertificateTypeServiceTypes.Add(this);
                }
                if (ServiceTypeId != ServiceType.ServiceTypeId)
                {
                    ServiceTypeId = ServiceType.ServiceTypeId;
                }
            }
            else if (!_settingFK)
            {
                ServiceTypeId = null;
            }
        }

        /// <summary>
        /// Same steps for CertificateType and CertificateTypeId; the clear is skipped while
        /// CertificateTypeId itself is being assigned.
        /// </summary>
        private void FixupCertificateType(CertificateType previousValue)
        {
            if (previousValue != null && previousValue.CertificateTypeServiceTypes.Contains(this))
            {
                previousValue.CertificateTypeServiceTypes.Remove(this);
            }

            if (CertificateType != null)
            {
                if (!CertificateType.CertificateTypeServiceTypes.Contains(this))
                {
                    CertificateType.CertificateTypeServiceTypes.Add(this);
                }
                if (CertificateTypeId != CertificateType.CertificateTypeId)
                {
                    CertificateTypeId = CertificateType.CertificateTypeId;
                }
            }
            else if (!_settingFK)
            {
                CertificateTypeId = null;
            }
        }

        /// <summary>
        /// Keeps each inspection's CertificateTypeServiceType in step with membership in this
        /// collection; a removed inspection that now names another link is left alone.
        /// </summary>
        private void FixupInspections(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.CertificateTypeServiceType = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    if (ReferenceEquals(item.CertificateTypeServiceType, this))
                    {
                        item.CertificateTypeServiceType = null;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Belongs to an InspectionCompany through a non-nullable key, and to one Inspection through a
    /// one-to-one reference that is also held on the Inspection as CertNumberABER.
    /// </summary>
    public class CertNumberABER
    {
        private int _inspectionCompanyId;

        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberABERId { get; set; }

        /// <summary>
        /// Same detach-then-store as ActiveSession. Setting an id that differs from the loaded
        /// company's only removes this object from that company's CertNumberABERs before storing
        /// the id.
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

        /// <summary>
        /// Store-then-fixup; assigning the instance already held skips the fixup.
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

        /// <summary>
        /// No key backs this reference. Changing it only updates the CertNumberABER property on the
        /// old and new Inspection.
        /// </summary>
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

        /// <summary>
        /// Moves this object between companies' CertNumberABERs and copies the id. The key keeps
        /// its old value when the company becomes null, as in ActiveSession.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.CertNumberABERs.Contains(this))
            {
                previousValue.CertNumberABERs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberABERs.Contains(this))
                {
                    InspectionCompany.CertNumberABERs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        /// <summary>
        /// One-to-one fixup. The previous Inspection's CertNumberABER is cleared only if it still
        /// refers to this object, so an inspection already given another certificate number object
        /// keeps it.
        /// </summary>
        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberABER, this))
            {
                previousValue.CertNumberABER = null;
            }

            if (Inspection != null)
            {
                // Set without a check, replacing whatever certificate number object the new
                // inspection held.
                Inspection.CertNumberABER = this;
            }
        }
    }

    /// <summary>
    /// Same shape as CertNumberABER: a non-nullable company key with its object, and a one-to-one
    /// Inspection reference mirrored as Inspection.CertNumberAMAR.
    /// </summary>
    public class CertNumberAMAR
    {
        private int _inspectionCompanyId;

        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberAMARId { get; set; }

        /// <summary>
        /// Detaches a loaded company whose id differs, then stores the id; there is no flag, and
        /// nothing here ever sets the key to zero.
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

        /// <summary>
        /// Store-then-fixup for the company reference; assigning the instance already held does
        /// nothing.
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

        /// <summary>
        /// Store-then-fixup for the Inspection reference, which has no key behind it.
        /// </summary>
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

        /// <summary>
        /// Leaves the old company's CertNumberAMARs, joins the new one's if missing, and copies its
        /// id. A null company leaves the key unchanged.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.CertNumberAMARs.Contains(this))
            {
                previousValue.CertNumberAMARs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberAMARs.Contains(this))
                {
                    InspectionCompany.CertNumberAMARs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        /// <summary>
        /// Clears the previous inspection's CertNumberAMAR only if it still names this object, then
        /// points the new inspection here unconditionally.
        /// </summary>
        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberAMAR, this))
            {
                previousValue.CertNumberAMAR = null;
            }

            if (Inspection != null)
            {
                Inspection.CertNumberAMAR = this;
            }
        }
    }

    /// <summary>
    /// Same shape as the other certificate number classes, mirrored through
    /// Inspection.CertNumberCHAMP and InspectionCompany.CertNumberCHAMPs.
    /// </summary>
    public class CertNumberCHAMP
    {
        private int _inspectionCompanyId;

        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberCHAMPId { get; set; }

        /// <summary>
        /// Same detach-then-store handling of a non-nullable key as CertNumberABER, with no flag.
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

        /// <summary>
        /// Store-then-fixup for the company; the old company is passed to FixupInspectionCompany.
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

        /// <summary>
        /// Store-then-fixup for the one-to-one Inspection link.
        /// </summary>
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

        /// <summary>
        /// Moves this object between companies' CertNumberCHAMPs and copies the id. On null the key
        /// keeps its previous company id.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.CertNumberCHAMPs.Contains(this))
            {
                previousValue.CertNumberCHAMPs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberCHAMPs.Contains(this))
                {
                    InspectionCompany.CertNumberCHAMPs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        /// <summary>
        /// Clears the old inspection's CertNumberCHAMP only while it still refers here, then sets
        /// the new inspection's reference to this object.
        /// </summary>
        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberCHAMP, this))
            {
                previousValue.CertNumberCHAMP = null;
            }

            if (Inspection != null)
            {
                Inspection.CertNumberCHAMP = this;
            }
        }
    }
}
