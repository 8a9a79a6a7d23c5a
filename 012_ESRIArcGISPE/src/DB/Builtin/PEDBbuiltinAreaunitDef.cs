/*
 * Holds a fixed, built-in table that pairs each area-unit code with its name, and hands that table
 * out unchanged. The table is built once, when the class's static field is initialized, and is
 * never rebuilt or modified afterward. The only way to reach it is getList, which returns the
 * table itself, so every caller shares the same array. Codes and names are kept as given: nothing
 * here converts between units or checks an entry.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	/// <summary>
	/// Has no instance state: the table and its accessor are both static, so no object of this type
	/// is needed to use it.
	/// </summary>
	internal class PeDBbuiltinAreaunitDef
	{
		/// <summary>
		/// Holds 62 entries whose codes are exactly 109401 through 109462, each used once. Entries
		/// are in ordinal order by name, not by code: for example, 109402 (PE_AU_ACRE) comes before
		/// 109401 (PE_AU_HECTARE). Any search by code therefore has to scan the table or sort it
		/// first. A new entry needs a code not already present, and it must go at its name's
		/// position if the name ordering is to hold.
		/// </summary>
		static PeDBbuiltinDefEntry[] list = new PeDBbuiltinDefEntry[] {
      new PeDBbuiltinDefEntry(109402, "PE_AU_ACRE"),
      new PeDBbuiltinDefEntry(109403, "PE_AU_ACRE_US"),
      new PeDBbuiltinDefEntry(109401, "PE_AU_HECTARE"),
      new PeDBbuiltinDefEntry(109451, "PE_AU_SQUARE_CENTIMETER"),
      new PeDBbuiltinDefEntry(109444, "PE_AU_SQUARE_CHAIN"),
      new PeDBbuiltinDefEntry(109424, "PE_AU_SQUARE_CHAIN_BENOIT_A"),
      new PeDBbuiltinDefEntry(109428, "PE_AU_SQUARE_CHAIN_BENOIT_B"),
      new PeDBbuiltinDefEntry(109416, "PE_AU_SQUARE_CHAIN_CLARKE"),
      new PeDBbuiltinDefEntry(109420, "PE_AU_SQUARE_CHAIN_SEARS"),
      new PeDBbuiltinDefEntry(109448, "PE_AU_SQUARE_CHAIN_SEARS_1922_TRUNC"),
      new PeDBbuiltinDefEntry(109411, "PE_AU_SQUARE_CHAIN_US"),
      new PeDBbuiltinDefEntry(109450, "PE_AU_SQUARE_DECIMETER"),
      new PeDBbuiltinDefEntry(109408, "PE_AU_SQUARE_FATHOM"),
      new PeDBbuiltinDefEntry(109405, "PE_AU_SQUARE_FOOT"),
      new PeDBbuiltinDefEntry(109430, "PE_AU_SQUARE_FOOT_1865"),
      new PeDBbuiltinDefEntry(109423, "PE_AU_SQUARE_FOOT_BENOIT_A"),
      new PeDBbuiltinDefEntry(109427, "PE_AU_SQUARE_FOOT_BENOIT_B"),
      new PeDBbuiltinDefEntry(109441, "PE_AU_SQUARE_FOOT_BRITISH_1936"),
      new PeDBbuiltinDefEntry(109407, "PE_AU_SQUARE_FOOT_CLARKE"),
      new PeDBbuiltinDefEntry(109440, "PE_AU_SQUARE_FOOT_GOLD_COAST"),
      new PeDBbuiltinDefEntry(109431, "PE_AU_SQUARE_FOOT_INDIAN"),
      new PeDBbuiltinDefEntry(109432, "PE_AU_SQUARE_FOOT_INDIAN_1937"),
      new PeDBbuiltinDefEntry(109433, "PE_AU_SQUARE_FOOT_INDIAN_1962"),
      new PeDBbuiltinDefEntry(109434, "PE_AU_SQUARE_FOOT_INDIAN_1975"),
      new PeDBbuiltinDefEntry(109419, "PE_AU_SQUARE_FOOT_SEARS"),
      new PeDBbuiltinDefEntry(109447, "PE_AU_SQUARE_FOOT_SEARS_1922_TRUNC"),
      new PeDBbuiltinDefEntry(109406, "PE_AU_SQUARE_FOOT_US"),
      new PeDBbuiltinDefEntry(109453, "PE_AU_SQUARE_INCH"),
      new PeDBbuiltinDefEntry(109454, "PE_AU_SQUARE_INCH_US"),
      new PeDBbuiltinDefEntry(109414, "PE_AU_SQUARE_KILOMETER"),
      new PeDBbuiltinDefEntry(109461, "PE_AU_SQUARE_KM150"),
      new PeDBbuiltinDefEntry(109460, "PE_AU_SQUARE_KM50"),
      new PeDBbuiltinDefEntry(109445, "PE_AU_SQUARE_LINK"),
      new PeDBbuiltinDefEntry(109425, "PE_AU_SQUARE_LINK_BENOIT_A"),
      new PeDBbuiltinDefEntry(109429, "PE_AU_SQUARE_LINK_BENOIT_B"),
      new PeDBbuiltinDefEntry(109417, "PE_AU_SQUARE_LINK_CLARKE"),
      new PeDBbuiltinDefEntry(109421, "PE_AU_SQUARE_LINK_SEARS"),
      new PeDBbuiltinDefEntry(109449, "PE_AU_SQUARE_LINK_SEARS_1922_TRUNC"),
      new PeDBbuiltinDefEntry(109412, "PE_AU_SQUARE_LINK_US"),
      new PeDBbuiltinDefEntry(109404, "PE_AU_SQUARE_METER"),
      new PeDBbuiltinDefEntry(109410, "PE_AU_SQUARE_METER_GERMAN"),
      new PeDBbuiltinDefEntry(109439, "PE_AU_SQUARE_MILE_STATUTE"),
      new PeDBbuiltinDefEntry(109413, "PE_AU_SQUARE_MILE_US"),
      new PeDBbuiltinDefEntry(109452, "PE_AU_SQUARE_MILLIMETER"),
      new PeDBbuiltinDefEntry(109409, "PE_AU_SQUARE_NAUTICAL_MILE"),
      new PeDBbuiltinDefEntry(109458, "PE_AU_SQUARE_NAUTICAL_MILE_UK"),
      new PeDBbuiltinDefEntry(109457, "PE_AU_SQUARE_NAUTICAL_MILE_US"),
      new PeDBbuiltinDefEntry(109455, "PE_AU_SQUARE_ROD"),
      new PeDBbuiltinDefEntry(109456, "PE_AU_SQUARE_ROD_US"),
      new PeDBbuiltinDefEntry(109459, "PE_AU_SQUARE_SMOOT"),
      new PeDBbuiltinDefEntry(109442, "PE_AU_SQUARE_YARD"),
      new PeDBbuiltinDefEntry(109422, "PE_AU_SQUARE_YARD_BENOIT_A"),
      new PeDBbuiltinDefEntry(109426, "PE_AU_SQUARE_YARD_BENOIT_B"),
      new PeDBbuiltinDefEntry(109415, "PE_AU_SQUARE_YARD_CLARKE"),
      new PeDBbuiltinDefEntry(109435, "PE_AU_SQUARE_YARD_INDIAN"),
      new PeDBbuiltinDefEntry(109436, "PE_AU_SQUARE_YARD_INDIAN_1937"),
      new PeDBbuiltinDefEntry(109437, "PE_AU_SQUARE_YARD_INDIAN_1962"),
      new PeDBbuiltinDefEntry(109438, "PE_AU_SQUARE_YARD_INDIAN_1975"),
      new PeDBbuiltinDefEntry(109418, "PE_AU_SQUARE_YARD_SEARS"),
      new PeDBbuiltinDefEntry(109446, "PE_AU_SQUARE_YARD_SEARS_1922_TRUNC"),
      new PeDBbuiltinDefEntry(109443, "PE_AU_SQUARE_YARD_US"),
      new PeDBbuiltinDefEntry(109462, "PE_AU_VARA_US")
		};

		/// <summary>
		/// Returns the field's own array rather than a copy, so an element a caller replaces is
		/// seen by every later caller of this method.
		/// </summary>
		internal static PeDBbuiltinDefEntry[] getList()
		{
			return list;
		}
	}
}
