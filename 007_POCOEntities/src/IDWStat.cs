/*
 * Holds one row of nullable values (FirstCert, LastCert, Agency, DateTransferred, BoolTransSuccess
 * and RecordCount) under an int key, with no logic beyond auto-properties.
 */
namespace POCO_Entities
{
	public class IDWStat
	{
		#region Primitive Properties
	
		public virtual int IDWStatId
		{
			get;
			set;
		}
		
		public virtual long? FirstCert
		{
			get;
			set;
		}
		
		public virtual long? LastCert
		{
			get;
			set;
		}
		
		public virtual string Agency
		{
			get;
			set;
		}
		
		public virtual System.DateTime? DateTransferred
		{
			get;
			set;
		}
		
		public virtual bool? BoolTransSuccess
		{
			get;
			set;
		}
		
		public virtual long? RecordCount
		{
			get;
			set;
		}

		#endregion
	}
}
