/*
 * Lookup row with an int key and three strings; DisplayOrder is text, so a plain string sort puts
 * "10" before "2".
 */
namespace POCO_Entities
{
	public class GrainBillingCode
	{
		#region Primitive Properties
	
		public virtual int GrainBillingCodeId
		{
			get;
			set;
		}
		
		public virtual string Description
		{
			get;
			set;
		}
		
		public virtual string DisplayOrder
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
	}
}
