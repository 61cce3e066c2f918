/*
 * Parent entity that links upward to one InspectionCompany and down to three child collections:
 * invoice line items, fee conditions and fee actions. The InspectionCompanyId and
 * InspectionCompany pair is synchronised much like FeeDefinitionId in FeeAction, and this object
 * is kept in the company's FeeDefinitions collection. Each child collection is created lazily,
 * with its CollectionChanged event hooked to a handler that sets or clears the child's
 * FeeDefinition. FeeAction and FeeCondition then check Contains before adding themselves back,
 * which ends the round trip.
 */
using System.Collections.Specialized;
namespace POCO_Entities
{
	public class FeeDefinition
	{
		#region Primitive Properties
	
		/// <summary>
		/// FeeAction and FeeCondition copy this value into their own FeeDefinitionId when attached,
		/// and they are not updated if it changes later.
		/// </summary>
		public virtual int FeeDefinitionId
		{
			get;
			set;
		}
		
		public virtual bool? BoolActive
		{
			get;
			set;
		}
		
		public virtual string FeeName
		{
			get;
			set;
		}
		
		public virtual string Type
		{
			get;
			set;
		}
		
		public virtual decimal? Amount
		{
			get;
			set;
		}
		
		public virtual string Units
		{
			get;
			set;
		}
		
		public virtual long RuleNumber
		{
			get;
			set;
		}
		
		public virtual int InspectionCompanyId
		{
			get
			{
				return _inspectionCompanyId;
			}
			// Unlike the child classes there is no _settingFK flag: the id is a non-nullable int,
			// so FixupInspectionCompany never writes null back and needs no guard.
			set
			{
				if (_inspectionCompanyId != value)
				{
					// A mismatching id drops the company reference first, which removes this
					// object from that company's FeeDefinitions. For example, changing 4 to 7
					// leaves no company attached and the id at 7.
					if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
					{
						InspectionCompany = null;
					}
					_inspectionCompanyId = value;
				}
			}
		}

		#endregion

		#region Navigation Properties
	
		private InspectionCompany _inspectionCompany;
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
	
		private FixupCollection<InvoiceLineItem> _invoiceLineItems;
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
	
		private FixupCollection<FeeCondition> _feeConditions;
		public virtual FixupCollection<FeeCondition> FeeConditions
		{
			get
			{
				if (_feeConditions == null)
				{
					var newCollection = new FixupCollection<FeeCondition>();
					newCollection.CollectionChanged += FixupFeeConditions;
					_feeConditions = newCollection;
				}
				return _feeConditions;
			}
			set
			{
				if (!ReferenceEquals(_feeConditions, value))
				{
					var previousValue = _feeConditions;
					if (previousValue != null)
					{
						previousValue.CollectionChanged -= FixupFeeConditions;
					}
					_feeConditions = value;
					if (value != null)
					{
						value.CollectionChanged += FixupFeeConditions;
					}
				}
			}
		}
	
		private FixupCollection<FeeAction> _feeActions;
		public virtual FixupCollection<FeeAction> FeeActions
		{
			get
			{
				if (_feeActions == null)
				{
					var newCollection = new FixupCollection<FeeAction>();
					newCollection.CollectionChanged += FixupFeeActions;
					_feeActions = newCollection;
				}
				return _feeActions;
			}
			set
			{
				if (!ReferenceEquals(_feeActions, value))
				{
					var previousValue = _feeActions;
					if (previousValue != null)
					{
						previousValue.CollectionChanged -= FixupFeeActions;
					}
					_feeActions = value;
					if (value != null)
					{
						value.CollectionChanged += FixupFeeActions;
					}
				}
			}
		}

		#endregion

		#region Association Fixup
	
		private int _inspectionCompanyId;
	
		private void FixupInspectionCompany(InspectionCompany previousValue)
		{
			if (previousValue != null && previousValue.FeeDefinitions.Contains(this))
			{
				previousValue.FeeDefinitions.Remove(this);
			}
	
			// There is no else branch, so when the company is cleared InspectionCompanyId keeps
			// its last value.
			if (InspectionCompany != null)
			{
				if (!InspectionCompany.FeeDefinitions.Contains(this))
				{
					InspectionCompany.FeeDefinitions.Add(this);
				}
				if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
				{
					InspectionCompanyId = InspectionCompany.InspectionCompanyId;
				}
			}
		}
	
		/// <summary>
		/// Sets or clears each line item's FeeDefinition as items enter or leave InvoiceLineItems;
		/// removal clears it only when the item still points at this definition.
		/// </summary>
		private void FixupInvoiceLineItems(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (e.NewItems != null)
			{
				foreach (InvoiceLineItem item in e.NewItems)
				{
					item.FeeDefinition = this;
				}
			}
	
			if (e.OldItems != null)
			{
				foreach (InvoiceLineItem item in e.OldItems)
				{
					if (ReferenceEquals(item.FeeDefinition, this))
					{
						item.FeeDefinition = null;
					}
				}
			}
		}
	
		private void FixupFeeConditions(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (e.NewItems != null)
			{
				foreach (FeeCondition item in e.NewItems)
				{
					item.FeeDefinition = this;
				}
			}
	
			if (e.OldItems != null)
			{
				foreach (FeeCondition item in e.OldItems)
				{
					if (ReferenceEquals(item.FeeDefinition, this))
					{
						item.FeeDefinition = null;
					}
				}
			}
		}
	
		/// <summary>
		/// Setting item.FeeDefinition runs FeeAction's fixup, which checks Contains before adding,
		/// so the action is not added to this collection a second time.
		/// </summary>
		private void FixupFeeActions(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (e.NewItems != null)
			{
				foreach (FeeAction item in e.NewItems)
				{
					item.FeeDefinition = this;
				}
			}
	
			if (e.OldItems != null)
			{
				foreach (FeeAction item in e.OldItems)
				{
					if (ReferenceEquals(item.FeeDefinition, this))
					{
						item.FeeDefinition = null;
					}
				}
			}
		}

		#endregion
	}
}
