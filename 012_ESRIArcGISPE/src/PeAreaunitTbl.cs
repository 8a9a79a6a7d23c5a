/* Contains the area unit table. */

namespace ESRI.ArcGIS.PE
{
/// <summary>
/// Holds the area unit table as a single static array; the class declares no other members.
/// </summary>
internal class PeAreaunitTbl
{

/// <summary>
/// Each entry pairs a numeric code and a unit name with a factor in square meters per unit:
/// Square_Meter is 1.0, Hectare 10000.0 and Square_Kilometer 1.0e6. The factors chain together, for
/// example Square_Foot 0.09290304 is 0.3048 squared, Square_Yard 0.83612736 is nine square feet,
/// Acre 4046.8564224 is 43560 square feet, Square_Chain 404.68564224 is a tenth of that, and
/// Square_Link is a ten-thousandth of a square chain. A few factors are computed in the
/// initializer, for example Square_150_Kilometers as 150000.0 squared, which is 2.25e10, and
/// Square_Vara_US as the reciprocal of 1.39499721. Entries are grouped by name rather than sorted
/// by code, so a caller that searches by code has to scan the whole array. Because the array is a
/// static field, changing an element changes it for every reader.
/// </summary>
internal static PeUnitTblEntry[] list = {
new PeUnitTblEntry( 109402, "Acre", 4046.8564224),
new PeUnitTblEntry( 109403, "Acre_US", 4046.87260987425),
new PeUnitTblEntry( 109401, "Hectare", 10000.0),
new PeUnitTblEntry( 109451, "Square_Centimeter", (1.000000000000000e-4)),
new PeUnitTblEntry( 109444, "Square_Chain", 404.68564224000005),
new PeUnitTblEntry( 109424, "Square_Chain_Benoit_1895_A", 404.684934128949798),
new PeUnitTblEntry( 109428, "Square_Chain_Benoit_1895_B", 404.684937926027538),
new PeUnitTblEntry( 109416, "Square_Chain_Clarke", 404.678379705447919),
new PeUnitTblEntry( 109420, "Square_Chain_Sears", 404.684238955716447),
new PeUnitTblEntry( 109448, "Square_Chain_Sears_1922_Truncated", 404.683871963536),
new PeUnitTblEntry( 109411, "Square_Chain_US", 404.6872609874253),
new PeUnitTblEntry( 109450, "Square_Decimeter", 0.010000000000000002),
new PeUnitTblEntry( 109408, "Square_Fathom", (3.3445094400000))	,/*Exact*/
new PeUnitTblEntry( 109405, "Square_Foot", (9.290304000000000e-2)),
new PeUnitTblEntry( 109430, "Square_Foot_1865", 0.09290354800069446),
new PeUnitTblEntry( 109423, "Square_Foot_Benoit_1895_A", 9.29028774400711e-2),
new PeUnitTblEntry( 109427, "Square_Foot_Benoit_1895_B", 0.09290287831176021),
new PeUnitTblEntry( 109441, "Square_Foot_British_1936", 0.09290349665192114),
new PeUnitTblEntry( 109407, "Square_Foot_Clarke", 0.09290137275148022),
new PeUnitTblEntry( 109440, "Square_Foot_Gold_Coast", 0.09290286332673177),
new PeUnitTblEntry( 109431, "Square_Foot_Indian", 0.09290274144751023),
new PeUnitTblEntry( 109432, "Square_Foot_Indian_1937", 0.09290207073852812),
new PeUnitTblEntry( 109433, "Square_Foot_Indian_1962", 9.29027961601600e-2),
new PeUnitTblEntry( 109434, "Square_Foot_Indian_1975", 9.29027352002500e-2),
new PeUnitTblEntry( 109419, "Square_Foot_Sears", 0.09290271785025629),
new PeUnitTblEntry( 109447, "Square_Foot_Sears_1922_Truncated", 0.09290263360044447),
new PeUnitTblEntry( 109406, "Square_Foot_US", 0.09290341161327487),
new PeUnitTblEntry( 109453, "Square_Inch", (6.451600000000000e-4)),
new PeUnitTblEntry( 109454, "Square_Inch_US", 0.0006451625806477421),
new PeUnitTblEntry( 109414, "Square_Kilometer", (1.000000000000000e+6)),
new PeUnitTblEntry( 109461, "Square_150_Kilometers", (150000.0)*(150000.0)),
new PeUnitTblEntry( 109460, "Square_50_Kilometers", (50000.0)*(50000.0)),
new PeUnitTblEntry( 109445, "Square_Link", 0.040468564224000005),
new PeUnitTblEntry( 109425, "Square_Link_Benoit_1895_A", 4.04684934128949771e-2),
new PeUnitTblEntry( 109429, "Square_Link_Benoit_1895_B", 4.04684937926027509e-2),
new PeUnitTblEntry( 109417, "Square_Link_Clarke", 0.04046783797054479),
new PeUnitTblEntry( 109421, "Square_Link_Sears", 0.04046842389557164),
new PeUnitTblEntry( 109449, "Square_Link_Sears_1922_Truncated", 4.04683871963536E-2),
new PeUnitTblEntry( 109412, "Square_Link_US", 4.04687260987425253e-2),
new PeUnitTblEntry( 109404, "Square_Meter", (1.0)),
new PeUnitTblEntry( 109410, "Square_Meter_German", (1.00002719318486468)),
new PeUnitTblEntry( 109439, "Square_Statute_Mile", (2.5899881103360000e+6)),
new PeUnitTblEntry( 109413, "Square_Mile_US", (2.58999847031952160e+6)),
new PeUnitTblEntry( 109452, "Square_Millimeter", (1.000000000000000e-6)),
new PeUnitTblEntry( 109409, "Square_Nautical_Mile", (3.429904000000e+6)),
new PeUnitTblEntry( 109458, "Square_Nautical_Mile_UK", 3434290.937856),
new PeUnitTblEntry( 109457, "Square_Nautical_Mile_US", 3434528.1495040003),
new PeUnitTblEntry( 109455, "Square_Rod", 25.292852640000003),
new PeUnitTblEntry( 109456, "Square_Rod_US", 2.52929538117140800e+1),
new PeUnitTblEntry( 109459, "Square_Smoot", (2.8961232400000)),
new PeUnitTblEntry( 109442, "Square_Yard", (8.361273600000000e-1)),
new PeUnitTblEntry( 109422, "Square_Yard_Benoit_1895_A", 0.836125896960640),
new PeUnitTblEntry( 109426, "Square_Yard_Benoit_1895_B", 0.836125904805842),
new PeUnitTblEntry( 109415, "Square_Yard_Clarke", 0.836112354763322),
new PeUnitTblEntry( 109435, "Square_Yard_Indian", 0.836124673027592),
new PeUnitTblEntry( 109436, "Square_Yard_Indian_1937", 0.8361186366467529),
new PeUnitTblEntry( 109437, "Square_Yard_Indian_1962", 0.8361251654414399),
new PeUnitTblEntry( 109438, "Square_Yard_Indian_1975", 0.836124616802250),
new PeUnitTblEntry( 109418, "Square_Yard_Sears", 0.8361244606523066),
new PeUnitTblEntry( 109446, "Square_Yard_Sears_1922_Truncated", 0.8361237024040001),
new PeUnitTblEntry( 109443, "Square_Yard_US", 0.8361307045194736),
new PeUnitTblEntry( 109462, "Square_Vara_US", 1.0/1.394997210000000)
};

} /* End of class */
} /* End of namespace */
