/*
 * Describes an inspector (name, initials, signature bytes, GIPSA text, deleted flag) who belongs
 * to one InspectionCompany and is linked to many Inspections. The company link pairs
 * InspectionCompanyId with a reference, kept in step through FixupInspectionCompany and the
 * company's Inspectors collection. The Inspections collection is created on demand, and its change
 * handler sets or clears each Inspection's Inspector reference, so edits from either side stay
 * consistent.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data.Objects.DataClasses;
using System.Linq;
using System;

namespace POCO_Entities
{
     public  class Inspector 
     {
        /// <summary>
        /// Returns Name as is, which is null when no name was set.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }
        #region Primitive Properties
    
        public virtual int InspectorId { get; set; }
        public virtual string Name { get; set; }
    
        /// <summary>
        /// An id that differs from the attached company's key detaches the company and removes this
        /// inspector from its Inspectors before the field is stored.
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
        public virtual string Initials { get; set; }
        public virtual byte[] Signature { get; set; }
        public virtual string GIPSA { get; set; }
        public virtual bool IsDeleted { get; set; }

        #endregion
        #region Navigation Properties
    
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
    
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
        private FixupCollection<Inspection> _inspections;
    
        /// <summary>
        /// Reading never yields null, because a new collection with the handler is made on demand.
        /// Assigning a different collection rehooks the handler without re-linking the items
        /// already in it.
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

        #endregion
        #region Association Fixup
    
        /// <summary>
        /// The old company loses this inspector before the new one gains it, and the id is then
        /// copied so a later read of InspectionCompanyId matches. Setting the company to null keeps
        /// the previous id.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.Inspectors.Contains(this))
            {
                previousValue.Inspectors.Remove(this);
            }
    
            if (InspectionCompany != null)
            {
                if (!InspectionCompany.Inspectors.Contains(this))
                {
                    InspectionCompany.Inspectors.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }
    
        /// <summary>
        /// Adding an inspection to this collection sets its Inspector to this; removing one clears
        /// the link only when it still points here. Example: an inspection moved to another
        /// inspector keeps that new link when it leaves this list.
        /// </summary>
        private void FixupInspections(object sender, EventArgs e)
        {
            if (e is NotifyCollectionChangedEventArgs )
            {
                if (((NotifyCollectionChangedEventArgs)e).NewItems != null)
                {
                    foreach (Inspection item in ((NotifyCollectionChangedEventArgs)e).NewItems)
                    {
                        item.Inspector = this;
                    }
                }
    
                if (((NotifyCollectionChangedEventArgs)e).OldItems != null)
                {
                    foreach (Inspection item in ((NotifyCollectionChangedEventArgs)e).OldItems)
                    {
                        if (ReferenceEquals(item.Inspector, this))
                        {
                            item.Inspector = null;
                        }
                    }
                }
            }
        }

        #endregion
    }
}
