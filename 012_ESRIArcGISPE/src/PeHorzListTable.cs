/*
 * Gathers the static vector entry of each PeHzn class into one PeHorzListEntry array, filled by
 * the type's static initializer in the order written. The first 64 entries are listed as a block;
 * the 12 after the blank line are all AuxiliarySphere variants of projections that also appear
 * earlier. To add one, its class must expose a static vector of type PeHorzListEntry, and that
 * vector must be listed here.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// mList is internal static, so every caller in the assembly shares one writable array. An
	/// entry's position is set only by where it is written, so inserting a line in the middle
	/// shifts the position of each later entry, while appending keeps existing positions.
	/// </summary>
	class PeHorzListTable
	{
		/**
		 * PeHorzListEntry defines for this table
		 */
		internal static PeHorzListEntry[] mList =
		{
			PeHznPlateCarree.vector,
			PeHznEquidistantCylindrical.vector,
			PeHznMillerCylindrical.vector,
			PeHznMercator.vector,
			PeHznGaussKruger.vector,
			PeHznTransverseMercator.vector,
			PeHznAlbers.vector,
			PeHznSinusoidal.vector,
			PeHznMollweide.vector,
			PeHznEckertVI.vector,
			PeHznEckertV.vector,
			PeHznEckertIV.vector,
			PeHznEckertIII.vector,
			PeHznEckertII.vector,
			PeHznEckertI.vector,
			PeHznGallStereographic.vector,
			PeHznBehrmann.vector,
			PeHznWinkelI.vector,
			PeHznWinkelII.vector,
			PeHznLambertConformalConic.vector,
			PeHznPolyconic.vector,
			PeHznQuarticAuthalic.vector,
			PeHznLoximuthal.vector,
			PeHznBonne.vector,
			PeHznHotineObliqueMercatorTwoPointNaturalOrigin.vector,
			PeHznStereographic.vector,
			PeHznEquidistantConic.vector,
			PeHznCassini.vector,
			PeHznVanderGrintenI.vector,
			PeHznRobinson.vector,
			PeHznTwoPointEquidistant.vector,
			PeHznAzimuthalEquidistant.vector,
			PeHznLambertAzimuthalEqualArea.vector,
			PeHznCylindricalEqualArea.vector,
			PeHznHotineObliqueMercatorTwoPointCenter.vector,
			PeHznHotineObliqueMercatorAzimuthNaturalOrigin.vector,
			PeHznHotineObliqueMercatorAzimuthCenter.vector,
			PeHznDoubleStereographic.vector,
			PeHznKrovak.vector,
			PeHznNewZealandMapGrid.vector,
			PeHznOrthographic.vector,
			PeHznWinkelTripel.vector,
			PeHznAitoff.vector,
			PeHznHammerAitoff.vector,
			PeHznFlatPolarQuartic.vector,
			PeHznCrasterParabolic.vector,
			PeHznGnomonic.vector,
			PeHznTimes.vector,
			PeHznVerticalNearSidePerspective.vector,
			PeHznStereographicNorthPole.vector,
			PeHznStereographicSouthPole.vector,
			PeHznFuller.vector,
			PeHznRectifiedSkewOrthomorphicNaturalOrigin.vector,
			PeHznRectifiedSkewOrthomorphicCenter.vector,
			PeHznCube.vector,
			PeHznTransverseMercatorComplex.vector,
			PeHznRobinsonARCINFO.vector,
			PeHznLocal.vector,
			PeHznGoodeHomolosine.vector,
			PeHznBerghausStar.vector,
			PeHznEquidistantCylindricalEllipsoidal.vector,
			PeHznNeyModifiedConic.vector,
			PeHznLabordeObliqueMercator.vector,
			PeHznIGACPlanoCartesiano.vector,

			PeHznEquidistantCylindricalAuxiliarySphere.vector,
			PeHznMillerCylindricalAuxiliarySphere.vector,
			PeHznMercatorAuxiliarySphere.vector,
			PeHznMollweideAuxiliarySphere.vector,
			PeHznEckertVIAuxiliarySphere.vector,
			PeHznEckertIVAuxiliarySphere.vector,
			PeHznStereographicAuxiliarySphere.vector,
			PeHznVanderGrintenIAuxiliarySphere.vector,
			PeHznAzimuthalEquidistantAuxiliarySphere.vector,
			PeHznLambertAzimuthalEqualAreaAuxiliarySphere.vector,
			PeHznOrthographicAuxiliarySphere.vector,
			PeHznGnomonicAuxiliarySphere.vector
		};	
	}
}
