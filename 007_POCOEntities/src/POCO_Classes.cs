/*
 * Defines serializable entity classes that keep both ends of each relationship in step in memory.
 * Each reference property, its matching id property and the owner's child collection are updated
 * together whenever one of them changes. Setting a reference stores it and runs a fixup method:
 * the fixup takes the object out of the old owner's collection, adds it to the new owner's
 * collection and copies the owner's id. Setting an id that no longer matches the attached
 * reference clears that reference first. Each child collection is created on first read and
 * carries a CollectionChanged handler that points added items at this owner and clears removed
 * items that still point here. The reference-equality and Contains checks on these paths stop the
 * mutual updates from recursing without end.
 */
using System;
using System.Collections.Generic;

namespace POCO_Entities
{
    #region Entities
    /// <summary>
    /// Entity with a required link to one Commodity, since CommodityId is a non-nullable long, and
    /// with two child collections. The Commodity reference, CommodityId and the owner's Classes
    /// collection are kept in step here, and Commodity.FixupClasses is the other half of this link.
    /// </summary>
    [Serializable()]
    public class Class
    {
        #region Primitive Properties
    
        public virtual long ClassId
        {
            get;
            set;
        }
    
        public virtual string Name
        {
            get;
            set;
        }
    
        public virtual string Abbreviation
        {
            get;
            set;
        }
    
        /// <summary>
        /// Id of the owning Commodity. If a Commodity object is attached and its own id differs
        /// from the new value, that object is detached first. Example: the attached Commodity has
        /// id 5 and a caller sets 7. Commodity becomes null, which removes this Class from the old
        /// Commodity's Classes, and then 7 is stored. Assigning the current value does nothing.
        /// </summary>
        public virtual long CommodityId
        {
            get { return _commodityId; }
            set
            {
                if (_commodityId != value)
                {
                    // The id check lets FixupCommodity write the matching id without this setter
                    // dropping the reference it was just given. At that point the attached
                    // Commodity already carries the new id, so the reference stays.
                    if (Commodity != null && Commodity.CommodityId != value)
                    {
                        Commodity = null;
                    }
                    _commodityId = value;
                }
            }
        }
        private long _commodityId;
    
        public virtual bool IsEnabled
        {
            get;
            set;
        }
    
        public virtual bool IsActive
        {
            get;
            set;
        }

        #endregion
        #region Navigation Properties
    
        /// <summary>
        /// The field is written before FixupCommodity runs, so the fixup and any handler it
        /// triggers already see the new owner.
        /// </summary>
        public virtual Commodity Commodity
        {
            get { return _commodity; }
            set
            {
                // This reference check ends the two-way update. When Commodity.FixupClasses
                // assigns this same object back during the add in FixupCommodity, the setter finds
                // no change and returns instead of recursing.
                if (!ReferenceEquals(_commodity, value))
                {
                    var previousValue = _commodity;
                    _commodity = value;
                    FixupCommodity(previousValue);
                }
            }
        }
        private Commodity _commodity;
    
