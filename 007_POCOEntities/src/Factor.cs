/*
 * Entity with scalar fields and five one-to-many child collections whose members point back to it
 * through their Factor property. Each collection getter lazily creates a FixupCollection and hooks
 * its CollectionChanged event to a matching Fixup handler, and each setter moves that hook from
 * the old collection to the new one. When items are added, the handler points them at this Factor;
 * when items are removed, it clears their Factor only if it still refers here.
 */
using System.Collections.Specialized;
namespace POCO_Entities
{
	[System.Serializable]
	public class Factor
	{
		#region Primitive Properties
	
		/// <summary>
		/// Key of the entity; no member of this class reads it, so the back-links below rely on
		/// object references rather than on this id.
		/// </summary>
		public virtual long FactorId
		{
			get;
			set;
		}
		
		public virtual string Abbreviation
		{
			get;
			set;
		}
		
		public virtual string Name
		{
			get;
			set;
		}
		
		public virtual bool IsActive
		{
			get;
			set;
		}
		
		public virtual string CertificateText
		{
			get;
			set;
		}
		
		public virtual bool IsCustom
		{
			get;
			set;
		}
		
		public virtual bool IsReportedToIDW
		{
			get;
			set;
		}

		#endregion

		#region Navigation Properties
	
		/// <summary>
		/// Backing field stays null until Limits is first read or assigned; reading never returns
		/// null because the getter then creates and hooks a collection.
		/// </summary>
		private FixupCollection<Limit> _limits;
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
			set
			{
				// The reference check keeps a reassignment of the same collection from detaching
				// and re-attaching the handler. Only the event hook moves: items already in the
				// old or the new collection are not re-pointed, so their Factor values stay as
				// they were.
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
		/// Same lazy-create-and-hook pattern as Limits, here for CommodityAnalyticalFactor rows;
		/// the three collections below follow it too.
		/// </summary>
		private FixupCollection<CommodityAnalyticalFactor> _commodityAnalyticalFactors;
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
	
		private FixupCollection<InspectionFactorData> _inspectionFactorDatas;
		public virtual FixupCollection<InspectionFactorData> InspectionFactorDatas
		{
			get
			{
				if (_inspectionFactorDatas == null)
				{
					var newCollection = new FixupCollection<InspectionFactorData>();
					newCollection.CollectionChanged += FixupInspectionFactorDatas;
					_inspectionFactorDatas = newCollection;
				}
				return _inspectionFactorDatas;
			}
			set
			{
				if (!ReferenceEquals(_inspectionFactorDatas, value))
				{
					var previousValue = _inspectionFactorDatas;
					if (previousValue != null)
					{
						previousValue.CollectionChanged -= FixupInspectionFactorDatas;
					}
					_inspectionFactorDatas = value;
					if (value != null)
					{
						value.CollectionChanged += FixupInspectionFactorDatas;
					}
				}
			}
		}
	
		private FixupCollection<Shortcuts> _shortcuts;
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
					var previousValue = _shortcuts;
					if (previousValue != null)
					{
						previousValue.CollectionChanged -= FixupShortcuts;
					}
					_shortcuts = value;
					if (value != null)
					{
						value.CollectionChanged += FixupShortcuts;
					}
				}
			}
		}
	
		private FixupCollection<InspectionRemarksSpecialGrades> _inspectionRemarksSpecialGrades;
		public virtual FixupCollection<InspectionRemarksSpecialGrades> InspectionRemarksSpecialGrades
		{
			get
			{
				if (_inspectionRemarksSpecialGrades == null)
				{
					var newCollection = new FixupCollection<InspectionRemarksSpecialGrades>();
					newCollection.CollectionChanged += FixupInspectionRemarksSpecialGrades;
					_inspectionRemarksSpecialGrades = newCollection;
				}
				return _inspectionRemarksSpecialGrades;
			}
			set
			{
				if (!ReferenceEquals(_inspectionRemarksSpecialGrades, value))
				{
					var previousValue = _inspectionRemarksSpecialGrades;
					if (previousValue != null)
					{
						previousValue.CollectionChanged -= FixupInspectionRemarksSpecialGrades;
					}
					_inspectionRemarksSpecialGrades = value;
					if (value != null)
					{
						value.CollectionChanged += FixupInspectionRemarksSpecialGrades;
					}
				}
			}
		}

		#endregion

		#region Association Fixup
	
		/// <summary>
		/// Runs on each change of the Limits collection. For example, adding limit L sets L.Factor
		/// to this, and removing L afterwards sets it back to null. NewItems and OldItems can both
		/// be present, as with a replace, so both branches are checked independently.
		/// </summary>
		private void FixupLimits(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (e.NewItems != null)
			{
				foreach (Limit item in e.NewItems)
				{
					item.Factor = this;
				}
			}
	
			if (e.OldItems != null)
			{
				foreach (Limit item in e.OldItems)
				{
					// Clear only if the item still points here; an item that has already been
					// given another Factor is left alone, so moving it between two Factors does
					// not lose its new owner.
					if (ReferenceEquals(item.Factor, this))
					{
						item.Factor = null;
					}
				}
			}
		}
	
		/// <summary>
		/// Same add and remove logic as FixupLimits, applied to CommodityAnalyticalFactor items.
		/// </summary>
		private void FixupCommodityAnalyticalFactors(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (e.NewItems != null)
			{
				foreach (CommodityAnalyticalFactor item in e.NewItems)
				{
					item.Factor = this;
				}
			}
	
			if (e.OldItems != null)
			{
				foreach (CommodityAnalyticalFactor item in e.OldItems)
				{
					if (ReferenceEquals(item.Factor, this))
					{
						item.Factor = null;
					}
				}
			}
		}
	
		private void FixupInspectionFactorDatas(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (e.NewItems != null)
			{
				foreach (InspectionFactorData item in e.NewItems)
				{
					item.Factor = this;
				}
			}
	
			if (e.OldItems != null)
			{
				foreach (InspectionFactorData item in e.OldItems)
				{
					if (ReferenceEquals(item.Factor, this))
					{
						item.Factor = null;
					}
				}
			}
		}
	
		/// <summary>
		/// Shortcuts is both the element type and the collection property name; in the foreach
		/// declaration below the name refers to the type.
		/// </summary>
		private void FixupShortcuts(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (e.NewItems != null)
			{
				foreach (Shortcuts item in e.NewItems)
				{
					item.Factor = this;
				}
			}
	
			if (e.OldItems != null)
			{
				foreach (Shortcuts item in e.OldItems)
				{
					if (ReferenceEquals(item.Factor, this))
					{
						item.Factor = null;
					}
				}
			}
		}
	
		private void FixupInspectionRemarksSpecialGrades(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (e.NewItems != null)
			{
				foreach (InspectionRemarksSpecialGrades item in e.NewItems)
				{
					item.Factor = this;
				}
			}
	
			if (e.OldItems != null)
			{
				foreach (InspectionRemarksSpecialGrades item in e.OldItems)
				{
					if (ReferenceEquals(item.Factor, this))
					{
						item.Factor = null;
					}
				}
			}
		}

		#endregion
	}
}
