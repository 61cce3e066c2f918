/*
 * Plain entity classes keep object references, foreign-key ids and child collections consistent
 * with each other in memory. Assigning a navigation reference detaches the entity from the old
 * parent's collection, adds it to the new parent's collection and copies the parent's id into the
 * key. Assigning a key that disagrees with the attached parent drops the reference instead. Child
 * collections are created on first read with a CollectionChanged handler that points added items
 * at the owner and clears the back-reference of removed ones. VomitoxinRemarks and
 * WebCertificateNotification hold data only and take part in no fixup.
 */
using System;
using System.Collections.Specialized;

namespace POCO_Entities
{
    #region Entities
    
    /// <summary>
    /// Holds one subclass record whose ClassId key and Class reference are kept in step, and which
    /// owns a collection of ACCAbbreviation children.
    /// </summary>
    [Serializable]
    public class Subclass
    {
        #region Primitive Properties
    
        public virtual long SubclassId 
        { 
            get; set;
        }
    
        public virtual string Name 
        { 
            get; set;
        }
    
        public virtual string Abbreviation 
        { 
            get; set;
        }
    
        /// <summary>
        /// Changing the key to a value that differs from the attached Class's id clears Class
        /// first, so key and reference never disagree. For example, with a Class whose ClassId is 5
        /// attached, setting ClassId to 7 sets Class to null, which removes this subclass from that
        /// class's Subclasses, and then stores 7. Assigning the current value does nothing.
        /// </summary>
        public virtual long ClassId 
        {
            get { return _classId; }
            set
            {
                if (_classId != value)
                {
                    if (Class != null && Class.ClassId != value)
                    {
                        Class = null;
                    }
                    _classId = value;
                }
            }
        }
        private long _classId;
    
        public virtual bool IsEnabled 
        { 
            get; set;
        }
    
        public virtual bool IsActive 
        { 
            get; set;
        }

        #endregion

        #region Navigation Properties

        /// <summary>
        /// The ReferenceEquals guard makes assigning the same object a no-op. This also ends the
        /// loop when the parent's collection handling assigns the reference back. The old value is
        /// captured before it is overwritten so the fixup can detach from it.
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
        private Class _class;

        /// <summary>
        /// Created lazily with the fixup handler already attached, so every item added through this
        /// getter gets its Subclass set to this object.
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
            // The handler moves with the collection. The old collection is unhooked so later
            // changes to it no longer rewrite items. Items already inside an assigned collection
            // are not re-pointed, because only later CollectionChanged events run
            // FixupACCAbbreviations.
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

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Runs after _class has already changed, so Class here is the new parent. The Contains
        /// checks keep the subclass from being removed twice or added twice. The key is copied
        /// last, while Class is already set, so the ClassId setter sees a matching id and leaves
        /// the reference alone. Setting Class to null only removes the subclass from the old parent
        /// and leaves ClassId at its last value.
        /// </summary>
        private void FixupClass(Class previousValue)
        {
            if (previousValue != null && previousValue.Subclasses.Contains(this))
            {
                previousValue.Subclasses.Remove(this);
            }
    
            if (Class != null)
            {
                if (!Class.Subclasses.Contains(this))
                {
                    Class.Subclasses.Add(this);
                }
                if (ClassId != Class.ClassId)
                {
                    ClassId = Class.ClassId;
                }
            }
        }

        /// <summary>
        /// Added items are pointed at this subclass. Removed items are cleared only if they still
        /// point here, so an item that was already moved to another subclass keeps its new owner.
        /// An event with neither NewItems nor OldItems changes nothing.
        /// </summary>
        private void FixupACCAbbreviations(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (ACCAbbreviation item in e.NewItems)
                {
                    item.Subclass = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (ACCAbbreviation item in e.OldItems)
                {
                    if (ReferenceEquals(item.Subclass, this))
                    {
                        item.Subclass = null;
                    }
                }
            }
        }

        #endregion

    }
    
