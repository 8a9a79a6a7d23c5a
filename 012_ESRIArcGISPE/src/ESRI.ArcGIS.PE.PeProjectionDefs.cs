/*
 * Defines integer codes for projection methods as public constants, with no state or behaviour
 * beyond them. The base methods occupy one consecutive block, and a second, sparser block holds
 * the _AUXS variants, each offset by a fixed amount from its base code. Code can refer to a
 * projection by constant name rather than by raw number.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeProjectionDefs
	{
		public PeProjectionDefs()
		{
		}
		
		/// <summary>
		/// The base codes run consecutively, one per constant, from 43001 through 43064, with no
		/// gaps or repeats.
		/// </summary>
		public const int PE_PRJ_PLATE_CARREE = 43001;
		public const int PE_PRJ_EQUIDISTANT_CYLINDRICAL = 43002;
		public const int PE_PRJ_MILLER_CYLINDRICAL = 43003;
		public const int PE_PRJ_MERCATOR = 43004;
		public const int PE_PRJ_GAUSS_KRUGER = 43005;
		public const int PE_PRJ_TRANSVERSE_MERCATOR= 43006;
		public const int PE_PRJ_ALBERS= 43007;
		public const int PE_PRJ_SINUSOIDAL = 43008;
		public const int PE_PRJ_MOLLWEIDE= 43009;
		public const int PE_PRJ_ECKERT_VI= 43010;
		public const int PE_PRJ_ECKERT_V = 43011;
		public const int PE_PRJ_ECKERT_IV = 43012;
		public const int PE_PRJ_ECKERT_III = 43013;
		public const int PE_PRJ_ECKERT_II = 43014;
		public const int PE_PRJ_ECKERT_I = 43015;
		public const int PE_PRJ_GALL_STEREOGRAPHIC = 43016;
		public const int PE_PRJ_BEHRMANN = 43017;
		public const int PE_PRJ_WINKEL_I = 43018;
		public const int PE_PRJ_WINKEL_II= 43019;
		public const int PE_PRJ_LAMBERT_CONFORMAL_CONIC = 43020;
		public const int PE_PRJ_POLYCONIC = 43021;
		public const int PE_PRJ_QUARTIC_AUTHALIC = 43022;
		public const int PE_PRJ_LOXIMUTHAL = 43023;
		public const int PE_PRJ_BONNE = 43024;
		public const int PE_PRJ_HOTINE_TWO_POINT_NATORIGIN = 43025;
		public const int PE_PRJ_STEREOGRAPHIC = 43026;
		public const int PE_PRJ_EQUIDISTANT_CONIC = 43027;
		public const int PE_PRJ_CASSINI= 43028;
		public const int PE_PRJ_VAN_DER_GRINTEN_I = 43029;
		public const int PE_PRJ_ROBINSON = 43030;
		public const int PE_PRJ_TWO_POINT_EQUIDISTANT = 43031;
		public const int PE_PRJ_AZIMUTHAL_EQUIDISTANT = 43032;
		public const int PE_PRJ_LAMBERT_AZIMUTHAL_EQAREA = 43033;
		public const int PE_PRJ_CYLINDRICAL_EQAREA = 43034;
		public const int PE_PRJ_HOTINE_TWO_POINT_CENTER = 43035;
		public const int PE_PRJ_HOTINE_AZIMUTH_NATORIGIN = 43036;
		public const int PE_PRJ_HOTINE_AZIMUTH_CENTER = 43037;
		public const int PE_PRJ_DOUBLE_STEREOGRAPHIC = 43038;
		public const int PE_PRJ_KROVAK = 43039;
		public const int PE_PRJ_NEW_ZEALAND_MAP_GRID = 43040;
		public const int PE_PRJ_ORTHOGRAPHIC = 43041;
		public const int PE_PRJ_WINKEL_TRIPEL = 43042;
		public const int PE_PRJ_AITOFF = 43043;
		public const int PE_PRJ_HAMMER_AITOFF = 43044;
		public const int PE_PRJ_FLAT_POLAR_QUARTIC = 43045;
		public const int PE_PRJ_CRASTER_PARABOLIC = 43046;
		public const int PE_PRJ_GNOMONIC = 43047;
		public const int PE_PRJ_TIMES = 43048;
		public const int PE_PRJ_VERTICAL_NEAR_SIDE_PERSPECTIVE = 43049;
		public const int PE_PRJ_STEREOGRAPHIC_NORTH_POLE = 43050;
		public const int PE_PRJ_STEREOGRAPHIC_SOUTH_POLE = 43051;
		public const int PE_PRJ_FULLER = 43052;
		public const int PE_PRJ_RSO_NATORIGIN = 43053;
		public const int PE_PRJ_RSO_CENTER = 43054;
		public const int PE_PRJ_CUBE = 43055;
		public const int PE_PRJ_TRANSVERSE_MERCATOR_COMPLEX = 43056;
		public const int PE_PRJ_ROBINSON_AI = 43057;
		public const int PE_PRJ_LOCAL = 43058;
		public const int PE_PRJ_GOODE_HOMOLOSINE = 43059;
		public const int PE_PRJ_BERGHAUS_STAR = 43060;
		public const int PE_PRJ_EQUIDISTANT_CYLINDRICAL_ELLIPSOIDAL = 43061;
		public const int PE_PRJ_NEY = 43062;
		public const int PE_PRJ_LABORDE = 43063;
		public const int PE_PRJ_IGAC_PLANO_CARTESIANO = 43064;
		/// <summary>
		/// Each _AUXS constant equals its same-named base constant plus 100. For example,
		/// PE_PRJ_MERCATOR is 43004 and PE_PRJ_MERCATOR_AUXS is 43104, and PE_PRJ_GNOMONIC is 43047
		/// and PE_PRJ_GNOMONIC_AUXS is 43147. Only twelve base projections have such a variant, so
		/// values such as 43101 are unassigned.
		/// </summary>
		public const int PE_PRJ_EQUIDISTANT_CYLINDRICAL_AUXS = 43102;
		public const int PE_PRJ_MILLER_CYLINDRICAL_AUXS = 43103;
		public const int PE_PRJ_MERCATOR_AUXS = 43104;
		public const int PE_PRJ_MOLLWEIDE_AUXS = 43109;
		public const int PE_PRJ_ECKERT_VI_AUXS = 43110;
		public const int PE_PRJ_ECKERT_IV_AUXS = 43112;
		public const int PE_PRJ_STEREOGRAPHIC_AUXS = 43126;
		public const int PE_PRJ_VAN_DER_GRINTEN_I_AUXS = 43129;
		public const int PE_PRJ_AZIMUTHAL_EQUIDISTANT_AUXS = 43132;
		public const int PE_PRJ_LAMBERT_AZIMUTHAL_EQAREA_AUXS = 43133;
		public const int PE_PRJ_ORTHOGRAPHIC_AUXS = 43141;
		public const int PE_PRJ_GNOMONIC_AUXS = 43147;
	}//end eoc
} //ns
