/*
 * Holds one unit table row pairing an integer code, name and value.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeUnitTblEntry
	{
		internal int code;
		internal string name;
		internal double value;

		internal PeUnitTblEntry(int code, string name, double value)
		{
			this.code = code;
			this.name = name;
			this.value = value;
		}
	}
}
