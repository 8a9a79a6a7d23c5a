/*
 * Defines integer codes for area units, one public constant per unit, numbered one apart from
 * 109401 to 109462. Every code lies inside the 109400–109499 span that
 * PeFactoryCodeRangeList.PE_CODERANGE_AREAUNIT gives to the ESRI authority, so a range lookup
 * attributes each of these codes to ESRI.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Holds constants only. Because C# const values are copied into the code that uses them,
	/// changing a number here takes effect in other assemblies only after they are rebuilt.
	/// </summary>
	public class PeAreaunitDefs
	{
		/// <summary>
		/// Numbering starts at 109401, leaving 109400 unassigned. A new unit added after 109462
		/// must stay at or below 109499 to remain inside the ESRI area-unit range.
		/// </summary>
		public const int PE_AU_HECTARE = 109401;

		public const int PE_AU_ACRE = 109402;

		public const int PE_AU_ACRE_US = 109403;

		public const int PE_AU_SQUARE_METER = 109404;

		public const int PE_AU_SQUARE_FOOT = 109405;

		public const int PE_AU_SQUARE_FOOT_US = 109406;

		public const int PE_AU_SQUARE_FOOT_CLARKE = 109407;

		public const int PE_AU_SQUARE_FATHOM = 109408;

		public const int PE_AU_SQUARE_NAUTICAL_MILE = 109409;

		public const int PE_AU_SQUARE_METER_GERMAN = 109410;

		public const int PE_AU_SQUARE_CHAIN_US = 109411;

		public const int PE_AU_SQUARE_LINK_US = 109412;

		/// <summary>
		/// This US square mile code is separate from PE_AU_SQUARE_MILE_STATUTE at 109439, so the
		/// two do not compare equal.
		/// </summary>
		public const int PE_AU_SQUARE_MILE_US = 109413;

		public const int PE_AU_SQUARE_KILOMETER = 109414;

		public const int PE_AU_SQUARE_YARD_CLARKE = 109415;

		public const int PE_AU_SQUARE_CHAIN_CLARKE = 109416;

		public const int PE_AU_SQUARE_LINK_CLARKE = 109417;

		public const int PE_AU_SQUARE_YARD_SEARS = 109418;

		public const int PE_AU_SQUARE_FOOT_SEARS = 109419;

		public const int PE_AU_SQUARE_CHAIN_SEARS = 109420;

		public const int PE_AU_SQUARE_LINK_SEARS = 109421;

		public const int PE_AU_SQUARE_YARD_BENOIT_A = 109422;

		public const int PE_AU_SQUARE_FOOT_BENOIT_A = 109423;

		public const int PE_AU_SQUARE_CHAIN_BENOIT_A = 109424;

		public const int PE_AU_SQUARE_LINK_BENOIT_A = 109425;

		public const int PE_AU_SQUARE_YARD_BENOIT_B = 109426;

		public const int PE_AU_SQUARE_FOOT_BENOIT_B = 109427;

		public const int PE_AU_SQUARE_CHAIN_BENOIT_B = 109428;

		public const int PE_AU_SQUARE_LINK_BENOIT_B = 109429;

		public const int PE_AU_SQUARE_FOOT_1865 = 109430;

		public const int PE_AU_SQUARE_FOOT_INDIAN = 109431;

		public const int PE_AU_SQUARE_FOOT_INDIAN_1937 = 109432;

		public const int PE_AU_SQUARE_FOOT_INDIAN_1962 = 109433;

		public const int PE_AU_SQUARE_FOOT_INDIAN_1975 = 109434;

		public const int PE_AU_SQUARE_YARD_INDIAN = 109435;

		public const int PE_AU_SQUARE_YARD_INDIAN_1937 = 109436;

		public const int PE_AU_SQUARE_YARD_INDIAN_1962 = 109437;

		public const int PE_AU_SQUARE_YARD_INDIAN_1975 = 109438;

		public const int PE_AU_SQUARE_MILE_STATUTE = 109439;

		public const int PE_AU_SQUARE_FOOT_GOLD_COAST = 109440;

		public const int PE_AU_SQUARE_FOOT_BRITISH_1936 = 109441;

		public const int PE_AU_SQUARE_YARD = 109442;

		public const int PE_AU_SQUARE_YARD_US = 109443;

		public const int PE_AU_SQUARE_CHAIN = 109444;

		public const int PE_AU_SQUARE_LINK = 109445;

		/// <summary>
		/// The four _1922_TRUNC codes, 109446–109449, are distinct from the plain SEARS codes
		/// 109418–109421 for the same units.
		/// </summary>
		public const int PE_AU_SQUARE_YARD_SEARS_1922_TRUNC = 109446;

		public const int PE_AU_SQUARE_FOOT_SEARS_1922_TRUNC = 109447;

		public const int PE_AU_SQUARE_CHAIN_SEARS_1922_TRUNC = 109448;

		public const int PE_AU_SQUARE_LINK_SEARS_1922_TRUNC = 109449;

		public const int PE_AU_SQUARE_DECIMETER = 109450;

		public const int PE_AU_SQUARE_CENTIMETER = 109451;

		public const int PE_AU_SQUARE_MILLIMETER = 109452;

		public const int PE_AU_SQUARE_INCH = 109453;

		public const int PE_AU_SQUARE_INCH_US = 109454;

		public const int PE_AU_SQUARE_ROD = 109455;

		public const int PE_AU_SQUARE_ROD_US = 109456;

		/// <summary>
		/// There are three separate nautical-mile codes: the plain one at 109409, this US one and
		/// the UK one at 109458.
		/// </summary>
		public const int PE_AU_SQUARE_NAUTICAL_MILE_US = 109457;

		public const int PE_AU_SQUARE_NAUTICAL_MILE_UK = 109458;

		public const int PE_AU_SQUARE_SMOOT = 109459;

		public const int PE_AU_SQUARE_KM50 = 109460;

		public const int PE_AU_SQUARE_KM150 = 109461;

		/// <summary>
		/// Unlike every other constant here, this name has no SQUARE_ part, but its code still
		/// falls in the same area-unit range.
		/// </summary>
		public const int PE_AU_VARA_US = 109462;
	}
}
