namespace ESRI.ArcGIS.PE
{
	///
	/// <summary>* Compound Coordinate System Codes
	/// *
	/// * This file contains definitions of the coordinate system codes for
	/// * compound coordinate systems.  These compound coordinate systems
	/// * are a combination of a horizontal coordinate system (as defined
	/// * elsewhere) and a vertical coordinate system (also defined
	/// * elsewhere).  In this section, the compound coordinate systems are
	/// * enumerated and organized alphabetically by name.  The codes in this
	/// * file are sorted numerically, in a mostly arbitrary order.</summary>
	////
	public class PeHVCoordsysDefs
	{
		/// <summary>
		/// Each constant is a compound system code that pairs a horizontal system with a vertical
		/// one. The values must stay unique because lookups are by code.
		/// </summary>
		public const int PE_HVC_ETRS_1989_UTM_31N_AND_DHHN92_HT = 5554;
		public const int PE_HVC_ETRS_1989_UTM_32N_AND_DHHN92_HT = 5555;
		public const int PE_HVC_ETRS_1989_UTM_33N_AND_DHHN92_HT = 5556;
		/// <summary>
		/// The codes are grouped by number, not by name, so a new entry goes where its number fits.
		/// </summary>
		public const int PE_HVC_NTF_PARIS_AND_NGF_IGN69_HEIGHT = 7400;
		public const int PE_HVC_RT90_AND_RH70_HEIGHT = 7404;
		public const int PE_HVC_OSGB36_BRITISH_NATIONAL_GRID_AND_ODN_HEIGHT = 7405;
		public const int PE_HVC_NAD27_AND_NGVD29_HEIGHT = 7406;
		public const int PE_HVC_NAD27_TEXAS_NORTH_AND_NGVD29_HEIGHT = 7407;
		public const int PE_HVC_ETRS89_AND_EVRF2000_HEIGHT = 7409;
		public const int PE_HVC_PSD93_AND_PHD93 = 7410;
		public const int PE_HVC_NTF_PARIS_LAMBERT_ZONE_II_AND_NGF_LALLEMAND_HEIGHT = 7411;
		public const int PE_HVC_TOKYO_AND_JSLD_HEIGHT = 7414;
		public const int PE_HVC_AMERSFOORT_RD_NEW_AND_NAP_HEIGHT = 7415;
		public const int PE_HVC_ETRS89_UTM_ZONE_32N_AND_DVR90_HEIGHT = 7416;
		public const int PE_HVC_ETRS89_UTM_ZONE_33N_AND_DVR90_HEIGHT = 7417;
		public const int PE_HVC_ETRS90_KP2000_JUTLAND_AND_DVR90_HEIGHT = 7418;
		public const int PE_HVC_ETRS89_KP2000_ZEALAND_AND_DVR90_HEIGHT = 7419;
		public const int PE_HVC_ETRS89_KP2000_BORNHOLM_AND_DVR90_HEIGHT = 7420;
		public const int PE_HVC_NTF_PARIS_LAMBERT_ZONE_II_AND_NGF_IGN69_HEIGHT = 7421;
		public const int PE_HVC_NTF_PARIS_LAMBERT_ZONE_III_AND_NGF_IGN69_HEIGHT = 7422;
		
		public PeHVCoordsysDefs()
		{
		}
	}
}
