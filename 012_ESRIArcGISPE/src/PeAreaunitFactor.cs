/*
 * Holds public double constants, each the number of square meters in one unit of a named area
 * unit. Multiplying an area in that unit by its factor gives square meters, and dividing a
 * square-meter area by it converts back. Two units convert through meters: multiply by the source
 * factor, then divide by the target factor. Being const, the values are copied into calling
 * assemblies at compile time, so a changed value reaches them only when they are rebuilt.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary> Multiplication factors by which the unit is multiplied to convert
	/// to meter squared (units of area).
	/// </summary>
	public class PeAreaunitFactor
	{
		/// <summary>
		/// For example, 2 acres × 4046.8564224 = 8093.7128448 m².
		/// </summary>
		public const double PE_AU_ACRE_FACTOR = 4046.8564224;

		public const double PE_AU_ACRE_US_FACTOR = 4046.87260987425;

		/// <summary>
		/// For example, 3.5 hectares × 1e+04 = 35000 m².
		/// </summary>
		public const double PE_AU_HECTARE_FACTOR = 1e+04;

		public const double PE_AU_SQUARE_CENTIMETER_FACTOR = 0.0001;

		/// <summary>
		/// This is the acre factor divided by ten, apart from floating-point rounding in the last
		/// digits.
		/// </summary>
		public const double PE_AU_SQUARE_CHAIN_FACTOR = 404.68564224000005;

		public const double PE_AU_SQUARE_CHAIN_BENOIT_A_FACTOR = 404.6849341289498;

		public const double PE_AU_SQUARE_CHAIN_BENOIT_B_FACTOR = 404.68493792602754;

		public const double PE_AU_SQUARE_CHAIN_CLARKE_FACTOR = 404.6783797054479;

		public const double PE_AU_SQUARE_CHAIN_SEARS_FACTOR = 404.68423895571647;

		public const double PE_AU_SQUARE_CHAIN_SEARS_1922_TRUNC_FACTOR = 404.683871963536;

		public const double PE_AU_SQUARE_CHAIN_US_FACTOR = 404.6872609874253;

		/// <summary>
		/// This value is what 0.1 × 0.1 gives in double arithmetic, so comparing it with == against
		/// the literal 0.01 yields false.
		/// </summary>
		public const double PE_AU_SQUARE_DECIMETER_FACTOR = 0.010000000000000002;

		public const double PE_AU_SQUARE_FATHOM_FACTOR = 3.34450944;

		/// <summary>
		/// 0.3048 squared gives 0.09290304, so 100 square feet convert to 9.290304 m².
		/// </summary>
		public const double PE_AU_SQUARE_FOOT_FACTOR = 0.09290304;

		public const double PE_AU_SQUARE_FOOT_1865_FACTOR = 0.09290354800069446;

		public const double PE_AU_SQUARE_FOOT_BENOIT_A_FACTOR = 0.0929028774400711;

		public const double PE_AU_SQUARE_FOOT_BENOIT_B_FACTOR = 0.09290287831176021;

		public const double PE_AU_SQUARE_FOOT_BRITISH_1936_FACTOR = 0.09290349665192114;

		public const double PE_AU_SQUARE_FOOT_CLARKE_FACTOR = 0.09290137275148022;

		public const double PE_AU_SQUARE_FOOT_GOLD_COAST_FACTOR = 0.09290286332673177;

		public const double PE_AU_SQUARE_FOOT_INDIAN_FACTOR = 0.09290274144751023;

		public const double PE_AU_SQUARE_FOOT_INDIAN_1937_FACTOR = 0.09290207073852812;

		public const double PE_AU_SQUARE_FOOT_INDIAN_1962_FACTOR = 0.09290279616016;

		public const double PE_AU_SQUARE_FOOT_INDIAN_1975_FACTOR = 0.09290273520025;

		public const double PE_AU_SQUARE_FOOT_SEARS_FACTOR = 0.09290271785025629;

		public const double PE_AU_SQUARE_FOOT_SEARS_1922_TRUNC_FACTOR = 0.09290263360044447;

		public const double PE_AU_SQUARE_FOOT_US_FACTOR = 0.09290341161327487;

		public const double PE_AU_SQUARE_INCH_FACTOR = 0.00064516;

		public const double PE_AU_SQUARE_INCH_US_FACTOR = 0.0006451625806477421;

		public const double PE_AU_SQUARE_KILOMETER_FACTOR = 1000000.0;

		/// <summary>
		/// 22500000000 equals 150000 squared, and the next factor, 2500000000, equals 50000
		/// squared.
		/// </summary>
		public const double PE_AU_SQUARE_KM150_FACTOR = 22500000000.0;

		public const double PE_AU_SQUARE_KM50_FACTOR = 2500000000.0;

		public const double PE_AU_SQUARE_LINK_FACTOR = 0.040468564224000005;

		public const double PE_AU_SQUARE_LINK_BENOIT_A_FACTOR = 0.040468493412894976;

		public const double PE_AU_SQUARE_LINK_BENOIT_B_FACTOR = 0.04046849379260275;

		public const double PE_AU_SQUARE_LINK_CLARKE_FACTOR = 0.04046783797054479;

		public const double PE_AU_SQUARE_LINK_SEARS_FACTOR = 0.04046842389557164;

		public const double PE_AU_SQUARE_LINK_SEARS_1922_TRUNC_FACTOR = 0.0404683871963536;

		public const double PE_AU_SQUARE_LINK_US_FACTOR = 0.040468726098742525;

		/// <summary>
		/// The identity factor: areas already in square meters pass through multiplication or
		/// division unchanged.
		/// </summary>
		public const double PE_AU_SQUARE_METER_FACTOR = 1.0;

		public const double PE_AU_SQUARE_METER_GERMAN_FACTOR = 1.000027193184865;

		/// <summary>
		/// 1609.344 squared gives 2589988.110336.
		/// </summary>
		public const double PE_AU_SQUARE_MILE_STATUTE_FACTOR = 2589988.110336;

		public const double PE_AU_SQUARE_MILE_US_FACTOR = 2589998.4703195216;

		public const double PE_AU_SQUARE_MILLIMETER_FACTOR = 1e-06;

		public const double PE_AU_SQUARE_NAUTICAL_MILE_FACTOR = 3429904.0;

		public const double PE_AU_SQUARE_NAUTICAL_MILE_UK_FACTOR = 3434290.93785600;

		public const double PE_AU_SQUARE_NAUTICAL_MILE_US_FACTOR = 3434528.1495040003;

		public const double PE_AU_SQUARE_ROD_FACTOR = 25.292852640000003;

		public const double PE_AU_SQUARE_ROD_US_FACTOR = 25.29295381171408;

		public const double PE_AU_SQUARE_SMOOT_FACTOR = 2.89612324;

		/// <summary>
		/// 0.9144 squared gives 0.83612736, which is nine times the square-foot factor.
		/// </summary>
		public const double PE_AU_SQUARE_YARD_FACTOR = 0.83612736;

		public const double PE_AU_SQUARE_YARD_BENOIT_A_FACTOR = 0.8361258969606400000;

		public const double PE_AU_SQUARE_YARD_BENOIT_B_FACTOR = 0.836125904805842;

		public const double PE_AU_SQUARE_YARD_CLARKE_FACTOR = 0.836112354763322;

		public const double PE_AU_SQUARE_YARD_INDIAN_FACTOR = 0.836124673027592;

		public const double PE_AU_SQUARE_YARD_INDIAN_1937_FACTOR = 0.8361186366467529;

		public const double PE_AU_SQUARE_YARD_INDIAN_1962_FACTOR = 0.8361251654414399;

		public const double PE_AU_SQUARE_YARD_INDIAN_1975_FACTOR = 0.83612461680225;

		public const double PE_AU_SQUARE_YARD_SEARS_FACTOR = 0.8361244606523066;

		public const double PE_AU_SQUARE_YARD_SEARS_1922_TRUNC_FACTOR = 0.8361237024040001;

		public const double PE_AU_SQUARE_YARD_US_FACTOR = 0.8361307045194736;

		/// <summary>
		/// Unlike the other factors, this one is written as a reciprocal. As a constant expression
		/// it is evaluated at compile time to about 0.7168 m².
		/// </summary>
		public const double PE_AU_VARA_US_FACTOR = 1.0 / 1.39499721;
	}
}
