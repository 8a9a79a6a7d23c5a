/*
 * Holds a fixed table of linear units, each entry pairing a numeric code with a unit name and a
 * scale factor. Meter carries factor 1.0, Kilometer 1000 and Centimeter 0.01, so the factor reads
 * as the unit's length in meters. For example, a length of 10 in Foot times 0.3048 gives 3.048
 * meters.
 */
namespace ESRI.ArcGIS.PE {
/// <summary>
/// Has no members beyond the shared static array, so it serves only as a container for this data.
/// </summary>
class PeLinunitTbl {
/// <summary>
/// The array is built once, when the class is first used, and is visible only inside the assembly.
/// Its order follows neither code nor name strictly: 150_Kilometers comes after Kilometer, and
/// three extra entries sit at the end. Yard, Chain and Link each appear twice with the same factor
/// under different codes (9096 and 109001, 9097 and 109003, 9098 and 109004), so a name alone does
/// not identify one code. Vara_US is the only factor written as an expression: 1.0 / 1.1811, about
/// 0.8467, folded to a constant when compiled.
/// </summary>
static internal PeUnitTblEntry[] list = new PeUnitTblEntry[] {
new PeUnitTblEntry(109006 , "Centimeter" ,  0.01 ),
new PeUnitTblEntry(9097 , "Chain" , 20.1168 ),
new PeUnitTblEntry(9052 , "Chain_Benoit_1895_A" ,  20.1167824 ),
new PeUnitTblEntry(9062 , "Chain_Benoit_1895_B" ,  20.116782494375872 ),
new PeUnitTblEntry(9038 , "Chain_Clarke" ,  20.11661949 ),
new PeUnitTblEntry(9042 , "Chain_Sears" ,  20.116765121552632 ),
new PeUnitTblEntry(9301 , "Chain_Sears_1922_Truncated" , 20.116756 ),
new PeUnitTblEntry(9033 , "Chain_US" ,  20.11684023368047 ),
new PeUnitTblEntry(109005 , "Decimeter" ,  0.1 ),
new PeUnitTblEntry(9014 , "Fathom" ,  1.8288 ),
new PeUnitTblEntry(9002 , "Foot" , 0.3048 ),
new PeUnitTblEntry(9070 , "Foot_1865" ,  0.30480083333333335 ),
new PeUnitTblEntry(9051 , "Foot_Benoit_1895_A" ,  0.3047997333333333 ),
new PeUnitTblEntry(9061 , "Foot_Benoit_1895_B" ,  0.30479973476327077 ),
new PeUnitTblEntry(9095 , "Foot_British_1936" ,  0.3048007491 ),
new PeUnitTblEntry(9005 , "Foot_Clarke" ,  0.304797265 ),
new PeUnitTblEntry(9094 , "Foot_Gold_Coast" ,  0.3047997101815088 ),
new PeUnitTblEntry(9080 , "Foot_Indian" ,  0.30479951024814694 ),
new PeUnitTblEntry(9081 , "Foot_Indian_1937" ,  0.30479841 ),
new PeUnitTblEntry(9082 , "Foot_Indian_1962" ,  0.3047996 ),
new PeUnitTblEntry(9083 , "Foot_Indian_1975" ,  0.3047995 ),
new PeUnitTblEntry(9041 , "Foot_Sears" ,  0.3047994715386762 ),
new PeUnitTblEntry(9300 , "Foot_Sears_1922_Truncated" ,  0.30479933333333337 ),
new PeUnitTblEntry(9003 , "Foot_US" ,  0.30480060960121924 ),
new PeUnitTblEntry(109008 , "Inch" , 0.0254 ),
new PeUnitTblEntry(109009 , "Inch_US" ,  0.025400050800101603 ),
new PeUnitTblEntry(9036 , "Kilometer" ,  1000 ),
new PeUnitTblEntry(109031 , "150_Kilometers" ,  150000 ),
new PeUnitTblEntry(109030 , "50_Kilometers" ,  50000 ),
new PeUnitTblEntry(9098 , "Link" , 0.201168 ),
new PeUnitTblEntry(9053 , "Link_Benoit_1895_A" ,  0.201167824 ),
new PeUnitTblEntry(9063 , "Link_Benoit_1895_B" ,  0.2011678249437587 ),
new PeUnitTblEntry(9039 , "Link_Clarke" ,  0.2011661949 ),
new PeUnitTblEntry(9043 , "Link_Sears" ,  0.2011676512155263 ),
new PeUnitTblEntry(9302 , "Link_Sears_1922_Truncated" ,  0.20116756 ),
new PeUnitTblEntry(9034 , "Link_US" ,  0.2011684023368047 ),
new PeUnitTblEntry(9001 , "Meter" , 1.0 ),
new PeUnitTblEntry(9031 , "Meter_German" ,  1.0000135965 ),
new PeUnitTblEntry(9093 , "Statute_Mile" ,  1609.344 ),
new PeUnitTblEntry(9035 , "Mile_US" ,  1609.3472186944375 ),
new PeUnitTblEntry(109007 , "Millimeter" ,  0.001 ),
new PeUnitTblEntry(9030 , "Nautical_Mile" ,  1852 ),
new PeUnitTblEntry(109013 , "Nautical_Mile_UK" ,  1853.184 ),
new PeUnitTblEntry(109012 , "Nautical_Mile_US" ,  1853.248 ),
new PeUnitTblEntry(109010 , "Rod" ,  5.0292 ),
new PeUnitTblEntry(109011 , "Rod_US" ,  5.029210058420118 ),
new PeUnitTblEntry(109014 , "Smoot" ,  1.7018 ),
new PeUnitTblEntry(109015 , "Vara_US" ,  1.0 / 1.1811 ),
new PeUnitTblEntry(9096 , "Yard" , 0.9144 ),
new PeUnitTblEntry(9050 , "Yard_Benoit_1895_A" ,  0.9143992 ),
new PeUnitTblEntry(9060 , "Yard_Benoit_1895_B" ,  0.9143992042898124 ),
new PeUnitTblEntry(9037 , "Yard_Clarke" ,  0.914391795 ),
new PeUnitTblEntry(9084 , "Yard_Indian" ,  0.9143985307444408 ),
new PeUnitTblEntry(9085 , "Yard_Indian_1937" ,  0.91439523 ),
new PeUnitTblEntry(9086 , "Yard_Indian_1962" ,  0.9143988 ),
new PeUnitTblEntry(9087 , "Yard_Indian_1975" ,  0.9143985 ),
new PeUnitTblEntry(9040 , "Yard_Sears" ,  0.9143984146160287 ),
new PeUnitTblEntry(9099 , "Yard_Sears_1922_Truncated" ,  0.914398 ),
new PeUnitTblEntry(109002 , "Yard_US" ,  0.9144018288036576 ),
new PeUnitTblEntry(109001 , "Yard" ,0.9144 ),
new PeUnitTblEntry(109003 , "Chain" ,20.1168 ),
new PeUnitTblEntry(109004 , "Link" ,0.201168 )};
}
}
