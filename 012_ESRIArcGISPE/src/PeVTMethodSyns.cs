/*
 * Holds a fixed table of PeSynonymEntry records, each pairing one vertical-method name with
 * another, such as EGM84_bl with EGM84. getList returns the same array instance on every call, not
 * a copy.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeVTMethodSyns
	{
		static PeSynonymEntry[] list = {
			new PeSynonymEntry("EGM08_bl",		"EGM08_Bilinear",		null, false),
			new PeSynonymEntry("EGM08_ns",		"EGM08_Natural_Spline",	null, false),
			new PeSynonymEntry("EGM84_Bilinear",	"EGM84",		null, false),
			new PeSynonymEntry("EGM84_bl",		"EGM84",		null, false),
			new PeSynonymEntry("EGM84_ns",		"EGM84_Natural_Spline",	null, false),
			new PeSynonymEntry("EGM96_bl",		"EGM96",		null, false),
			new PeSynonymEntry("EGM96_ns",		"EGM96_Natural_Spline",	null, false),
		};
		public static PeSynonymEntry[] getList()
		{
			return list;
		}
	}
}