    /// <summary>
    /// Holds a user account with an InspectionCompanyId key paired to the InspectionCompany
    /// reference, and two child collections, UserRights and Shortcuts, each kept pointing back at
    /// this user.
    /// </summary>
    public class User
    {
        #region Primitive Properties
    
        public virtual int UserId 
        { 
            get; set;
        }
    
        public virtual string UserName 
        { 
            get; set;
        }
    
        public virtual string Password 
        { 
            get; set;
        }
    
        /// <summary>
        /// Same rule as the other key setters: a value that differs from the attached company's id
        /// detaches the company before the new id is stored. An unchanged value is ignored.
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
    
        public virtual string DefaultSSP 
        { 
            get; set;
        }
    
        public virtual string OfficeLocation 
        { 
            get; set;
        }

        #endregion

        #region Navigation Properties

        /// <summary>
        /// Lazily created with FixupUserRights attached, so rights added here get their User set to
        /// this object.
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
            // Swaps the handler from the old collection to the new one. Rights already in the new
            // collection keep whatever User they had.
            set
            {
                if (!ReferenceEquals(_userRights, value))
                {
                    var previousValue = _userRights;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupUserRights;
                    }
                    _userRights = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupUserRights;
                    }
                }
            }
        }
        private FixupCollection<UserRight> _userRights;

        /// <summary>
        /// The reference guard stops repeated assignment and the mutual recursion with the
        /// company's Users collection. The previous company is passed on so this user can be
        /// removed from it.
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
        /// The element type is also named Shortcuts. Each item added through this lazily created
        /// collection gets its User set to this object.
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
            // Rehooks FixupShortcuts onto the assigned collection. Only changes made after the
            // swap are fixed up.
            set
            {
                if (!ReferenceEquals(_shortcuts, value))
                {
                    var previousValue = _shortcuts;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupShortcuts;
                    }
                    _shortcuts = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupShortcuts;
                    }
                }
            }
        }
        private FixupCollection<Shortcuts> _shortcuts;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Moves this user from the previous company's Users to the new one's, with Contains checks
        /// against duplicates. It then copies the company id into InspectionCompanyId while the
        /// reference is already set, so the key setter does not clear it.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.Users.Contains(this))
            {
                previousValue.Users.Remove(this);
            }
    
            if (InspectionCompany != null)
            {
                if (!InspectionCompany.Users.Contains(this))
                {
                    InspectionCompany.Users.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        /// <summary>
        /// Points added rights at this user. A removed right is cleared only if its User is still
        /// this object.
        /// </summary>
        private void FixupUserRights(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (UserRight item in e.NewItems)
                {
                    item.User = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (UserRight item in e.OldItems)
                {
                    if (ReferenceEquals(item.User, this))
                    {
                        item.User = null;
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same add and remove rule to Shortcuts items through their User property.
        /// </summary>
        private void FixupShortcuts(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Shortcuts item in e.NewItems)
                {
                    item.User = this;
                }
            }
    
            if (e.OldItems != null)
            {
                foreach (Shortcuts item in e.OldItems)
                {
                    if (ReferenceEquals(item.User, this))
                    {
                        item.User = null;
                    }
                }
            }
        }

        #endregion

    }
    
    /// <summary>
    /// Links a User to a RightsDefinition. Each side has its own key and reference, and each is
    /// fixed up independently, so changing one side never touches the other.
    /// </summary>
    public class UserRight
    {
        #region Primitive Properties

        public virtual int UserRightId 
        { 
            get; set;
        }

        /// <summary>
        /// A new UserId that differs from the attached User's id drops the User reference, which
        /// removes this right from that user's UserRights.
        /// </summary>
        public virtual int UserId 
        {
            get { return _userId; }
            set
            {
                if (_userId != value)
                {
                    if (User != null && User.UserId != value)
                    {
                        User = null;
                    }
                    _userId = value;
                }
            }
        }
        private int _userId;

        /// <summary>
        /// Same rule for the rights definition: a mismatching id clears RightsDefinition before the
        /// id is stored.
        /// </summary>
        public virtual int RightsDefinitionId 
        {
            get { return _rightsDefinitionId; }
            set
            {
                if (_rightsDefinitionId != value)
                {
                    if (RightsDefinition != null && RightsDefinition.RightsDefinitionId != value)
                    {
                        RightsDefinition = null;
                    }
                    _rightsDefinitionId = value;
                }
            }
        }
        private int _rightsDefinitionId;

        #endregion

        #region Navigation Properties

        /// <summary>
        /// Assigning a different User runs FixupUser with the old one so the right can leave that
        /// user's collection.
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
        /// Assigning a different RightsDefinition runs FixupRightsDefinition with the old value.
        /// </summary>
        public virtual RightsDefinition RightsDefinition
        {
            get { return _rightsDefinition; }
            set
            {
                if (!ReferenceEquals(_rightsDefinition, value))
                {
                    var previousValue = _rightsDefinition;
                    _rightsDefinition = value;
                    FixupRightsDefinition(previousValue);
                }
            }
        }
        private RightsDefinition _rightsDefinition;

        #endregion

        #region Association Fixup
    
        /// <summary>
        /// Removes this right from the previous user's UserRights, adds it to the new user's
        /// collection if it is not already there, and then syncs UserId. Setting User to null
        /// leaves UserId at its old value.
        /// </summary>
        private void FixupUser(User previousValue)
        {
            if (previousValue != null && previousValue.UserRights.Contains(this))
            {
                previousValue.UserRights.Remove(this);
            }
    
            if (User != null)
            {
                if (!User.UserRights.Contains(this))
                {
                    User.UserRights.Add(this);
                }
                if (UserId != User.UserId)
                {
                    UserId = User.UserId;
                }
            }
        }
    
        /// <summary>
        /// Mirrors FixupUser for the RightsDefinition side. It keeps RightsDefinition.UserRights
        /// membership and RightsDefinitionId consistent with the new reference.
        /// </summary>
        private void FixupRightsDefinition(RightsDefinition previousValue)
        {
            if (previousValue != null && previousValue.UserRights.Contains(this))
            {
                previousValue.UserRights.Remove(this);
            }
    
            if (RightsDefinition != null)
            {
                if (!RightsDefinition.UserRights.Contains(this))
                {
                    RightsDefinition.UserRights.Add(this);
                }
                if (RightsDefinitionId != RightsDefinition.RightsDefinitionId)
                {
                    RightsDefinitionId = RightsDefinition.RightsDefinitionId;
                }
            }
        }

        #endregion
    }

    /// <summary>
    /// Plain serializable record with no navigation properties, so nothing here runs fixup.
    /// </summary>
    [Serializable]
    public class VomitoxinRemarks
    {
        #region Primitive Properties
    
        public virtual long VomitoxinRemarksId 
        { 
            get; set;
        }
    
        public virtual string Remark 
        { 
            get; set;
        }
    
        public virtual string FormatString 
        { 
            get; set;
        }
    
        public virtual string IDWFormat 
        { 
            get; set;
        }
    
        #endregion
    }
    
    /// <summary>
    /// Plain record with no associations. FailedToSend is nullable, so it has three states, true,
    /// false or unset, kept separately from the IsSent flag.
    /// </summary>
    public class WebCertificateNotification
    {
        #region Primitive Properties
    
        public virtual long WebCertificateNotificationId 
        { 
            get; set;
        }
    
        public virtual System.DateTime DateSent 
        { 
            get; set;
        }
    
        public virtual string Email 
        { 
            get; set;
        }
    
        public virtual string Text 
        { 
            get; set;
        }
    
        public virtual bool IsSent 
        { 
            get; set;
        }
    
        public virtual Nullable<bool> FailedToSend 
        { 
            get; set;
        }
    
        public virtual string InspectionIds 
        { 
            get; set;
        }

        #endregion
    }

    #endregion
}