        /// <summary>
        /// Created empty on first read, so a fresh object never returns null here, with
        /// FixupSubclasses attached to its CollectionChanged event.
        /// </summary>
        public virtual FixupCollection<Subclass> Subclasses
        {
            get
            {
                if (_subclasses == null)
                {
                    var newCollection = new FixupCollection<Subclass>();
                    newCollection.CollectionChanged += FixupSubclasses;
                    _subclasses = newCollection;
                }
                return _subclasses;
            }
            set
            {
                // Swapping in another collection moves the FixupSubclasses handler from the old
                // collection to the new one. Items already in either collection are not touched,
                // and only later changes reach the handler. After null is assigned, the next read
                // builds a new empty collection.
                if (!ReferenceEquals(_subclasses, value))
                {
                    var previousValue = _subclasses;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupSubclasses;
                    }
                    _subclasses = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupSubclasses;
                    }
                }
            }
        }
        private FixupCollection<Subclass> _subclasses;
    
        /// <summary>
        /// Child ACCAbbreviation collection, with the same lazy creation and handler moving as
        /// Subclasses, using FixupACCAbbreviations.
        /// </summary>
        public virtual FixupCollection<ACCAbbreviation> ACCAbbreviations
        {
            get
            {
                if (_aCCAbbreviations == null)
                {
                    var newCollection = new FixupCollection<ACCAbbreviation>();
                    newCollection.CollectionChanged += FixupACCAbbreviations;
                    _aCCAbbreviations = newCollection;
                }
                return _aCCAbbreviations;
            }
            set
            {
                if (!ReferenceEquals(_aCCAbbreviations, value))
                {
                    var previousValue = _aCCAbbreviations;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupACCAbbreviations;
                    }
                    _aCCAbbreviations = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupACCAbbreviations;
                    }
                }
            }
        }
        private FixupCollection<ACCAbbreviation> _aCCAbbreviations;


        /// <summary>
        /// Runs after Commodity changes and receives the old reference. It updates the old and new
        /// owners' Classes collections, then the id. When the new reference is null, CommodityId
        /// keeps the old id.
        /// </summary>
        private void FixupCommodity(Commodity previousValue)
        {
            // The Contains check skips the removal when this Class is already gone. That happens
            // when the change started from the old owner: c.Classes.Remove(x) makes FixupClasses
            // set x.Commodity to null, and by then x is no longer in c.Classes.
            if (previousValue != null && previousValue.Classes.Contains(this))
            {
                previousValue.Classes.Remove(this);
            }

            if (Commodity != null)
            {
                // Adding only when absent keeps Classes free of duplicates. If the add raises
                // CollectionChanged, Commodity.FixupClasses assigns this same Commodity back, and
                // the reference check in the setter stops it there.
                if (!Commodity.Classes.Contains(this))
                {
                    Commodity.Classes.Add(this);
                }
                // Copies the owner's id so that CommodityId matches the attached object. The
                // CommodityId setter keeps the reference because the ids now agree.
                if (CommodityId != Commodity.CommodityId)
                {
                    CommodityId = Commodity.CommodityId;
                }
            }
        }
    
        /// <summary>
        /// CollectionChanged handler for Subclasses. Each added item gets its Class set to this
        /// object. A removed item is cleared only while it still points here.
        /// </summary>
        private void FixupSubclasses(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (var item in e.NewItems)
                {
                    ((Subclass)item).Class = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (var item in e.OldItems)
                {
                    // A removed item whose Class already points to another object is left alone,
                    // so this handler does not overwrite a link set elsewhere.
                    if (ReferenceEquals(((Subclass)item).Class, this))
                    {
                        ((Subclass)item).Class = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Same handling as FixupSubclasses, applied to the Class reference of ACCAbbreviation
        /// items.
        /// </summary>
        private void FixupACCAbbreviations(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (var item in e.NewItems)
                {
                    ((ACCAbbreviation)item).Class = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (var item in e.OldItems)
                {
                    if (ReferenceEquals(((ACCAbbreviation)item).Class, this))
                    {
                        ((ACCAbbreviation)item).Class = null;
                    }
                }
            }
        }

        #endregion
    
    }
    
    /// <summary>
    /// Entity that owns Class rows through Classes and ACCAbbreviation rows through
    /// ACCAbbreviations. It is itself linked to one Product through ProductId and the Product
    /// reference, all kept in step as in Class.
    /// </summary>
    [Serializable()]
    public class Commodity
    {
        #region Primitive Properties
    
        public virtual long CommodityId
        {
            get;
            set;
        }
    
        public virtual string Name
        {
            get;
            set;
        }
    
        public virtual string Abbreviation
        {
            get;
            set;
        }
    
        /// <summary>
        /// Same rule as Class.CommodityId. If the attached Product has a different id, it is
        /// detached before the new id is stored.
        /// </summary>
        public virtual long ProductId
        {
            get { return _productId; }
            set
            {
                if (_productId != value)
                {
                    if (Product != null && Product.ProductId != value)
                    {
                        Product = null;
                    }
                    _productId = value;
                }
            }
        }
        private long _productId;
    
        public virtual bool IsEnabled
        {
            get;
            set;
        }
    
        public virtual bool IsActive
        {
            get;
            set;
        }

        #endregion
        #region Navigation Properties
    
        /// <summary>
        /// Assigning the same Product again is a no-op. Any other value is stored first and then
        /// handed to FixupProduct along with the old one.
        /// </summary>
        public virtual Product Product
        {
            get { return _product; }
            set
            {
                if (!ReferenceEquals(_product, value))
                {
                    var previousValue = _product;
                    _product = value;
                    FixupProduct(previousValue);
                }
            }
        }
        private Product _product;
    
        /// <summary>
        /// Inverse side of Class.Commodity. Adding Class x here sets x.Commodity to this object.
        /// That setter runs FixupCommodity, which finds x already present, skips the add and syncs
        /// x.CommodityId.
        /// </summary>
        public virtual FixupCollection<Class> Classes
        {
            get
            {
                if (_classes == null)
                {
                    var newCollection = new FixupCollection<Class>();
                    newCollection.CollectionChanged += FixupClasses;
                    _classes = newCollection;
                }
                return _classes;
            }
            set
            {
                if (!ReferenceEquals(_classes, value))
                {
                    var previousValue = _classes;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupClasses;
                    }
                    _classes = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupClasses;
                    }
                }
            }
        }
        private FixupCollection<Class> _classes;
    
        /// <summary>
        /// ACCAbbreviation children, created on first read with FixupACCAbbreviations attached.
        /// </summary>
        public virtual FixupCollection<ACCAbbreviation> ACCAbbreviations
        {
            get
            {
                if (_aCCAbbreviations == null)
                {
                    var newCollection = new FixupCollection<ACCAbbreviation>();
                    newCollection.CollectionChanged += FixupACCAbbreviations;
                    _aCCAbbreviations = newCollection;
                }
                return _aCCAbbreviations;
            }
            set
            {
                if (!ReferenceEquals(_aCCAbbreviations, value))
                {
                    var previousValue = _aCCAbbreviations;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupACCAbbreviations;
                    }
                    _aCCAbbreviations = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupACCAbbreviations;
                    }
                }
            }
        }
        private FixupCollection<ACCAbbreviation> _aCCAbbreviations;


        /// <summary>
        /// Moves this Commodity from the old Product's Commodities to the new one's and copies the
        /// new ProductId. A null new Product leaves ProductId unchanged.
        /// </summary>
        private void FixupProduct(Product previousValue)
        {
            if (previousValue != null && previousValue.Commodities.Contains(this))
            {
                previousValue.Commodities.Remove(this);
            }

            if (Product != null)
            {
                if (!Product.Commodities.Contains(this))
                {
                    Product.Commodities.Add(this);
                }
                if (ProductId != Product.ProductId)
                {
                    ProductId = Product.ProductId;
                }
            }
        }
    
        /// <summary>
        /// Handler for Classes. It points added Class items at this Commodity and clears the
        /// Commodity reference of removed items that still point here.
        /// </summary>
        private void FixupClasses(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (var item in e.NewItems)
                {
                    ((Class)item).Commodity = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (var item in e.OldItems)
                {
                    // Trace of a move: x sits in a.Classes and a caller sets x.Commodity = b. The
                    // setter stores b, then FixupCommodity(a) removes x from a.Classes. This
                    // handler on a sees x.Commodity == b, not a, and skips x, so the move to b
                    // stands.
                    if (ReferenceEquals(((Class)item).Commodity, this))
                    {
                        ((Class)item).Commodity = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Points added ACCAbbreviation items at this Commodity and clears the Commodity reference
        /// of removed items that still point here.
        /// </summary>
        private void FixupACCAbbreviations(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (var item in e.NewItems)
                {
                    ((ACCAbbreviation)item).Commodity = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (var item in e.OldItems)
                {
                    if (ReferenceEquals(((ACCAbbreviation)item).Commodity, this))
                    {
                        ((ACCAbbreviation)item).Commodity = null;
                    }
                }
            }
        }

        #endregion
    
    }
    
    #region CommodityAnalyticalFactor
    
    /// <summary>
    /// Join entity linking one ACCAbbreviation and one Factor through two required long ids. Each
    /// id is paired with a reference and kept in step with that side's CommodityAnalyticalFactors
    /// collection.
    /// </summary>
    [Serializable()]
    public class CommodityAnalyticalFactor
    {
        #region Primitive Properties
    
        public virtual long CommodityAnalyticalFactorId
        {
            get;
            set;
        }
    
        /// <summary>
        /// If the attached ACCAbbreviation has a different id, the reference is dropped first. That
        /// takes this row out of the old CommodityAnalyticalFactors, and then the new id is stored.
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
        private long _aCCAbbreviationId;
    
        /// <summary>
        /// Same pattern for Factor: a mismatching id detaches the Factor before the new value is
        /// stored.
        /// </summary>
        public virtual long FactorId
        {
            get { return _factorId; }
            set
            {
                if (_factorId != value)
                {
                    if (Factor != null && Factor.FactorId != value)
                    {
                        Factor = null;
                    }
                    _factorId = value;
                }
            }
        }
        private long _factorId;
    
        public virtual bool IsActive
        {
            get;
            set;
        }
    
        public virtual System.DateTime ActiveDate
        {
            get;
            set;
        }
    
        public virtual bool IsGroupFactor
        {
            get;
            set;
        }
    
        public virtual string UnitOfMeasure
        {
            get;
            set;
        }
    
        public virtual string CertificateDisplayOrder
        {
            get;
            set;
        }
    
        /// <summary>
        /// Nullable, so a row may have no numeric display order, unlike the string
        /// CertificateDisplayOrder.
        /// </summary>
        public virtual Nullable<long> DisplayOrder
        {
            get;
            set;
        }
    
        public virtual string Type
        {
            get;
            set;
        }

        public virtual string UnitsAbbreviation
        {
            get;
            set;
        }

        #endregion
        #region Navigation Properties
    
        /// <summary>
        /// Assigning the same object is a no-op. Otherwise the new value is stored, then
        /// FixupACCAbbreviation receives the old one.
        /// </summary>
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
        private ACCAbbreviation _aCCAbbreviation;
    
        /// <summary>
        /// Same as ACCAbbreviation, using FixupFactor.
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
        /// Removes this row from the old ACCAbbreviation's list, adds it to the new one's list if
        /// absent, then copies its id. Setting the reference to null leaves ACCAbbreviationId as it
        /// was.
        /// </summary>
        private void FixupACCAbbreviation(ACCAbbreviation previousValue)
        {
            if (previousValue != null && previousValue.CommodityAnalyticalFactors.Contains(this))
            {
                previousValue.CommodityAnalyticalFactors.Remove(this);
            }

            if (ACCAbbreviation != null)
            {
                if (!ACCAbbreviation.CommodityAnalyticalFactors.Contains(this))
                {
                    ACCAbbreviation.CommodityAnalyticalFactors.Add(this);
                }
                if (ACCAbbreviationId != ACCAbbreviation.ACCAbbreviationId)
                {
                    ACCAbbreviationId = ACCAbbreviation.ACCAbbreviationId;
                }
            }
        }
    
        /// <summary>
        /// Same steps for Factor and FactorId. A null Factor leaves FactorId unchanged.
        /// </summary>
        private void FixupFactor(Factor previousValue)
        {
            if (previousValue != null && previousValue.CommodityAnalyticalFactors.Contains(this))
            {
                previousValue.CommodityAnalyticalFactors.Remove(this);
            }

            if (Factor != null)
            {
                if (!Factor.CommodityAnalyticalFactors.Contains(this))
                {
                    Factor.CommodityAnalyticalFactors.Add(this);
                }
                if (FactorId != Factor.FactorId)
                {
                    FactorId = Factor.FactorId;
                }
            }
        }

        #endregion
    
    }

    #endregion
    
    /// <summary>
    /// Entity linking one InspectionCompany, held by a required int id, with an optional
    /// GrainCarrier and an optional SampleMethod, held by nullable ids, and owning a list of
    /// Inspections. Unlike the classes above, clearing an optional reference also clears its id,
    /// except while _settingFK is raised.
    /// </summary>
    [Serializable()]
    public class CompanyCarrierSampleMethod
    {
        #region Primitive Properties
    
        public virtual int CompanyCarrierSampleMethodId
        {
            get;
            set;
        }
    
        /// <summary>
        /// Optional carrier id. _settingFK is raised while this setter runs, so dropping a
        /// mismatching GrainCarrier here does not let FixupGrainCarrier write null before the new
        /// value is stored. Example: a carrier with id 3 is attached and a caller sets 8. The
        /// reference is cleared, the else branch in FixupGrainCarrier is skipped, and 8 is kept.
        /// </summary>
        public virtual Nullable<long> GrainCarrierId
        {
            get { return _grainCarrierId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_grainCarrierId != value)
                    {
                        if (GrainCarrier != null && GrainCarrier.GrainCarrierId != value)
                        {
                            GrainCarrier = null;
                        }
                        _grainCarrierId = value;
                    }
                }
                finally
                {
                    // The flag is cleared even if dropping the reference throws. One bool serves
                    // all three id setters, and each one sets it on entry and clears it here.
                    _settingFK = false;
                }
            }
        }

        private Nullable<long> _grainCarrierId;
    
        /// <summary>
        /// Optional SampleMethod id, handled like GrainCarrierId. A mismatching attached
        /// SampleMethod is dropped while the flag is raised, so the id is not nulled before the new
        /// value is stored.
        /// </summary>
        public virtual Nullable<long> SampleMethodId
        {
            get { return _sampleMethodId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_sampleMethodId != value)
                    {
                        if (SampleMethod != null && SampleMethod.SampleMethodId != value)
                        {
                            SampleMethod = null;
                        }
                        _sampleMethodId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }

        private Nullable<long> _sampleMethodId;
    
        public virtual string CarrierType
        {
            get;
            set;
        }
    
        public virtual string ProbeMethod
        {
            get;
            set;
        }
    
        /// <summary>
        /// Required InspectionCompany id. It also raises _settingFK, but FixupInspectionCompany
        /// does not read the flag, since it never clears this int id.
        /// </summary>
        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_inspectionCompanyId != value)
                    {
                        if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                        {
                            InspectionCompany = null;
                        }
                        _inspectionCompanyId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }

        private int _inspectionCompanyId;

        /// <summary>
        /// Raised only while one of the id setters runs. The fixups for the optional links read it
        /// to tell a reference cleared by an id change from one cleared directly.
        /// </summary>
        private bool _settingFK;
    
        #endregion
        #region Navigation Properties
    
        /// <summary>
        /// Optional carrier reference. FixupGrainCarrier keeps GrainCarrierId and the carrier's
        /// CompanyCarrierSampleMethods list in step with it.
        /// </summary>
        public virtual GrainCarrier GrainCarrier
        {
            get { return _grainCarrier; }
            set
            {
                if (!ReferenceEquals(_grainCarrier, value))
                {
                    var previousValue = _grainCarrier;
                    _grainCarrier = value;
                    FixupGrainCarrier(previousValue);
                }
            }
        }
        private GrainCarrier _grainCarrier;
    
        /// <summary>
        /// Optional SampleMethod reference, kept in step with SampleMethodId by FixupSampleMethod.
        /// </summary>
        public virtual SampleMethod SampleMethod
        {
            get { return _sampleMethod; }
            set
            {
                if (!ReferenceEquals(_sampleMethod, value))
                {
                    var previousValue = _sampleMethod;
                    _sampleMethod = value;
                    FixupSampleMethod(previousValue);
                }
            }
        }
        private SampleMethod _sampleMethod;
    
        /// <summary>
        /// Inspections owned by this row, created on first read with FixupInspections attached.
        /// Replacing the collection only moves that handler.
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
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInspections;
                    }
                }
            }
        }
        private FixupCollection<Inspection> _inspections;
    
        /// <summary>
        /// InspectionCompany reference, kept in step with the int id and the company's list by
        /// FixupInspectionCompany.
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

        #endregion
        #region Association Fixup
    
        /// <summary>
        /// Moves this row between the carriers' CompanyCarrierSampleMethods lists and copies the
        /// new id. It also clears GrainCarrierId when the reference was set to null directly.
        /// </summary>
        private void FixupGrainCarrier(GrainCarrier previousValue)
        {
            if (previousValue != null && previousValue.CompanyCarrierSampleMethods.Contains(this))
            {
                previousValue.CompanyCarrierSampleMethods.Remove(this);
            }

            if (GrainCarrier != null)
            {
                if (!GrainCarrier.CompanyCarrierSampleMethods.Contains(this))
                {
                    GrainCarrier.CompanyCarrierSampleMethods.Add(this);
                }
                if (GrainCarrierId != GrainCarrier.GrainCarrierId)
                {
                    GrainCarrierId = GrainCarrier.GrainCarrierId;
                }
            }
            else if (!_settingFK)
            {
                // Reached when GrainCarrier = null is assigned outside the id setter. The id
                // setter then finds no attached carrier and stores null, so the reference and the
                // id both end empty.
                GrainCarrierId = null;
            }
        }
    
        /// <summary>
        /// Same as FixupGrainCarrier, for SampleMethod and SampleMethodId.
        /// </summary>
        private void FixupSampleMethod(SampleMethod previousValue)
        {
            if (previousValue != null && previousValue.CompanyCarrierSampleMethods.Contains(this))
            {
                previousValue.CompanyCarrierSampleMethods.Remove(this);
            }

            if (SampleMethod != null)
            {
                if (!SampleMethod.CompanyCarrierSampleMethods.Contains(this))
                {
                    SampleMethod.CompanyCarrierSampleMethods.Add(this);
                }
                if (SampleMethodId != SampleMethod.SampleMethodId)
                {
                    SampleMethodId = SampleMethod.SampleMethodId;
                }
            }
            else if (!_settingFK)
            {
                // A direct SampleMethod = null also empties SampleMethodId. This is skipped when
                // the clear came from the id setter, which stores its own value next.
                SampleMethodId = null;
            }
        }
    
        /// <summary>
        /// Moves this row between the companies' CompanyCarrierSampleMethods lists and copies the
        /// id. A null company leaves the int InspectionCompanyId unchanged.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.CompanyCarrierSampleMethods.Contains(this))
            {
                previousValue.CompanyCarrierSampleMethods.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CompanyCarrierSampleMethods.Contains(this))
                {
                    InspectionCompany.CompanyCarrierSampleMethods.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }
    
        /// <summary>
        /// Points added Inspection items at this row through their CompanyCarrierSampleMethod
        /// reference. It clears that reference on removed items that still point here.
        /// </summary>
        private void FixupInspections(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (var item in e.NewItems)
                {
                    ((Inspection)item).CompanyCarrierSampleMethod = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (var item in e.OldItems)
                {
                    if (ReferenceEquals(((Inspection)item).CompanyCarrierSampleMethod, this))
                    {
                        ((Inspection)item).CompanyCarrierSampleMethod = null;
                    }
                }
            }
        }

        #endregion
    
    }
    
    /// <summary>
    /// Consignee entity with contact, login and result-preference fields. It has an optional
    /// InspectionCompany link, whose nullable id is guarded by _settingFK as in
    /// CompanyCarrierSampleMethod, and three child collections.
    /// </summary>
    [Serializable()]
    public class Consignee
    {
        /// <summary>
        /// Shows the consignee by Name, which is null while Name is unset.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }


        #region Primitive Properties
    
        public virtual int ConsigneeId
        {
            get;
            set;
        }
    
        public virtual string Name
        {
            get;
            set;
        }
    
        public virtual string Code
        {
            get;
            set;
        }
    
        public virtual string Email
        {
            get;
            set;
        }
    
        public virtual string Fax
        {
            get;
            set;
        }
    
        public virtual string PreferredResults
        {
            get;
            set;
        }
    
        public virtual string Username
        {
            get;
            set;
        }
    
        public virtual string Password
        {
            get;
            set;
        }
    
        public virtual string Notes
        {
            get;
            set;
        }
    
        public virtual Nullable<bool> BoolObsolete
        {
            get { return _boolObsolete; }
            set { _boolObsolete = value; }
        }

        /// <summary>
        /// The field starts as false, so a new Consignee reads false rather than null until null is
        /// assigned.
        /// </summary>
        private Nullable<bool> _boolObsolete = false;
    
        public virtual Nullable<System.DateTime> DateOfObsolete
        {
            get;
            set;
        }
    
        public virtual string CertEmail
        {
            get;
            set;
        }
    
        /// <summary>
        /// Optional company id. The flag keeps FixupInspectionCompany from nulling the id while a
        /// mismatching company is dropped here, so the new value survives.
        /// </summary>
        public virtual Nullable<int> InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_inspectionCompanyId != value)
                    {
                        if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                        {
                            InspectionCompany = null;
                        }
                        _inspectionCompanyId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }

        private Nullable<int> _inspectionCompanyId;

        /// <summary>
        /// Raised only while the InspectionCompanyId setter runs.
        /// </summary>
        private bool _settingFK;

        #endregion
    
        #region Navigation Properties

        /// <summary>
        /// Inspections for this consignee, created on first read with FixupInspections attached.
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
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInspections;
                    }
                }
            }
        }
        private FixupCollection<Inspection> _inspections;
    
        /// <summary>
        /// GIGUser children, created on first read with FixupGIGUsers attached. Replacing the
        /// collection only moves the handler.
        /// </summary>
        public virtual FixupCollection<GIGUser> GIGUsers
        {
            get
            {
                if (_gIGUsers == null)
                {
                    var newCollection = new FixupCollection<GIGUser>();
                    newCollection.CollectionChanged += FixupGIGUsers;
                    _gIGUsers = newCollection;
                }
                return _gIGUsers;
            }
            set
            {
                if (!ReferenceEquals(_gIGUsers, value))
                {
                    var previousValue = _gIGUsers;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupGIGUsers;
                    }
                    _gIGUsers = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupGIGUsers;
                    }
                }
            }
        }
        private FixupCollection<GIGUser> _gIGUsers;
    
        /// <summary>
        /// Inverse side of ConsigneeConfig.Consignee. Adding a config here sets its Consignee to
        /// this object. That setter runs FixupConsignee, which finds the config already present and
        /// syncs its ConsigneeId.
        /// </summary>
        public virtual FixupCollection<ConsigneeConfig> ConsigneeConfigs
        {
            get
            {
                if (_consigneeConfigs == null)
                {
                    var newCollection = new FixupCollection<ConsigneeConfig>();
                    newCollection.CollectionChanged += FixupConsigneeConfigs;
                    _consigneeConfigs = newCollection;
                }
                return _consigneeConfigs;
            }
            set
            {
                if (!ReferenceEquals(_consigneeConfigs, value))
                {
                    var previousValue = _consigneeConfigs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupConsigneeConfigs;
                    }
                    _consigneeConfigs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupConsigneeConfigs;
                    }
                }
            }
        }
        private FixupCollection<ConsigneeConfig> _consigneeConfigs;
    
        /// <summary>
        /// Optional company reference, kept in step with InspectionCompanyId and the company's
        /// Consignees list by FixupInspectionCompany.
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

        #endregion
        #region Association Fixup
    
        /// <summary>
        /// Moves this consignee between the companies' Consignees lists and copies the id.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.Consignees.Contains(this))
            {
                previousValue.Consignees.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.Consignees.Contains(this))
                {
                    InspectionCompany.Consignees.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
            else if (!_settingFK)
            {
                // A direct InspectionCompany = null also empties the nullable id. This is skipped
                // when the id setter caused the clear.
                InspectionCompanyId = null;
            }
        }
    
        /// <summary>
        /// Points added Inspection items at this consignee and clears the Consignee of removed
        /// items that still point here.
        /// </summary>
        private void FixupInspections(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (var item in e.NewItems)
                {
                    ((Inspection)item).Consignee = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (var item in e.OldItems)
                {
                    if (ReferenceEquals(((Inspection)item).Consignee, this))
                    {
                        ((Inspection)item).Consignee = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Same handling for GIGUser items and their Consignee reference.
        /// </summary>
        private void FixupGIGUsers(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (var item in e.NewItems)
                {
                    ((GIGUser)item).Consignee = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (var item in e.OldItems)
                {
                    if (ReferenceEquals(((GIGUser)item).Consignee, this))
                    {
                        ((GIGUser)item).Consignee = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Same handling for ConsigneeConfig items, whose setter also syncs their ConsigneeId.
        /// </summary>
        private void FixupConsigneeConfigs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (var item in e.NewItems)
                {
                    ((ConsigneeConfig)item).Consignee = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (var item in e.OldItems)
                {
                    // Trace: config c is in this list and a caller sets c.Consignee = other.
                    // FixupConsignee removes c here, this handler sees c.Consignee == other and
                    // leaves it, so the move holds.
                    if (ReferenceEquals(((ConsigneeConfig)item).Consignee, this))
                    {
                        ((ConsigneeConfig)item).Consignee = null;
                    }
                }
            }
        }

        #endregion
    
    }
    
    #region ConsigneeConfig
    
    /// <summary>
    /// Settings row for one company and consignee pair, holding a results fax number. Both links
    /// use required int ids kept in step with each side's ConsigneeConfigs collection.
    /// </summary>
    [Serializable()]
    public class ConsigneeConfig
    {
        #region Primitive Properties
    
        public virtual long ConsigneeConfigId
        {
            get;
            set;
        }
    
        /// <summary>
        /// If the attached InspectionCompany has a different id, it is detached first, then the new
        /// id is stored.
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
        /// Same rule for Consignee. A mismatching id drops the reference, which removes this row
        /// from that consignee's ConsigneeConfigs.
        /// </summary>
        public virtual int ConsigneeId
        {
            get { return _consigneeId; }
            set
            {
                if (_consigneeId != value)
                {
                    if (Consignee != null && Consignee.ConsigneeId != value)
                    {
                        Consignee = null;
                    }
                    _consigneeId = value;
                }
            }
        }
        private int _consigneeId;
    
        public virtual string ResultsFaxNumber
        {
            get;
            set;
        }

        #endregion
        #region Navigation Properties
    
        /// <summary>
        /// Stored first, then handed to FixupInspectionCompany with the old value. Assigning the
        /// same object does nothing.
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
        /// Stored first, then handed to FixupConsignee with the old value. Assigning the same
        /// object does nothing.
        /// </summary>
        public virtual Consignee Consignee
        {
            get { return _consignee; }
            set
            {
                if (!ReferenceEquals(_consignee, value))
                {
                    var previousValue = _consignee;
                    _consignee = value;
                    FixupConsignee(previousValue);
                }
            }
        }
        private Consignee _consignee;


        #endregion
        #region Association Fixup
    
        /// <summary>
        /// Moves this row between the companies' ConsigneeConfigs lists and copies the id. A null
        /// company leaves InspectionCompanyId unchanged.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.ConsigneeConfigs.Contains(this))
            {
                previousValue.ConsigneeConfigs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.ConsigneeConfigs.Contains(this))
                {
                    InspectionCompany.ConsigneeConfigs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }
    
        /// <summary>
        /// Moves this row between the consignees' ConsigneeConfigs lists and copies the id. A null
        /// consignee leaves ConsigneeId unchanged.
        /// </summary>
        private void FixupConsignee(Consignee previousValue)
        {
            if (previousValue != null && previousValue.ConsigneeConfigs.Contains(this))
            {
                previousValue.ConsigneeConfigs.Remove(this);
            }

            if (Consignee != null)
            {
                if (!Consignee.ConsigneeConfigs.Contains(this))
                {
                    Consignee.ConsigneeConfigs.Add(this);
                }
                if (ConsigneeId != Consignee.ConsigneeId)
                {
                    ConsigneeId = Consignee.ConsigneeId;
                }
            }
        }

        #endregion
    
    }

    #endregion
    
    #region ConsigneeEmailData
    /// <summary>
    /// Flat data holder with only auto-properties. It has no Serializable attribute, no references
    /// and no fixup, so nothing here ties its ids to the entities above.
    /// </summary>
    public class ConsigneeEmailData
    {
        public int ConsigneeId { get; set; }
        public string ConsigneeName { get; set; }
        public string PreferredResults { get; set; }
        public long NumberOfTickets { get; set; }
        public int InspectionCompanyId { get; set; }
    }

    #endregion
    
    #endregion
    
}
