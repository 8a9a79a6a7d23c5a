/*
 * A database key that identifies a record by a name string, kept exactly as passed in.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeDatabaseKeyName : PeDatabaseKey
	{
		public string name;

		public PeDatabaseKeyName(string name)
		{
			this.name = name;
		}
	}
}
