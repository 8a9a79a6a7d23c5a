/*
 * Holds length-unit conversion factors as compile-time constants. Each factor is the length of one
 * unit in meters, since PE_U_METER_FACTOR is exactly 1.0 and the kilometer factor is 1000, so a
 * length in a unit times its factor gives meters. Many factors are written with seventeen
 * significant digits; a literal such as 0.30480000000000002 is the same double as 0.3048.
 */
namespace ESRI.ArcGIS.PE 
{ 
    public class PeLinunitFactor 
    { 
        public const double PE_U_CENTIMETER_FACTOR = 0.010000000000000;
        /// <summary>
        /// A chain is 66 foot factors: 66 × 0.3048 = 20.1168.
        /// </summary>
        public const double PE_U_CHAIN_FACTOR = 20.116800000000001;
        public const double PE_U_CHAIN_BENOIT_A_FACTOR = 20.116782400000002;
        public const double PE_U_CHAIN_BENOIT_B_FACTOR = 20.116782494375872;
        public const double PE_U_CHAIN_CLARKE_FACTOR = 20.11661949;
        public const double PE_U_CHAIN_SEARS_FACTOR = 20.116765121552632;
        public const double PE_U_CHAIN_SEARS_1922_TRUNC_FACTOR = 20.116756000000000;
        /// <summary>
        /// The US chain is 66 US foot factors: 66 × 0.3048006096012192 ≈ 20.1168402337.
        /// </summary>
        public const double PE_U_CHAIN_US_FACTOR = 20.116840233680471;
        public const double PE_U_DECIMETER_FACTOR = 0.10000000000000001;
        public const double PE_U_FATHOM_FACTOR = 1.8288000000000000;
        public const double PE_U_FOOT_FACTOR = 0.30480000000000002;
        public const double PE_U_FOOT_1865_FACTOR = 0.30480083333333335;
        public const double PE_U_FOOT_BENOIT_A_FACTOR = 0.30479973333333331;
        public const double PE_U_FOOT_BENOIT_B_FACTOR = 0.30479973476327077;
        public const double PE_U_FOOT_BRITISH_1936_FACTOR = 0.30480074910000000;
        public const double PE_U_FOOT_CLARKE_FACTOR = 0.30479726500000004;
        public const double PE_U_FOOT_GOLD_COAST_FACTOR = 0.3047997101815088;
        public const double PE_U_FOOT_INDIAN_FACTOR = 0.30479951024814694;
        public const double PE_U_FOOT_INDIAN_1937_FACTOR = 0.30479841000000001;
        public const double PE_U_FOOT_INDIAN_1962_FACTOR = 0.30479960000000003;
        public const double PE_U_FOOT_INDIAN_1975_FACTOR = 0.30479950000000002;
        public const double PE_U_FOOT_SEARS_FACTOR = 0.3047994715386762;
        public const double PE_U_FOOT_SEARS_1922_TRUNC_FACTOR = 0.30479933333333337;
        /// <summary>
        /// The US foot factor equals 1200/3937, and the US inch, chain, link, mile, rod and yard
        /// factors below are multiples of it.
        /// </summary>
        public const double PE_U_FOOT_US_FACTOR = 0.30480060960121924;
        public const double PE_U_INCH_FACTOR = 0.025399999999999999;
        /// <summary>
        /// The US inch is one twelfth of the US foot: 0.3048006096012192 / 12 ≈ 0.0254000508.
        /// </summary>
        public const double PE_U_INCH_US_FACTOR = 0.025400050800101602;
        public const double PE_U_KILOMETER_FACTOR = 1000.0;
        public const double PE_U_KM150_FACTOR = 150000.0;
        public const double PE_U_KM50_FACTOR = 50000.0;
        /// <summary>
        /// Each link factor is one hundredth of the matching chain factor, for example 20.1168 /
        /// 100 = 0.201168.
        /// </summary>
        public const double PE_U_LINK_FACTOR = 0.20116800000000002;
        public const double PE_U_LINK_BENOIT_A_FACTOR = 0.20116782400000001;
        public const double PE_U_LINK_BENOIT_B_FACTOR = 0.20116782494375871;
        public const double PE_U_LINK_CLARKE_FACTOR = 0.20116619490000002;
        public const double PE_U_LINK_SEARS_FACTOR = 0.20116765121552630;
        public const double PE_U_LINK_SEARS_1922_TRUNC_FACTOR = 0.20116756000000000;
        public const double PE_U_LINK_US_FACTOR = 0.20116840233680471;
        public const double PE_U_METER_FACTOR = 1.0000000000000000;
        public const double PE_U_METER_GERMAN_FACTOR = 1.0000135965000001;
        /// <summary>
        /// The statute mile is 5280 foot factors: 5280 × 0.3048 = 1609.344.
        /// </summary>
        public const double PE_U_MILE_STATUTE_FACTOR = 1609.3440000000001;
        /// <summary>
        /// The US mile is 5280 US foot factors: 5280 × 0.3048006096 ≈ 1609.3472187.
        /// </summary>
        public const double PE_U_MILE_US_FACTOR = 1609.3472186944376;
        public const double PE_U_MILLIMETER_FACTOR = 0.001000000000000;
        public const double PE_U_NAUTICAL_MILE_FACTOR = 1852.0000000000000;
        public const double PE_U_NAUTICAL_MILE_UK_FACTOR = 1853.1840000000000;
        public const double PE_U_NAUTICAL_MILE_US_FACTOR = 1853.2480000000000;
        /// <summary>
        /// A rod is 16.5 foot factors: 16.5 × 0.3048 = 5.0292.
        /// </summary>
        public const double PE_U_ROD_FACTOR = 5.0292000000000003;
        public const double PE_U_ROD_US_FACTOR = 5.0292100584201182;
        public const double PE_U_SMOOT_FACTOR = 1.7018000000000000;
        /// <summary>
        /// This factor is written as a quotient that is evaluated at compile time: 1 / 1.1811 ≈
        /// 0.84667.
        /// </summary>
        public const double PE_U_VARA_US_FACTOR = 1.0 / 1.1811000000000000;
        /// <summary>
        /// A yard is 3 foot factors: 3 × 0.3048 = 0.9144.
        /// </summary>
        public const double PE_U_YARD_FACTOR = 0.91439999999999999;
        public const double PE_U_YARD_BENOIT_A_FACTOR = 0.91439920000000003;
        public const double PE_U_YARD_BENOIT_B_FACTOR = 0.91439920428981240;
        public const double PE_U_YARD_CLARKE_FACTOR = 0.91439179500000004;
        public const double PE_U_YARD_INDIAN_FACTOR = 0.9143985307444408;
        public const double PE_U_YARD_INDIAN_1937_FACTOR = 0.91439523000000001;
        public const double PE_U_YARD_INDIAN_1962_FACTOR = 0.91439880000000001;
        public const double PE_U_YARD_INDIAN_1975_FACTOR = 0.91439850000000001;
        public const double PE_U_YARD_SEARS_FACTOR = 0.91439841461602873;
        public const double PE_U_YARD_SEARS_1922_TRUNC_FACTOR = 0.91439800000000003;
        /// <summary>
        /// The US yard is 3 US foot factors: 3 × 0.3048006096012192 ≈ 0.9144018288.
        /// </summary>
        public const double PE_U_YARD_US_FACTOR = 0.91440182880365764;
    } 
}
