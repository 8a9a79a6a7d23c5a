using System;
namespace ESRI.ArcGIS.PE
{
	
	/// <summary>* Base class for database search keys </summary>
	///
	public class PeDatabaseKey
	{
	}
	
	/// <summary>* Key class for searching database using type and code </summary>
	public class PeDatabaseKeyTypeCode:PeDatabaseKey
	{
		/// <summary>
		/// Pairs an object type with a code, because a code alone can match records of several
		/// types.
		/// </summary>
		public int type;
		public int code;
		public PeDatabaseKeyTypeCode(int type, int code)
		{
			this.type = type;
			this.code = code;
		}
	}
	
	/// <summary>* Key class for searching database using synonym or name </summary>
	public class PeDatabaseKeySynonym:PeDatabaseKey
	{
		/// <summary>
		/// Looks a record up by name, which is case sensitive, within the authority given by auth.
		/// </summary>
		public System.String name;
		public System.String auth;
		public PeDatabaseKeySynonym(System.String name, System.String auth)
		{
			this.name = name;
			this.auth = auth;
		}
	}
}
