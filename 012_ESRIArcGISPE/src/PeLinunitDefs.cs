/*
 * Declares integer codes for linear units as public constants, written in hexadecimal. Values fall
 * into two bands, 0x2329 to 0x2456 and 0x1a9ca to 0x1a9e7, and each band has gaps, so codes are
 * not consecutive and cannot be found by stepping through a range.
 */
namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// The class holds only constants; its empty public constructor gives an instance with no
    /// state.
    /// </summary>
    public class PeLinunitDefs
    {
        // Methods

       
        public PeLinunitDefs()
        {
        }

       
        // Fields

        public const int PE_U_METER = 0x2329;
        /// <summary>
        /// Because these are const, their values are compiled into any assembly that uses them, so
        /// changing one needs those assemblies rebuilt to take effect.
        /// </summary>
        public const int PE_U_FOOT = 0x232a;
        public const int PE_U_FOOT_US = 0x232b;
        public const int PE_U_FOOT_CLARKE = 0x232d;
        public const int PE_U_FATHOM = 0x2336;
        public const int PE_U_NAUTICAL_MILE = 0x2346;
        public const int PE_U_METER_GERMAN = 0x2347;
        public const int PE_U_CHAIN_US = 0x2349;
        public const int PE_U_LINK_US = 0x234a;
        public const int PE_U_MILE_US = 0x234b;
        public const int PE_U_KILOMETER = 0x234c;
        public const int PE_U_YARD_CLARKE = 0x234d;
        public const int PE_U_CHAIN_CLARKE = 0x234e;
        public const int PE_U_LINK_CLARKE = 0x234f;
        public const int PE_U_YARD_SEARS = 0x2350;
        public const int PE_U_FOOT_SEARS = 0x2351;
        public const int PE_U_CHAIN_SEARS = 0x2352;
        public const int PE_U_LINK_SEARS = 0x2353;
        public const int PE_U_YARD_BENOIT_A = 0x235a;
        public const int PE_U_FOOT_BENOIT_A = 0x235b;
        public const int PE_U_CHAIN_BENOIT_A = 0x235c;
        public const int PE_U_LINK_BENOIT_A = 0x235d;
        public const int PE_U_YARD_BENOIT_B = 0x2364;
        public const int PE_U_FOOT_BENOIT_B = 0x2365;
        public const int PE_U_CHAIN_BENOIT_B = 0x2366;
        public const int PE_U_LINK_BENOIT_B = 0x2367;
        public const int PE_U_FOOT_1865 = 0x236e;
        public const int PE_U_FOOT_INDIAN = 0x2378;
        public const int PE_U_FOOT_INDIAN_1937 = 0x2379;
        public const int PE_U_FOOT_INDIAN_1962 = 0x237a;
        public const int PE_U_FOOT_INDIAN_1975 = 0x237b;
        public const int PE_U_YARD_INDIAN = 0x237c;
        public const int PE_U_YARD_INDIAN_1937 = 0x237d;
        public const int PE_U_YARD_INDIAN_1962 = 0x237e;
        public const int PE_U_YARD_INDIAN_1975 = 0x237f;
        public const int PE_U_MILE_STATUTE = 0x2385;
        public const int PE_U_FOOT_GOLD_COAST = 0x2386;
        public const int PE_U_FOOT_BRITISH_1936 = 0x2387;
        public const int PE_U_YARD = 0x2388;
        public const int PE_U_CHAIN = 0x2389;
        public const int PE_U_LINK = 0x238a;
        /// <summary>
        /// The yard of this family sits in the first run of values, while its foot, chain and link
        /// members start a separate run at 0x2454, so the family members are not adjacent.
        /// </summary>
        public const int PE_U_YARD_SEARS_1922_TRUNC = 0x238b;
        public const int PE_U_FOOT_SEARS_1922_TRUNC = 0x2454;
        public const int PE_U_CHAIN_SEARS_1922_TRUNC = 0x2455;
        public const int PE_U_LINK_SEARS_1922_TRUNC = 0x2456;
        /// <summary>
        /// The second band starts here. For example, 0x1a9ca is 109002 in decimal, while
        /// PE_U_METER's 0x2329 is 9001, so a search by decimal value has to convert first.
        /// </summary>
        public const int PE_U_YARD_US = 0x1a9ca;
        public const int PE_U_DECIMETER = 0x1a9cd;
        public const int PE_U_CENTIMETER = 0x1a9ce;
        public const int PE_U_MILLIMETER = 0x1a9cf;
        public const int PE_U_INCH = 0x1a9d0;
        public const int PE_U_INCH_US = 0x1a9d1;
        public const int PE_U_ROD = 0x1a9d2;
        public const int PE_U_ROD_US = 0x1a9d3;
        public const int PE_U_NAUTICAL_MILE_US = 0x1a9d4;
        public const int PE_U_NAUTICAL_MILE_UK = 0x1a9d5;
        public const int PE_U_SMOOT = 0x1a9d6;
        public const int PE_U_VARA_US = 0x1a9d7;
        /// <summary>
        /// The last two codes jump from 0x1a9d7 to 0x1a9e6, leaving a gap between them.
        /// </summary>
        public const int PE_U_KM50 = 0x1a9e6;
        public const int PE_U_KM150 = 0x1a9e7;
    }
}
