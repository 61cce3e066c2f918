/*
 * Defines entity classes whose reference properties and child collections keep both ends of each
 * relationship in step in memory. Setting a reference stores it first, then a private Fixup method
 * removes the object from the old parent's collection, adds it to the new parent's collection and
 * copies the parent's key into the foreign-key property. Child collections are created on first
 * read and hooked to a CollectionChanged handler. That handler points each added item at the owner
 * and detaches each removed item that still points at it. Foreign-key setters work the other way,
 * dropping a loaded reference whose key no longer matches the new value. ReferenceEquals and
 * Contains guards end the mutual calls after one round trip.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;

namespace POCO_Entities
{
    /// <summary>
    /// Child side of two many-to-one links: to GIGUser through a nullable key and to Customer
    /// through a required int key. Each link is held as both a key field and a reference field, and
    /// the setters keep the two consistent.
    /// </summary>
    public class GIGMember
    {
        /// <summary>
        /// Backing field for GIGUserId; null means no GIGUser, and FixupGIGUser writes null here
        /// when the reference is cleared directly.
        /// </summary>
        private System.Nullable< System.Int64 > _gIGUserId;
        private System.Int32 _customerId;
        /// <summary>
        /// The reference fields are assigned only inside their navigation setters, so every change
        /// to them runs the matching Fixup method.
        /// </summary>
        private GIGUser _gIGUser;
        private Customer _customer;
        // Foreign keys

        private bool _settingFK = false;

        #region Primitive Properties

        
        
        /// <summary>
        /// Own key of the member; a plain auto-property that plays no part in the fixup logic.
        /// </summary>
        public virtual System.Int64 GIGMemberId
        {
            get;
            set;
        }
        
        /// <summary>
        /// Changing the key to a value the loaded GIGUser does not carry drops that reference, so
        /// the key and the reference never disagree; assigning the current value leaves everything
        /// untouched.
        /// </summary>
        public virtual System.Nullable<System.Int64> GIGUserId
        {
            get { return _gIGUserId; }
            set
            {
                try
                {
                    // Raised for the whole setter so that clearing GIGUser below does not make
                    // FixupGIGUser write null into the key that is about to be assigned; the
                    // finally block lowers it again even if a fixup throws.
                    _settingFK = true;
                    if (_gIGUserId != value)
                    {
                        // Example: GIGUser has GIGUserId 3 and value is 5, so GIGUser becomes
                        // null, this member leaves the old user's GIGMembers, and then the key
                        // becomes 5; if value were 3 the reference would be kept.
                        if (GIGUser != null && GIGUser.GIGUserId != value)
                        {
                            GIGUser = null;
                        }
                        _gIGUserId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        
        /// <summary>
        /// Same guarded pattern as GIGUserId for the required Customer link; CustomerId is an int,
        /// so there is no null case to handle.
        /// </summary>
        public virtual System.Int32 CustomerId
        {
            get { return _customerId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_customerId != value)
                    {
                        // Example: with Customer.CustomerId 7 and value 9, Customer is set to
                        // null, which removes this member from that customer's GIGMembers, and
                        // only then is the key stored as 9.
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

        #endregion

        #region Navigation Properties
        
        /// <summary>
        /// The new reference is stored before FixupGIGUser runs, so when the fixup adds this member
        /// to the new user's GIGMembers and that user's collection handler assigns GIGUser = this,
        /// the ReferenceEquals guard finds the same object and stops.
        /// </summary>
        public virtual GIGUser GIGUser
        {
            get
            {
                return _gIGUser;
            }
            set
            {
                // This guard is what ends the mutual calls between this setter and
                // GIGUser.FixupGIGMembers; assigning the current reference again does nothing.
                if (!ReferenceEquals(_gIGUser, value))
                {
                    var previousValue = _gIGUser;
                    _gIGUser = value;
                    FixupGIGUser(previousValue);
                }
            }
        }
        
        /// <summary>
        /// Same shape as GIGUser; Customer's FixupGIGMembers handler calls back into this setter
        /// with the same object, and the ReferenceEquals check turns that call into a no-op.
        /// </summary>
        public virtual Customer Customer
        {
            get
            {
                return _customer;
            }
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
        
        #endregion
        #region Association Fixup

        /// <summary>
        /// Runs after _gIGUser already holds the new reference and brings three things into line:
        /// the old user's GIGMembers, the new user's GIGMembers and the GIGUserId key.
        /// </summary>
        private void FixupGIGUser(GIGUser previousValue)
        {
            // Removing here raises the old user's collection handler, but that handler only clears
            // GIGUser when it still points at the old user; it no longer does, so the new
            // reference survives.
            if (previousValue != null && previousValue.GIGMembers.Contains(this))
            {
                previousValue.GIGMembers.Remove(this);
            }
    
            if (GIGUser != null)
            {
                // The Contains check prevents a second add when this fixup was itself started by
                // the new user's collection handler adding the member.
                if (!GIGUser.GIGMembers.Contains(this))
                {
                    GIGUser.GIGMembers.Add(this);
                }
                // Copies the parent's key through the GIGUserId setter, which sees a GIGUser with
                // a matching key and therefore keeps the reference.
                if (GIGUserId != GIGUser.GIGUserId)
                {
                    GIGUserId = GIGUser.GIGUserId;
                }
            }
            else if (!_settingFK)
            {
                // Reached when GIGUser is set to null directly rather than through the key setter,
                // so the key is cleared to match; when the key setter itself dropped the
                // reference, _settingFK skips this so the incoming key is not overwritten.
                GIGUserId = null;
            }
        }
        
        /// <summary>
        /// Mirrors FixupGIGUser for the Customer link, but has no branch for a null Customer, so
        /// clearing the reference leaves CustomerId at its last value.
        /// </summary>
        private void FixupCustomer(Customer previousValue)
        {
            if (previousValue != null && previousValue.GIGMembers.Contains(this))
            {
                previousValue.GIGMembers.Remove(this);
            }
    
            if (Customer != null)
            {
                if (!Customer.GIGMembers.Contains(this))
                {
                    Customer.GIGMembers.Add(this);
                }
                // Example: attaching a Customer whose CustomerId is 12 while CustomerId is 0 sets
                // CustomerId to 12 through its setter, which keeps the reference because the keys
                // now match.
                if (CustomerId != Customer.CustomerId)
                {
                    CustomerId = Customer.CustomerId;
                }
            }
        }

        #endregion

    }

    /// <summary>
    /// Parent of GIGMember through GIGMembers and optional child of Consignee through ConsigneeId
    /// and the Consignee reference, using the same fixup pattern as GIGMember.
    /// </summary>
    public class GIGUser
    {
        private System.Nullable< System.Int32 > _consigneeId;
        private Consignee _consignee;
        /// <summary>
        /// Stays null until GIGMembers is first read, when the getter creates and wires it.
        /// </summary>
        private FixupCollection<GIGMember> _gIGMembers;
        // Foreign keys

        private bool _settingFK = false;

        #region Primitive Properties

        
        
        public virtual System.Int64 GIGUserId
        {
            get;
            set;
        }
        
        public virtual System.String Username
        {
            get;
            set;
        }
        
        public virtual System.String Password
        {
            get;
            set;
        }
        
        /// <summary>
        /// Same guarded key setter as GIGMember.GIGUserId: a loaded Consignee with a different key
        /// is dropped, and _settingFK stops FixupConsignee from writing null back while that
        /// happens.
        /// </summary>
        public virtual System.Nullable<System.Int32> ConsigneeId
        {
            get { return _consigneeId; }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_consigneeId != value)
                    {
                        if (Consignee != null && Consignee.ConsigneeId != value)
                        {
                            Consignee = null;
                        }
                        _consigneeId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        
        public virtual System.String GIGCustomerName
        {
            get;
            set;
        }

        #endregion

        #region Navigation Properties
        
        /// <summary>
        /// Stores the new Consignee, then FixupConsignee moves this user between the two
        /// consignees' GIGUsers collections and copies the consignee's key.
        /// </summary>
        public virtual Consignee Consignee
        {
            get
            {
                return _consignee;
            }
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
        
        /// <summary>
        /// The lazily created collection is subscribed to FixupGIGMembers before it is stored, so
        /// every change made through it reaches the member side.
        /// </summary>
        public virtual FixupCollection<GIGMember> GIGMembers
        {
            get
            {
                if (_gIGMembers == null)
                {
                    var newCollection = new FixupCollection<GIGMember>();
                    newCollection.CollectionChanged += FixupGIGMembers;
                    _gIGMembers = newCollection;
                }
                return _gIGMembers;
            }
            set
            {
                // Replacing the collection moves the handler from the old instance to the new one;
                // members already inside the assigned collection are not re-pointed, because only
                // later changes raise the event.
                if (!ReferenceEquals(_gIGMembers, value))
                {
                    var previousValue = _gIGMembers;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupGIGMembers;
                    }
                    _gIGMembers = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupGIGMembers;
                    }
                }
            }
        }
        
        #endregion
        #region Association Fixup

        /// <summary>
        /// Same steps as GIGMember.FixupGIGUser; clearing Consignee directly sets ConsigneeId to
        /// null unless the ConsigneeId setter is the caller.
        /// </summary>
        private void FixupConsignee(Consignee previousValue)
        {
            if (previousValue != null && previousValue.GIGUsers.Contains(this))
            {
                previousValue.GIGUsers.Remove(this);
            }
    
            if (Consignee != null)
            {
                if (!Consignee.GIGUsers.Contains(this))
                {
                    Consignee.GIGUsers.Add(this);
                }
                if (ConsigneeId != Consignee.ConsigneeId)
                {
                    ConsigneeId = Consignee.ConsigneeId;
                }
            }
            else if (!_settingFK)
            {
                ConsigneeId = null;
            }
        }
        
        /// <summary>
        /// Makes the member side agree with the collection: each added item gets GIGUser = this,
        /// and that item's fixup finds it already in the list and does not add it twice.
        /// </summary>
        private void FixupGIGMembers(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (GIGMember item in e.NewItems)
                {
                    item.GIGUser = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (GIGMember item in e.OldItems)
                {
                    // Only members still pointing at this user are detached; a member already
                    // moved to another user keeps its new reference, which is the case when
                    // GIGMember.FixupGIGUser removes it from the old list.
                    if (ReferenceEquals(item.GIGUser, this))
                    {
                        item.GIGUser = null;
                    }
                }
            }
        }

        #endregion

    }

    /// <summary>
    /// Child of ACCAbbreviation through a required Int64 key; there is no _settingFK flag here
    /// because FixupACCAbbreviation never writes the key when the reference is null.
    /// </summary>
    [Serializable]
    public class Grade
    {
        
        private System.Int64 _aCCAbbreviationId;
        private ACCAbbreviation _aCCAbbreviation;
        

        #region Primitive Properties

        
        
        public virtual System.Int64 GradeId
        {
            get;
            set;
        }
        
        public virtual System.Int64 ACCAbbreviationId
        {
            get { return _aCCAbbreviationId; }
            set
            {
                // Example: with ACCAbbreviation loaded at id 4, assigning 4 keeps it, while
                // assigning 6 clears the reference, which removes this grade from that
                // abbreviation's Grades, and then stores 6.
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
        
        public virtual System.Boolean IsActive
        {
            get;
            set;
        }
        
        public virtual System.String GradeValue
        {
            get;
            set;
        }

        #endregion

        #region Navigation Properties
        
        /// <summary>
        /// Stores the new reference before FixupACCAbbreviation, so the abbreviation's collection
        /// handler sees this grade already pointing at it.
        /// </summary>
        public virtual ACCAbbreviation ACCAbbreviation
        {
            get
            {
                return _aCCAbbreviation;
            }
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
        
        #endregion
        #region Association Fixup

        /// <summary>
        /// Same steps as the other reference fixups; with no else branch, setting ACCAbbreviation
        /// to null leaves ACCAbbreviationId unchanged.
        /// </summary>
        private void FixupACCAbbreviation(ACCAbbreviation previousValue)
        {
            if (previousValue != null && previousValue.Grades.Contains(this))
            {
                previousValue.Grades.Remove(this);
            }
    
            if (ACCAbbreviation != null)
            {
                if (!ACCAbbreviation.Grades.Contains(this))
                {
                    ACCAbbreviation.Grades.Add(this);
                }
                if (ACCAbbreviationId != ACCAbbreviation.ACCAbbreviationId)
                {
                    ACCAbbreviationId = ACCAbbreviation.ACCAbbreviationId;
                }
            }
        }

        #endregion

    }

    /// <summary>
    /// Child of InspectionCompany and parent of Inspection, with the same fixup pattern, plus a
    /// typed member-by-member copy through Clone.
    /// </summary>
    public class InspectionCompanyConfig : ICloneable
    {
        /// <summary>
        /// Nullable flag that starts as false rather than null on a new object.
        /// </summary>
        private System.Nullable<System.Boolean> _boolObsolete = false;  // default value
        private System.Int32 _inspectionCompanyId;
        /// <summary>
        /// Each new config gets its own FullAddress created here; Clone then replaces it with the
        /// source's value.
        /// </summary>
        private FullAddress _fullAddress = new FullAddress();  // default value
        private InspectionCompany _inspectionCompany;
        private FixupCollection<Inspection> _inspections;
        

        #region ICloneable Members

        /// <summary>This method is to implement the ICloneable interface.
        /// </summary>
        object ICloneable.Clone()
        {
            // Forwards to the typed Clone so both entry points produce the same copy.
            return Clone();
		}
        /// <summary>This method is used to clone the current instance.
        /// To be used instead of the Icloneable.Clone() that returns an Object.
        /// </summary>
        public InspectionCompanyConfig Clone()
        {
            // Values and references are copied one by one: the Logo and Watermark arrays and the
            // InspectionCompany reference are shared with the source rather than duplicated, and
            // Inspections is not copied, so the clone starts with none.
            InspectionCompanyConfig newEntity = new InspectionCompanyConfig();

            newEntity.BoolObsolete = this.BoolObsolete;
            newEntity.BoolShowLogo = this.BoolShowLogo;
            newEntity.CertPrefix = this.CertPrefix;
            newEntity.DateOfObsolete = this.DateOfObsolete;
            newEntity.FullAddress = this.FullAddress;
            // Assigning InspectionCompany runs FixupInspectionCompany, which adds the clone to
            // that company's InspectionCompanyConfigs and copies its key, so the key assignment
            // two lines down changes nothing; if the source has no InspectionCompany, that line
            // copies the key directly.
            newEntity.InspectionCompany = this.InspectionCompany;
            // The own key is copied too, so the clone carries the same InspectionCompanyConfigId
            // as the source.
            newEntity.InspectionCompanyConfigId = this.InspectionCompanyConfigId;
            newEntity.InspectionCompanyId = this.InspectionCompanyId;
            newEntity.Logo = this.Logo;
            newEntity.Name = this.Name;
            newEntity.TopMarginBottom = this.TopMarginBottom;
            newEntity.TopMarginTop = this.TopMarginTop;
            newEntity.Watermark = this.Watermark;
            
            return newEntity;
		}
                
        #endregion        

        #region Primitive Properties

        public virtual System.Int32 InspectionCompanyConfigId
        {
            get;
            set;
        }
        
        public virtual System.String Name
        {
            get;
            set;
        }
        
        public virtual System.Nullable<System.Decimal> TopMarginTop
        {
            get;
            set;
        }
        
        public virtual System.Nullable<System.Boolean> BoolShowLogo
        {
            get;
            set;
        }
        
        public virtual System.Nullable<System.Decimal> TopMarginBottom
        {
            get;
            set;
        }
        
        public virtual System.String CertPrefix
        {
            get;
            set;
        }
        
        public virtual System.Nullable<System.Boolean> BoolObsolete
        {
            get { return _boolObsolete; }
            set { _boolObsolete = value; }
        }
        
        public virtual System.Nullable<System.DateTime> DateOfObsolete
        {
            get;
            set;
        }
        
        /// <summary>
        /// No _settingFK flag is needed here because FixupInspectionCompany has no null branch, so
        /// clearing the reference inside this setter cannot overwrite the key.
        /// </summary>
        public virtual System.Int32 InspectionCompanyId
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
        
        public virtual System.Byte[] Logo
        {
            get;
            set;
        }
        
        public virtual System.Byte[] Watermark
        {
            get;
            set;
        }

        public virtual FullAddress FullAddress
        {
            get { return _fullAddress; }
            set { _fullAddress = value; }
        }

        #endregion

        #region Navigation Properties
        
        /// <summary>
        /// Stores the new company, then FixupInspectionCompany moves this config between the
        /// companies' InspectionCompanyConfigs and copies InspectionCompanyId.
        /// </summary>
        public virtual InspectionCompany InspectionCompany
        {
            get
            {
                return _inspectionCompany;
            }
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
        /// Created and hooked to FixupInspections on first read; a replacement collection takes
        /// over the handler, but inspections already inside it are not re-pointed.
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
        
        #endregion
        #region Association Fixup

        /// <summary>
        /// Moves this config from the old company's InspectionCompanyConfigs to the new one's and
        /// copies the key; setting the company to null leaves InspectionCompanyId as it was.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.InspectionCompanyConfigs.Contains(this))
            {
                previousValue.InspectionCompanyConfigs.Remove(this);
            }
    
            if (InspectionCompany != null)
            {
                if (!InspectionCompany.InspectionCompanyConfigs.Contains(this))
                {
                    InspectionCompany.InspectionCompanyConfigs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }
        
        /// <summary>
        /// Added inspections are pointed at this config through Inspection.InspectionCompanyConfig;
        /// removed ones are cleared only if they still point here, so an inspection moved to
        /// another config keeps that link.
        /// </summary>
        private void FixupInspections(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.InspectionCompanyConfig = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompanyConfig, this))
                    {
                        item.InspectionCompanyConfig = null;
                    }
                }
            }
        }

        #endregion

    }

    /// <summary>
    /// Parent with five child collections (Payments, Invoices, CustomerConfigs, Statements,
    /// GIGMembers) and a required link to InspectionCompany; each collection has its own handler
    /// that sets the child's Customer reference.
    /// </summary>
    public class Customer
    {
        private System.Int32 _inspectionCompanyId;
        private FixupCollection<Payment> _payments;
        private InspectionCompany _inspectionCompany;
        private FixupCollection<Invoice> _invoices;
        private FixupCollection<CustomerConfig> _customerConfigs;
        private FixupCollection<Statement> _statements;
        private FixupCollection<GIGMember> _gIGMembers;
        

        #region Primitive Properties

        
        
        public virtual System.Int32 CustomerId
        {
            get;
            set;
        }
        
        /// <summary>
        /// Drops a loaded InspectionCompany whose key differs from the new value, which removes
        /// this customer from that company's Customers, before storing the key.
        /// </summary>
        public virtual System.Int32 InspectionCompanyId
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
        
        public virtual System.Nullable<System.Decimal> StartBalance
        {
            get;
            set;
        }
        
        public virtual System.Nullable<System.Decimal> Balance
        {
            get;
            set;
        }
        
        public virtual System.String PreferredResults
        {
            get;
            set;
        }
        
        public virtual System.Nullable<System.Decimal> FaxFee
        {
            get;
            set;
        }
        
        public virtual System.String Contact
        {
            get;
            set;
        }
        
        public virtual System.String Notes
        {
            get;
            set;
        }
        
        public virtual System.String Email
        {
            get;
            set;
        }
        
        public virtual System.Nullable<System.Decimal> EmailFee
        {
            get;
            set;
        }
        
        public virtual System.String Phone2
        {
            get;
            set;
        }
        
        public virtual System.String ResultsFax
        {
            get;
            set;
        }
        
        public virtual System.String ResultsEmail
        {
            get;
            set;
        }
        
        public virtual System.String LastInvoice
        {
            get;
            set;
        }
        
        public virtual System.String Password
        {
            get;
            set;
        }
        
        public virtual System.String CertificateEmail
        {
            get;
            set;
        }
        
        public virtual System.String Phone
        {
            get;
            set;
        }
        
        public virtual System.String Fax
        {
            get;
            set;
        }
        
        public virtual System.String UserName
        {
            get;
            set;
        }
        
        public virtual System.String PreferredStatementResults
        {
            get;
            set;
        }
        
        public virtual System.String StatementEmail
        {
            get;
            set;
        }

        #endregion

        #region Navigation Properties
        
        /// <summary>
        /// Lazily created and hooked to FixupPayments; the same getter and setter pattern repeats
        /// for Invoices, CustomerConfigs, Statements and GIGMembers, each with its own handler.
        /// </summary>
        public virtual FixupCollection<Payment> Payments
        {
            get
            {
                if (_payments == null)
                {
                    var newCollection = new FixupCollection<Payment>();
                    newCollection.CollectionChanged += FixupPayments;
                    _payments = newCollection;
                }
                return _payments;
            }
            set
            {
                // Swapping collections moves the handler so the old instance stops affecting this
                // customer's payments; payments already in the new collection keep whatever
                // Customer they had.
                if (!ReferenceEquals(_payments, value))
                {
                    var previousValue = _payments;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupPayments;
                    }
                    _payments = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupPayments;
                    }
                }
            }
        }
        
        /// <summary>
        /// Stores the new company before FixupInspectionCompany, so that company's Customers
        /// handler sees this customer already linked.
        /// </summary>
        public virtual InspectionCompany InspectionCompany
        {
            get
            {
                return _inspectionCompany;
            }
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
                    var previousValue = _invoices;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInvoices;
                    }
                    _invoices = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInvoices;
                    }
                }
            }
        }
        
        public virtual FixupCollection<CustomerConfig> CustomerConfigs
        {
            get
            {
                if (_customerConfigs == null)
                {
                    var newCollection = new FixupCollection<CustomerConfig>();
                    newCollection.CollectionChanged += FixupCustomerConfigs;
                    _customerConfigs = newCollection;
                }
                return _customerConfigs;
            }
            set
            {
                if (!ReferenceEquals(_customerConfigs, value))
                {
                    var previousValue = _customerConfigs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCustomerConfigs;
                    }
                    _customerConfigs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCustomerConfigs;
                    }
                }
            }
        }
        
        public virtual FixupCollection<Statement> Statements
        {
            get
            {
                if (_statements == null)
                {
                    var newCollection = new FixupCollection<Statement>();
                    newCollection.CollectionChanged += FixupStatements;
                    _statements = newCollection;
                }
                return _statements;
            }
            set
            {
                if (!ReferenceEquals(_statements, value))
                {
                    var previousValue = _statements;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupStatements;
                    }
                    _statements = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupStatements;
                    }
                }
            }
        }
        
        public virtual FixupCollection<GIGMember> GIGMembers
        {
            get
            {
                if (_gIGMembers == null)
                {
                    var newCollection = new FixupCollection<GIGMember>();
                    newCollection.CollectionChanged += FixupGIGMembers;
                    _gIGMembers = newCollection;
                }
                return _gIGMembers;
            }
            set
            {
                if (!ReferenceEquals(_gIGMembers, value))
                {
                    var previousValue = _gIGMembers;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupGIGMembers;
                    }
                    _gIGMembers = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupGIGMembers;
                    }
                }
            }
        }
        
        #endregion
        #region Association Fixup

        /// <summary>
        /// Moves this customer from the old company's Customers to the new one's and copies
        /// InspectionCompanyId; a null company leaves the key unchanged.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.Customers.Contains(this))
            {
                previousValue.Customers.Remove(this);
            }
    
            if (InspectionCompany != null)
            {
                if (!InspectionCompany.Customers.Contains(this))
                {
                    InspectionCompany.Customers.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }
        
        /// <summary>
        /// Keeps each Payment's Customer reference matching its membership in Payments: added
        /// payments point here, removed ones are cleared only if they still do.
        /// </summary>
        private void FixupPayments(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Payment item in e.NewItems)
                {
                    item.Customer = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Payment item in e.OldItems)
                {
                    // The ownership test keeps a payment that was moved to another customer
                    // attached to that customer instead of detaching it.
                    if (ReferenceEquals(item.Customer, this))
                    {
                        item.Customer = null;
                    }
                }
            }
        }
        
        /// <summary>
        /// Same handler shape for Invoices, driving Invoice.Customer.
        /// </summary>
        private void FixupInvoices(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Invoice item in e.NewItems)
                {
                    item.Customer = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Invoice item in e.OldItems)
                {
                    if (ReferenceEquals(item.Customer, this))
                    {
                        item.Customer = null;
                    }
                }
            }
        }
        
        /// <summary>
        /// Adding a CustomerConfig here sets its Customer, whose FixupCustomer finds it already in
        /// CustomerConfigs and copies CustomerId into it.
        /// </summary>
        private void FixupCustomerConfigs(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CustomerConfig item in e.NewItems)
                {
                    item.Customer = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (CustomerConfig item in e.OldItems)
                {
                    if (ReferenceEquals(item.Customer, this))
                    {
                        item.Customer = null;
                    }
                }
            }
        }
        
        /// <summary>
        /// Same handler shape for Statements, driving Statement.Customer.
        /// </summary>
        private void FixupStatements(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Statement item in e.NewItems)
                {
                    item.Customer = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Statement item in e.OldItems)
                {
                    if (ReferenceEquals(item.Customer, this))
                    {
                        item.Customer = null;
                    }
                }
            }
        }
        
        /// <summary>
        /// Counterpart of GIGMember.Customer; adding a member here sets its Customer, whose
        /// FixupCustomer finds the member already in this list and copies CustomerId.
        /// </summary>
        private void FixupGIGMembers(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (GIGMember item in e.NewItems)
                {
                    item.Customer = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (GIGMember item in e.OldItems)
                {
                    if (ReferenceEquals(item.Customer, this))
                    {
                        item.Customer = null;
                    }
                }
            }
        }

        #endregion

    }

    /// <summary>
    /// Child of Customer, parent of Inspections, LocationInspections and EmailStatements, and
    /// linked one-to-one to other CustomerConfig objects through CustomerConfigNew and
    /// CustomerConfigOld.
    /// </summary>
    public class CustomerConfig
    {
        private System.Nullable<System.Boolean> _boolObsolete = false;  // default value
        private System.Int32 _customerId;
        private FullAddress _fullAddress = new FullAddress();  // default value
        private FixupCollection<Inspection> _inspections;
        private FixupCollection<Inspection> _locationInspections;
        private Customer _customer;
        /// <summary>
        /// The two self-references form a chain between configs; each setter's fixup writes the
        /// opposite property on the other config.
        /// </summary>
        private CustomerConfig _customerConfigNew;
        private CustomerConfig _customerConfigOld;
        private FixupCollection<EmailStatement> _emailStatements;
        /// <summary>
        /// Returns Name unchanged, so a config with no Name shows as null.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }

        #region Primitive Properties

        
        
        public virtual System.Int32 CustomerConfigId
        {
            get;
            set;
        }
        
        public virtual System.Nullable<System.Int32> Number
        {
            get;
            set;
        }
        
        public virtual System.String Name
        {
            get;
            set;
        }
        
        public virtual System.String Location
        {
            get;
            set;
        }
        
        public virtual System.Nullable<System.Boolean> BoolObsolete
        {
            get { return _boolObsolete; }
            set { _boolObsolete = value; }
        }
        
        public virtual System.Nullable<System.DateTime> DateOfObsolete
        {
            get;
            set;
        }
        
        /// <summary>
        /// Drops a loaded Customer whose CustomerId differs from the new value, removing this
        /// config from that customer's CustomerConfigs, before storing the key.
        /// </summary>
        public virtual System.Int32 CustomerId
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
        
        public virtual System.String Location_Name
        {
            get;
            set;
        }
        
        public virtual System.String Location_City
        {
            get;
            set;
        }
        
        public virtual System.String Location_State
        {
            get;
            set;
        }

        public virtual FullAddress FullAddress
        {
            get { return _fullAddress; }
            set { _fullAddress = value; }
        }

        #endregion

        #region Navigation Properties
        
        /// <summary>
        /// Drives Inspection.CustomerConfig through FixupInspections once created on first read.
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
        
        /// <summary>
        /// A second, separate collection of Inspection objects tied to
        /// Inspection.CustomerConfigLocation, so one inspection can be in one config's Inspections
        /// and another config's LocationInspections.
        /// </summary>
        public virtual FixupCollection<Inspection> LocationInspections
        {
            get
            {
                if (_locationInspections == null)
                {
                    var newCollection = new FixupCollection<Inspection>();
                    newCollection.CollectionChanged += FixupLocationInspections;
                    _locationInspections = newCollection;
                }
                return _locationInspections;
            }
            set
            {
                if (!ReferenceEquals(_locationInspections, value))
                {
                    var previousValue = _locationInspections;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupLocationInspections;
                    }
                    _locationInspections = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupLocationInspections;
                    }
                }
            }
        }
        
        public virtual Customer Customer
        {
            get
            {
                return _customer;
            }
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
        
        /// <summary>
        /// Setting this makes the target config's CustomerConfigOld point back at this config
        /// through FixupCustomerConfigNew.
        /// </summary>
        public virtual CustomerConfig CustomerConfigNew
        {
            get
            {
                return _customerConfigNew;
            }
            set
            {
                if (!ReferenceEquals(_customerConfigNew, value))
                {
                    var previousValue = _customerConfigNew;
                    _customerConfigNew = value;
                    FixupCustomerConfigNew(previousValue);
                }
            }
        }
        
        /// <summary>
        /// Mirror of CustomerConfigNew: the target config's CustomerConfigNew is made to point back
        /// at this one.
        /// </summary>
        public virtual CustomerConfig CustomerConfigOld
        {
            get
            {
                return _customerConfigOld;
            }
            set
            {
                if (!ReferenceEquals(_customerConfigOld, value))
                {
                    var previousValue = _customerConfigOld;
                    _customerConfigOld = value;
                    FixupCustomerConfigOld(previousValue);
                }
            }
        }
        
        public virtual FixupCollection<EmailStatement> EmailStatements
        {
            get
            {
                if (_emailStatements == null)
                {
                    var newCollection = new FixupCollection<EmailStatement>();
                    newCollection.CollectionChanged += FixupEmailStatements;
                    _emailStatements = newCollection;
                }
                return _emailStatements;
            }
            set
            {
                if (!ReferenceEquals(_emailStatements, value))
                {
                    var previousValue = _emailStatements;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupEmailStatements;
                    }
                    _emailStatements = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupEmailStatements;
                    }
                }
            }
        }
        
        #endregion
        #region Association Fixup

        /// <summary>
        /// Moves this config between the customers' CustomerConfigs and copies CustomerId; a null
        /// Customer leaves the key unchanged.
        /// </summary>
        private void FixupCustomer(Customer previousValue)
        {
            if (previousValue != null && previousValue.CustomerConfigs.Contains(this))
            {
                previousValue.CustomerConfigs.Remove(this);
            }
    
            if (Customer != null)
            {
                if (!Customer.CustomerConfigs.Contains(this))
                {
                    Customer.CustomerConfigs.Add(this);
                }
                if (CustomerId != Customer.CustomerId)
                {
                    CustomerId = Customer.CustomerId;
                }
            }
        }
        
        /// <summary>
        /// Example: A.CustomerConfigNew = B first clears the old target's CustomerConfigOld if it
        /// was A, then sets B.CustomerConfigOld = A; B's fixup clears any config whose
        /// CustomerConfigNew was B and assigns A.CustomerConfigNew = B, which the ReferenceEquals
        /// guard ends because A already holds B.
        /// </summary>
        private void FixupCustomerConfigNew(CustomerConfig previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CustomerConfigOld, this))
            {
                // Only cleared when it still points back at this config, so a link the old target
                // has since made to another config is kept.
                previousValue.CustomerConfigOld = null;
            }
    
            if (CustomerConfigNew != null)
            {
                CustomerConfigNew.CustomerConfigOld = this;
            }
        }
        
        /// <summary>
        /// Same back-linking as FixupCustomerConfigNew with the two properties swapped.
        /// </summary>
        private void FixupCustomerConfigOld(CustomerConfig previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CustomerConfigNew, this))
            {
                previousValue.CustomerConfigNew = null;
            }
    
            if (CustomerConfigOld != null)
            {
                CustomerConfigOld.CustomerConfigNew = this;
            }
        }
        
        /// <summary>
        /// Added inspections get CustomerConfig = this; removed ones are cleared only if they still
        /// point here.
        /// </summary>
        private void FixupInspections(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.CustomerConfig = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    if (ReferenceEquals(item.CustomerConfig, this))
                    {
                        item.CustomerConfig = null;
                    }
                }
            }
        }
        
        /// <summary>
        /// Works on Inspection.CustomerConfigLocation rather than CustomerConfig, so changes here
        /// leave an inspection's CustomerConfig untouched.
        /// </summary>
        private void FixupLocationInspections(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.CustomerConfigLocation = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    if (ReferenceEquals(item.CustomerConfigLocation, this))
                    {
                        item.CustomerConfigLocation = null;
                    }
                }
            }
        }
        
        /// <summary>
        /// Keeps each EmailStatement's CustomerConfig matching its membership in EmailStatements,
        /// with the same ownership test on removal.
        /// </summary>
        private void FixupEmailStatements(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (EmailStatement item in e.NewItems)
                {
                    item.CustomerConfig = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (EmailStatement item in e.OldItems)
                {
                    if (ReferenceEquals(item.CustomerConfig, this))
                    {
                        item.CustomerConfig = null;
                    }
                }
            }
        }

        #endregion

    }
}
