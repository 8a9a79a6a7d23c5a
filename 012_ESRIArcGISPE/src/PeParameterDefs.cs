/*
 * Defines public integer codes for projection and geographic transformation parameters, the same
 * numbers the horizon and method files pass to PeParmList.getParameter. Codes fall in blocks:
 * general values from 100001, longitudes from 100010, latitudes and parallels from 100020, options
 * and scales from 100035, datum transformation terms from 100040, and vertical and interpolation
 * terms from 100060. Numbering skips between blocks, so no code can be derived from another by
 * offset.
 */
namespace ESRI.ArcGIS.PE 
{
	public class PeParameterDefs
	{
		public const int PE_PAR_FALSE_EASTING = 100001;
		public const int PE_PAR_FALSE_NORTHING = 100002;
		public const int PE_PAR_SCALE_FACTOR = 100003;
		public const int PE_PAR_AZIMUTH = 100004;
		public const int PE_PAR_HEIGHT = 100005;
		public const int PE_PAR_VERTICAL_SHIFT = 100006;
		public const int PE_PAR_DIRECTION = 100007;
		public const int PE_PAR_CENTRAL_MERIDIAN = 100010;
		public const int PE_PAR_LONGITUDE_OF_ORIGIN = 100011;
		public const int PE_PAR_LONGITUDE_OF_CENTER = 100012;
		public const int PE_PAR_LONGITUDE_OF_1ST = 100013;
		public const int PE_PAR_LONGITUDE_OF_2ND = 100014;
		public const int PE_PAR_CENTRAL_PARALLEL = 100020;
		public const int PE_PAR_LATITUDE_OF_ORIGIN = 100021;
		public const int PE_PAR_LATITUDE_OF_CENTER = 100022;
		public const int PE_PAR_LATITUDE_OF_1ST = 100023;
		public const int PE_PAR_LATITUDE_OF_2ND = 100024;
		/// <summary>
		/// Equidistant Cylindrical defaults put this code in parms[3], and its horizonPCS scales x
		/// by a·cos(parm[3]).
		/// </summary>
		public const int PE_PAR_STANDARD_PARALLEL_1 = 100025;
		public const int PE_PAR_STANDARD_PARALLEL_2 = 100026;
		public const int PE_PAR_PSEUDO_STANDARD_PARALLEL_1 = 100027;
		public const int PE_PAR_AUXILIARY_SPHERE_TYPE = 100035;
		public const int PE_PAR_OPTION = 100036;
		public const int PE_PAR_X_SCALE = 100037;
		public const int PE_PAR_Y_SCALE = 100038;
		public const int PE_PAR_XY_PLANE_ROTATION = 100039;
		public const int PE_PAR_X_AXIS_TRANSLATION = 100040;
		public const int PE_PAR_Y_AXIS_TRANSLATION = 100041;
		public const int PE_PAR_Z_AXIS_TRANSLATION = 100042;
		public const int PE_PAR_X_AXIS_ROTATION = 100043;
		public const int PE_PAR_Y_AXIS_ROTATION = 100044;
		public const int PE_PAR_Z_AXIS_ROTATION = 100045;
		public const int PE_PAR_SCALE_DIFFERENCE = 100046;
		public const int PE_PAR_NAME_DATASET = 100047;
		public const int PE_PAR_X_COORD_OF_ROTATION_ORIGIN = 100048;
		public const int PE_PAR_Y_COORD_OF_ROTATION_ORIGIN = 100049;
		public const int PE_PAR_Z_COORD_OF_ROTATION_ORIGIN = 100050;
		public const int PE_PAR_LONGITUDE_OFFSET = 100051;
		public const int PE_PAR_LATITUDE_OFFSET = 100052;
		public const int PE_PAR_VERTICAL_OFFSET = 100060;
		public const int PE_PAR_LATITUDE_OF_EVALUATION = 100061;
		public const int PE_PAR_LONGITUDE_OF_EVALUATION = 100062;
		public const int PE_PAR_INCLINATION_NORTH = 100063;
		public const int PE_PAR_INCLINATION_EAST = 100064;
		public const int PE_PAR_INTERPOLATION_TYPE = 100065;
	}
}
