/*
 * Holds five address strings; unlike the other entities here, its properties are not virtual and
 * it has no key or links.
 */
namespace POCO_Entities
{
	public class FullAddress
	{
		#region Primitive Properties
	
		public string Address
		{
			get;
			set;
		}
		
		public string City
		{
			get;
			set;
		}
		
		public string State
		{
			get;
			set;
		}
		
		public string Zip
		{
			get;
			set;
		}
		
		public string Address2
		{
			get;
			set;
		}

		#endregion
	}
}
