/*
 * Publishes a synonym-entry table whose private field starts null; getList returns it unchanged,
 * so callers receive null.
 */
namespace ESRI.ArcGIS.PE
{    
	public class PeVDatumSyns
	{
		private static PeSynonymEntry[] list = null;
		public static PeSynonymEntry[] getList() {return list;}
	}
}
