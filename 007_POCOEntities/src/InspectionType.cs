/*
 * Describes a kind of inspection by abbreviation, type name and signature. It owns the Inspections
 * collection, whose change events keep each member Inspection's InspectionType pointing back to
 * this object.
 */
using System;
using System.Collections.Specialized;
using System.Data.Objects.DataClasses;

namespace POCO_Entities
{
     [Serializable()]
     public  class InspectionType 
     {
        public InspectionType()
        {
        }
        public virtual int InspectionTypeId { get; set; }
        public virtual string Abbreviation { get; set; }
        public virtual string Type { get; set; }
        public virtual string Signature { get; set; }
        private FixupCollection<Inspection> _inspections;

        #region FixupCollections

        /// <summary>
        /// Created on first read with the handler attached, so the getter never returns null.
        /// Replacing the collection moves the handler to the new one but does not touch the
        /// InspectionType of items in either collection.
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
        /// Added items get InspectionType set to this. Removed items are cleared only if they still
        /// point here, so an item already moved to another type keeps its new link. Events with
        /// other argument types are ignored.
        /// </summary>
        private void FixupInspections(object sender, EventArgs e)
        {
            if (e is NotifyCollectionChangedEventArgs )
            {
                if (((NotifyCollectionChangedEventArgs)e).NewItems != null)
                {
                    foreach (Inspection item in ((NotifyCollectionChangedEventArgs)e).NewItems)
                    {
                        item.InspectionType = this;
                    }
                }
    
                if (((NotifyCollectionChangedEventArgs)e).OldItems != null)
                {
                    foreach (Inspection item in ((NotifyCollectionChangedEventArgs)e).OldItems)
                    {
                        if (ReferenceEquals(item.InspectionType, this))
                        {
                            item.InspectionType = null;
                        }
                    }
                }
            }
        }

        #endregion
    }


}
