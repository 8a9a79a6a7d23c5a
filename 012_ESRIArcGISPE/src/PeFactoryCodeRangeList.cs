/*
 * Lists code ranges, one static array per kind of definition. Each entry pairs a low and a high
 * code with the authority name and version for codes in that span. Within every array the entries
 * run in ascending order. Every CUSTOM span repeats an ESRI span shifted up by 100000; for
 * example, ESRI 104000–104999 pairs with CUSTOM 204000–204999. The same numeric span can appear in
 * several arrays, so a code is resolved only against the array chosen for its kind.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeFactoryCodeRangeList
	{
		/// <summary>
		/// These are the authority names paired with the ranges. CUSTOM is the authority given to
		/// the user-defined spans.
		/// </summary>
		private const string A_EPSG = "EPSG";

		private const string A_ESRI = "ESRI";

		private const string A_USER = "CUSTOM";

		private const string V_EPSG = "7.8.4";

		private const string V_ESRI = "10.1.0";

		/// <summary>
		/// Every CUSTOM entry below carries this empty version string.
		/// </summary>
		private const string V_USER = "";

		/// <summary>
		/// ESRI owns two spans here, 37000–37999 and 104000–104999. Only the second has a CUSTOM
		/// mirror, 204000–204999.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_GEOGCS = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(2000, 5999, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(37000, 37999, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(104000, 104999, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(204000, 204999, "CUSTOM", "")
		};

		/// <summary>
		/// EPSG owns 2000–5999 and 20000–32799 here. The first span also appears in GEOGCS and
		/// VERTCS, so a code such as 3000 matches in all three arrays.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_PROJCS = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(2000, 5999, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(20000, 32799, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(53000, 54999, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(65000, 65199, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(102000, 103999, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(202000, 203999, "CUSTOM", "")
		};

		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_VERTCS = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(2000, 5999, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(105600, 105799, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(115600, 115799, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(205600, 205799, "CUSTOM", "")
		};

		/// <summary>
		/// This array is empty, so a lookup against it finds no entry for any code.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_GEOXYZCS = new PeFactoryCodeRangeEntry[0];

		/// <summary>
		/// The EPSG span starts at 5000 rather than the 2000 used by the GEOGCS, PROJCS and VERTCS
		/// arrays.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_HVCOORDSYS = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(5000, 7599, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(107400, 107599, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(207400, 207599, "CUSTOM", "")
		};

		/// <summary>
		/// EPSG owns two spans, 1024–1100 and 6000–6999, which come before the ESRI and CUSTOM
		/// spans.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_DATUM = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(1024, 1100, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(6000, 6999, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(106000, 106999, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(206000, 206999, "CUSTOM", "")
		};

		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_VDATUM = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(1024, 1999, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(5100, 5299, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(105100, 105299, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(205100, 205299, "CUSTOM", "")
		};

		/// <summary>
		/// The EPSG codes are split into seven spans. The gaps between them, such as 15487–15492
		/// and the single code 15781, are not EPSG codes in this array. Code 15781 appears instead
		/// in PE_CODERANGE_VERTTRAN.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_GEOGTRAN = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(1024, 1999, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(3800, 8899, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(10085, 10099, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(15483, 15486, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(15493, 15497, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(15698, 15780, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(15782, 15999, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(108000, 108899, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(208000, 208899, "CUSTOM", "")
		};

		/// <summary>
		/// The single-code entry 15781–15781 keeps that one code here. Together with 10000–10084,
		/// it fills the gaps left by the GEOGTRAN spans 10085–10099, 15698–15780 and 15782–15999.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_VERTTRAN = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(4400, 4499, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(5100, 5499, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(10000, 10084, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(15781, 15781, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(110000, 110099, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(210000, 210099, "CUSTOM", "")
		};

		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_LINUNIT = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(9000, 9099, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(9300, 9309, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(109000, 109099, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(209000, 209099, "CUSTOM", "")
		};

		/// <summary>
		/// All three spans, 9100–9199, 109100–109199 and 209100–209199, share the same last three
		/// digits. PeDBbuiltinAngunit reads its authority name and version from whichever one holds
		/// its code.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_ANGUNIT = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(9100, 9199, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(109100, 109199, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(209100, 209199, "CUSTOM", "")
		};

		/// <summary>
		/// There is no EPSG span here, so area-unit codes resolve only to ESRI or CUSTOM. The
		/// PeAreaunitDefs codes 109401–109462 all fall in the ESRI span.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_AREAUNIT = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(109400, 109499, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(209400, 209499, "CUSTOM", "")
		};

		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_PRIMEM = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(8900, 8999, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(108900, 108999, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(208900, 208999, "CUSTOM", "")
		};

		/// <summary>
		/// Each authority owns two spans and skips the x7400–x7599 block between them. For ESRI
		/// that gap, 107400–107599, is the ESRI span of PE_CODERANGE_HVCOORDSYS.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_SPHEROID = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(7000, 7399, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(7600, 7999, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(107000, 107399, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(107600, 107999, "ESRI", "10.1.0"),
			new PeFactoryCodeRangeEntry(207000, 207399, "CUSTOM", ""),
			new PeFactoryCodeRangeEntry(207600, 207999, "CUSTOM", "")
		};

		/// <summary>
		/// This array and the HTMETHOD, VTMETHOD, PROJECTION and PARAMETER arrays have no CUSTOM
		/// span, so their codes resolve only to EPSG or ESRI.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_METHOD = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(9600, 9699, "EPSG", "7.8.4"),
			new PeFactoryCodeRangeEntry(109600, 109699, "ESRI", "10.1.0")
		};

		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_HTMETHOD = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(119600, 119699, "ESRI", "10.1.0")
		};

		/// <summary>
		/// This span, 129600–129999, covers 400 codes, while the HTMETHOD span covers 100.
		/// </summary>
		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_VTMETHOD = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(129600, 129999, "ESRI", "10.1.0")
		};

		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_PROJECTION = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(43000, 43499, "ESRI", "10.1.0")
		};

		internal static PeFactoryCodeRangeEntry[] PE_CODERANGE_PARAMETER = new PeFactoryCodeRangeEntry[]
		{
			new PeFactoryCodeRangeEntry(100000, 100099, "ESRI", "10.1.0")
		};
	}
}
