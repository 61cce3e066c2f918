/*
 * Entity with a key, two strings and one child collection of CompanyCarrierSampleMethod items that
 * point back to it through their GrainCarrier property. The collection is created on first read
 * with its CollectionChanged event hooked to FixupCompanyCarrierSampleMethods, and assigning a new
 * collection moves that hook. Adding an item sets its GrainCarrier to this carrier, and removing
 * it clears that link.
 */
using System.Collections.Specialized;
namespace POCO_Entities
{
	[System.Serializable]
	public class GrainCarrier
	{
		#region Primitive Properties
	
		public virtual long GrainCarrierId
		{
			get;
			set;
		}
		
		public virtual string CarrierType
		{
			get;
			set;
		}
		
		public virtual string Abbreviation
		{
			get;
			set;
		}

		#endregion

		#region Navigation Properties
	
		private FixupCollection<CompanyCarrierSampleMethod> _companyCarrierSampleMethods;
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
				// Only the event hook moves on reassignment; items already in either collection
				// keep their GrainCarrier unchanged.
				if (!ReferenceEquals(_companyCarrierSampleMethods, value))
				{
					var previousValue = _companyCarrierSampleMethods;
					if (previousValue != null)
					{
						previousValue.CollectionChanged -= FixupCompanyCarrierSampleMethods;
					}
					_companyCarrierSampleMethods = value;
					if (value != null)
					{
						value.CollectionChanged += FixupCompanyCarrierSampleMethods;
					}
				}
			}
		}

		#endregion

		#region Association Fixup
	
		private void FixupCompanyCarrierSampleMethods(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (e.NewItems != null)
			{
				foreach (CompanyCarrierSampleMethod item in e.NewItems)
				{
					item.GrainCarrier = this;
				}
			}
	
			if (e.OldItems != null)
			{
				foreach (CompanyCarrierSampleMethod item in e.OldItems)
				{
					// Removal clears GrainCarrier only when it still refers to this carrier, so an
					// item already moved elsewhere keeps its new carrier.
					if (ReferenceEquals(item.GrainCarrier, this))
					{
						item.GrainCarrier = null;
					}
				}
			}
		}

		#endregion
	}
}
