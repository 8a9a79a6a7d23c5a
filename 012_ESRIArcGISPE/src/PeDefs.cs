using System;

namespace ESRI.ArcGIS.PE
{
/// <summary>
/// The PeDefs class contains miscellaneous definitions that pertain to all
/// aspects of the PE API.
/// </summary>
public class PeDefs
{
    /// <summary>
    /// The Projection Engine release version number
    /// </summary>
    /// <remarks>
    /// MAJOR.MINOR.RELEASE
    /// </remarks>
    public const String PE_VERSION_ESRI = "10.1.0";

    /// <summary>
    /// EPSG version number
    /// </summary>
    public const String PE_VERSION_EPSG = "7.8.4";

    /// <summary>
    /// Required Projection Engine major version number
    /// </summary>
    public const int PE_VERSION_MAJOR = 10;

    /// <summary>
    /// Required Projection Engine minor version number
    /// </summary>
    public const int PE_VERSION_MINOR = 1;

    /// <summary>
    /// Required Projection Engine release number
    /// </summary>
    public const int PE_VERSION_RELEASE = 0;

    /// <summary>
    /// Upper bound, in characters, for a whole definition string buffer; the field and conversion
    /// sizes below are all far smaller.
    /// </summary>
    public const int PE_BUFFER_MAX = 3072;
    public const int PE_NAME_MAX = 80;               // Size of name field
    public const int PE_AUTH_MAX = 16;               // Size of authority field
    /// <summary>
    /// Sized to hold the text form of a double with sign, digits and exponent; widening it later
    /// changes the size of every buffer built from it.
    /// </summary>
    public const int PE_NUMBUF_MAX = 32;             // Size of string buffer to convert a number to alpha
    // - was 16 up to ver 3.0.6.15

    public const int PE_GARS_MAX = 8;                // Size of string buffer to contain GARS (resolution < 5')
    /// <summary>
    /// As the note below says, these string sizes count one extra slot for a terminating null, so
    /// the longest usable text is one shorter.
    /// </summary>
    public const int PE_GEOREF_MAX = 24;             // Size of string buffer to convert GEOREF record into a string
    public const int PE_MGRS_MAX = 24;               // Size of string buffer to convert MGRS record into a string.
    // NOTE: string buffers are dimension as one larger than the actual maximum length
    // of the string in the case of including the NULL. Also, the number of target
    // records is less by one since it includes both start and end points.
    // See Usage Notes in respective header files for further info.

    public const int PE_USNG_MAX = 36;
    /// <summary>
    /// The three angle formats share one size so that PE_GENERIC_MAX, which must be at least the
    /// largest of them, stays 64.
    /// </summary>
    public const int PE_DD_MAX = 64;                 // Size of string buffer to convert value into DD string
    public const int PE_DMS_MAX = 64;                // Size of string buffer to convert value into DMS string

    public const int PE_DDM_MAX = 64;                // Size of string buffer to convert value into DDM string
    public const int PE_UTM_MAX = 24;                // Size of string buffer to convert a value into UTM string
    /// <summary>
    /// Must stay at least as large as PE_DD_MAX, PE_DMS_MAX, PE_DDM_MAX, PE_UTM_MAX and
    /// PE_GEOREF_MAX; raising any of those without raising this one breaks that rule.
    /// </summary>
    public const int PE_GENERIC_MAX = 64;            // Size of string buffer to convert name into
    //          DD, DMS, DDM, UTM, GEOREF
    //          GENERIC_MAX must be the largest of above
    public const int PE_PARM_MAX = 16;               // Maximum number of parameters that a projection can have

    /// <summary>
    /// Matches PE_PARM_MAX, so an array object and a parameter list hold the same number of
    /// entries.
    /// </summary>
    public const int PE_ARRAY_MAX = 16;              // Size of the array that can be treated as an object
    /// <summary>
    /// The message source and message buffers share one size, so text copied from one always fits
    /// in the other.
    /// </summary>
    public const int PE_MSGSRC_MAX = 256;            // Size of the string buffer that contains the message source
    // string. This is what the pgm displays when it crashes special and it
    // dumps the stack.
    public const int PE_MSGBUF_MAX = 256;            // Size of the string buffer that contains the error message

    /// <summary>
    /// "None" object type
    /// </summary>
    public const int PE_TYPE_NONE = 0x00000000;
    /// <summary>
    /// Geographic coordinate system object type
    /// </summary>
    public const int PE_TYPE_GEOGCS = 0x00000001;
    /// <summary>
    /// Projected coordinate system object type
    /// </summary>
    public const int PE_TYPE_PROJCS = 0x00000002;
    /// <summary>
    /// Coordinate system object type
    /// </summary>
    public const int PE_TYPE_COORDSYS = 0x00000003;
    /// <summary>
    /// Vertical coordinate system object type
    /// </summary>
    public const int PE_TYPE_VERTCS = 0x00000008;
    /// <summary>
    /// Geocentric XYZ coordinate system object type
    /// </summary>
    public const int PE_TYPE_GEOXYZCS = 0x00000004;
    /// <summary>
    /// Horizontal/Vertical coordinate system object type
    /// </summary>
    public const int PE_TYPE_HVCOORDSYS = 0x00000010;
    /// <summary>
    /// Geodetic datum object type
    /// </summary>
    public const int PE_TYPE_DATUM = 0x00000020;
    /// <summary>
    /// Vertical datum object type
    /// </summary>
    public const int PE_TYPE_VDATUM = 0x00000040;
    /// <summary>
    /// Horizontal/Vertical datum object type
    /// </summary>
    public const int PE_TYPE_HVDATUM = 0x00000060;
    /// <summary>
    /// Geographic transformation object type
    /// </summary>
    public const int PE_TYPE_GEOGTRAN = 0x00000080;
    /// <summary>
    /// This type bit sits above the datum and method bits, yet it is still inside PE_TYPE_ALL
    /// (0x071FFFFF).
    /// </summary>
    public const int PE_TYPE_VERTTRAN = 0x00080000;
    /// <summary>
    /// Linear unit object type
    /// </summary>
    public const int PE_TYPE_LINUNIT = 0x00000100;
    /// <summary>
    /// Angular unit object type
    /// </summary>
    public const int PE_TYPE_ANGUNIT = 0x00000200;
    /// <summary>
    /// Any unit object type
    /// </summary>
    public const int PE_TYPE_UNIT = 0x00000300;
    /// <summary>
    /// Area unit object type
    /// </summary>
    public const int PE_TYPE_AREAUNIT = 0x04000000;
    /// <summary>
    /// Prime Meridian object type
    /// </summary>
    public const int PE_TYPE_PRIMEM = 0x00000400;
    /// <summary>
    /// Ellipsoid object type
    /// </summary>
    public const int PE_TYPE_SPHEROID = 0x00000800;
    /// <summary>
    /// Conformal mapping method object type
    /// </summary>
    public const int PE_TYPE_METHOD = 0x00001000;
    /// <summary>
    /// Horizontal datum method object type
    /// </summary>
    public const int PE_TYPE_HTMETHOD = 0x00002000;
    /// <summary>
    /// Vertical datum method object type
    /// </summary>
    public const int PE_TYPE_VTMETHOD = 0x00100000;
    /// <summary>
    /// Projection object type
    /// </summary>
    public const int PE_TYPE_PROJECTION = 0x00004000;
    /// <summary>
    /// Generic parameter object type
    /// </summary>
    public const int PE_TYPE_PARAMETER = 0x00008000;
    /// <summary>
    /// Authority object type
    /// </summary>
    public const int PE_TYPE_AUTHORITY = 0x00010000;
    /// <summary>
    /// Adjusted horizontal coordinate system object type
    /// </summary>
    public const int PE_TYPE_ADJHCS = 0x00020000;
    /// <summary>
    /// Array object type
    /// </summary>
    public const int PE_TYPE_ARRAY = 0x00040000;
    /// <summary>
    /// Metadata object type
    /// </summary>
    public const int PE_TYPE_METADATA = 0x01000000;
    /// <summary>
    /// Definition string (def) object type
    /// </summary>
    public const int PE_TYPE_DEFSTRING = 0x02000000;
    /// <summary>
    /// Areainfo object type
    /// </summary>
    public const int PE_TYPE_AREAINFO = 0x00200000;
    /// <summary>
    /// Description object type
    /// </summary>
    public const int PE_TYPE_DESCRIPTION = 0x00400000;
    /// <summary>
    /// Display name object type
    /// </summary>
    public const int PE_TYPE_DISPNAME = 0x00800000;
    /// <summary>
    /// Any valid PE type (but not PE_TYPE_NONE)
    /// </summary>
    public const int PE_TYPE_ALL = 0x071FFFFF;

    /// <summary>
    /// GeogCS name keyword
    /// </summary>
    public const String PE_NAME_GEOGCS = "geogcs";
    /// <summary>
    /// ProjCS name keyword
    /// </summary>
    public const String PE_NAME_PROJCS = "projcs";
    /// <summary>
    /// CoordSys name keyword
    /// </summary>
    public const String PE_NAME_COORDSYS = "coordsys";
    /// <summary>
    /// VertCS name keyword
    /// </summary>
    public const String PE_NAME_VERTCS = "vertcs";
    /// <summary>
    /// GeoXYZCS name keyword
    /// </summary>
    public const String PE_NAME_GEOXYZCS = "geoxyzcs";
    /// <summary>
    /// HvCoordSys name keyword
    /// </summary>
    public const String PE_NAME_HVCOORDSYS = "hvcoordsys";
    /// <summary>
    /// Datum name keyword
    /// </summary>
    public const String PE_NAME_DATUM = "datum";
    /// <summary>
    /// VDatum name keyword
    /// </summary>
    public const String PE_NAME_VDATUM = "vdatum";
    /// <summary>
    /// HvDatum name keyword
    /// </summary>
    public const String PE_NAME_HVDATUM = "hvdatum";
    /// <summary>
    /// GeogTran name keyword
    /// </summary>
    public const String PE_NAME_GEOGTRAN = "geogtran";
    /// <summary>
    /// VertTran name keyword
    /// </summary>
    public const String PE_NAME_VERTTRAN = "verttran";

    /// <summary>
    /// LinUnit name keyword
    /// </summary>
    public const String PE_NAME_LINUNIT = "linunit";
    /// <summary>
    /// AngUnit name keyword
    /// </summary>
    public const String PE_NAME_ANGUNIT = "angunit";
    /// <summary>
    /// Unit name keyword
    /// </summary>
    public const String PE_NAME_UNIT = "unit";
    /// <summary>
    /// AreaUnit name keyword
    /// </summary>
    public const String PE_NAME_AREAUNIT = "areaunit";
    /// <summary>
    /// PrimeM name keyword
    /// </summary>
    public const String PE_NAME_PRIMEM = "primem";
    /// <summary>
    /// Spheroid name keyword
    /// </summary>
    public const String PE_NAME_SPHEROID = "spheroid";
    /// <summary>
    /// Method name keyword
    /// </summary>
    public const String PE_NAME_METHOD = "method";
    /// <summary>
    /// HtMethod name keyword
    /// </summary>
    public const String PE_NAME_HTMETHOD = "htmethod";
    /// <summary>
    /// VtMethod name keyword
    /// </summary>
    public const String PE_NAME_VTMETHOD = "vtmethod";
    /// <summary>
    /// Projection name keyword
    /// </summary>
    public const String PE_NAME_PROJECTION = "projection";
    /// <summary>
    /// Parameter name keyword
    /// </summary>
    public const String PE_NAME_PARAMETER = "parameter";
    /// <summary>
    /// Authority name keyword
    /// </summary>
    public const String PE_NAME_AUTHORITY = "authority";
    /// <summary>
    /// Keywords are lower case; the writer calls ToUpper on them, so "vertcs" is written out as
    /// "VERTCS".
    /// </summary>
    public const String PE_NAME_ADJHCS = "adjhcs";
    /// <summary>
    /// Array name keyword
    /// </summary>
    public const String PE_NAME_ARRAY = "array";
    /// <summary>
    /// Metadata name keyword
    /// </summary>
    public const String PE_NAME_METADATA = "metadata";
    /// <summary>
    /// Areainfo name keyword
    /// </summary>
    public const String PE_NAME_AREAINFO = "areainfo";
    /// <summary>
    /// Definition string (def) name keyword
    /// </summary>
    public const String PE_NAME_DEFSTRING = "defstring";

    /// <summary>
    /// GeogCS abbreviation
    /// </summary>
    public const String PE_ABBR_GEOGCS = "gcs";
    /// <summary>
    /// ProjCS abbreviation
    /// </summary>
    public const String PE_ABBR_PROJCS = "pcs";
    /// <summary>
    /// CoordSys abbreviation
    /// </summary>
    public const String PE_ABBR_COORDSYS = "crs";
    /// <summary>
    /// VertCS abbreviation
    /// </summary>
    public const String PE_ABBR_VERTCS = "vcs";
    /// <summary>
    /// GeoXYZCS abbreviation
    /// </summary>
    public const String PE_ABBR_GEOXYZCS = "xyz";
    /// <summary>
    /// HvcoordSysCS abbreviation
    /// </summary>
    public const String PE_ABBR_HVCOORDSYS = "hvc";
    /// <summary>
    /// Datum abbreviation
    /// </summary>
    public const String PE_ABBR_DATUM = "dat";
    /// <summary>
    /// VDatum abbreviation
    /// </summary>
    public const String PE_ABBR_VDATUM = "vdt";
    /// <summary>
    /// HvDatum abbreviation
    /// </summary>
    public const String PE_ABBR_HVDATUM = "hvd";
    /// <summary>
    /// GeogTran abbreviation
    /// </summary>
    public const String PE_ABBR_GEOGTRAN = "gtf";
    /// <summary>
    /// VertTran abbreviation
    /// </summary>
    public const String PE_ABBR_VERTTRAN = "vtf";

    /// <summary>
    /// LinUnit abbreviation
    /// </summary>
    public const String PE_ABBR_LINUNIT = "lin";
    /// <summary>
    /// AngUnit abbreviation
    /// </summary>
    public const String PE_ABBR_ANGUNIT = "ang";
    /// <summary>
    /// Unit abbreviation
    /// </summary>
    public const String PE_ABBR_UNIT = "uni";
    /// <summary>
    /// AreaUnit abbreviation
    /// </summary>
    public const String PE_ABBR_AREAUNIT = "are";
    /// <summary>
    /// PrimeM abbreviation
    /// </summary>
    public const String PE_ABBR_PRIMEM = "pri";
    /// <summary>
    /// Spheroid abbreviation
    /// </summary>
    public const String PE_ABBR_SPHEROID = "sph";
    /// <summary>
    /// Method abbreviation
    /// </summary>
    public const String PE_ABBR_METHOD = "mth";
    /// <summary>
    /// HtMethod abbreviation
    /// </summary>
    public const String PE_ABBR_HTMETHOD = "htm";
    /// <summary>
    /// VtMethod abbreviation
    /// </summary>
    public const String PE_ABBR_VTMETHOD = "vtm";
    /// <summary>
    /// Projection abbreviation
    /// </summary>
    public const String PE_ABBR_PROJECTION = "prj";
    /// <summary>
    /// Parameter abbreviation
    /// </summary>
    public const String PE_ABBR_PARAMETER = "par";
    /// <summary>
    /// Authority abbreviation
    /// </summary>
    public const String PE_ABBR_AUTHORITY = "ath";
    /// <summary>
    /// Every abbreviation is three letters, so a fixed-width field can hold any of them.
    /// </summary>
    public const String PE_ABBR_ADJHCS = "adj";
    /// <summary>
    /// Array abbreviation
    /// </summary>
    public const String PE_ABBR_ARRAY = "arr";
    /// <summary>
    /// Metadata abbreviation
    /// </summary>
    public const String PE_ABBR_METADATA = "mda";
    /// <summary>
    /// Areainfo abbreviation
    /// </summary>
    public const String PE_ABBR_AREAINFO = "inf";
    /// <summary>
    /// Definition string (def) abbreviation
    /// </summary>
    public const String PE_ABBR_DEFSTRING = "def";

    // ------------------------------------------------------------------------
    // Definitions that control string parsing and generation.
    // (Not allowed simultaneously: PE_STR_OPTS_NONE and any other)
    // (Not allowed simultaneously: PE_STR_AUTH_NONE and PE_STR_AUTH_TOP and PE_STR_AUTH_ALL)
    // (Not allowed simultaneously: PE_STR_NAME_NONE and PE_STR_NAME_TOP and PE_STR_NAME_ALL)
    // (Not allowed simultaneously: PE_STR_EXP_NONE and PE_STR_EXP_SPACE and PE_STR_EXP_TAB)
    // (Not allowed simultaneously: PE_STR_FMT_WKT and PE_STR_FMT_XML)

    public const int PE_STR_OPTS_NONE = 0x00000000;               // Absence of other flags (and only an optional empty string to parse)

    /// <summary>
    /// Each group of modes below shares one mask, so values in the same group are exclusive and
    /// must be compared after masking, not tested bit by bit. NONE is 0 in every group, so it is
    /// only seen as the absence of the other values.
    /// </summary>
    public const int PE_STR_AUTH_NONE = 0x00000000;          // Do not parse/generate an authority, for objects that have one, at the top level
    public const int PE_STR_AUTH_TOP = 0x00000001;               // Parse/generate authority at the top-level level only (default)
    public const int PE_STR_AUTH_ALL = 0x00000002;           // Parse/generate autority at all levels
    /// <summary>
    /// 0x3 covers both NONE/TOP/ALL bits; test with (opts &amp; PE_STR_AUTH_MODES) ==
    /// PE_STR_AUTH_TOP rather than with a plain bit test.
    /// </summary>
    public const int PE_STR_AUTH_MODES = 0x00000003;             // Mask for above three flags
    /// <summary>
    /// Lies outside the modes mask, so it can be combined with any authority mode.
    /// </summary>
    public const int PE_STR_AUTH_VERSION = 0x00000004;           // Include PE version in authority if generating an authority

    /// <summary>
    /// The name modes use bits 4 and 5, so they never overlap the authority bits 0 to 2.
    /// </summary>
    public const int PE_STR_NAME_NONE = 0x00000000;          // Do not parse/generate a name
    public const int PE_STR_NAME_TOP = 0x00000010;               // Parse/generate a name for the first object at the top level (default)
    public const int PE_STR_NAME_ALL = 0x00000020;           // Parse/generate names for all objects that have a name field and for all the parameters that they have
    /// <summary>
    /// 0x30 is TOP (0x10) ORed with ALL (0x20).
    /// </summary>
    public const int PE_STR_NAME_MODES = 0x00000030;             // Mask for above three flags
    public const int PE_STR_NAME_DISPLAY = 0x00000040;           // Use display name in def string if it exists. Currently this applies to parameters only.
    public const int PE_STR_NAME_CANON = 0x00000080;         // If in the future we add this to displayName, the use it to generate objects. For now, use canon name.

    /// <summary>
    /// The expand modes use bits 8 and 9; the format modes use bits 12 and 13, so each group has
    /// its own nibble.
    /// </summary>
    public const int PE_STR_EXP_NONE = 0x00000000;           // Expand nothing (default)
    public const int PE_STR_EXP_SPACE = 0x00000100;              // Expand ", " (comma followed by space) to "," (just a comma)
    public const int PE_STR_EXP_TAB = 0x00000200;                // Expand ",\t" (comma followed by a tab character) to ","
    /// <summary>
    /// 0x300 is SPACE (0x100) ORed with TOP (0x200).
    /// </summary>
    public const int PE_STR_EXP_MODES = 0x00000300;              // Mask for above three flags

    public const int PE_STR_FMT_WKT = 0x00001000;                // Use WKT format on parsing and generation
    public const int PE_STR_FMT_XML = 0x00002000;                // Use XML format on parsing and generation
    /// <summary>
    /// WKT and XML each have their own bit, and this mask covers both, so setting both at once is
    /// caught with one compare.
    /// </summary>
    public const int PE_STR_FMT_MODES = 0x00003000;              // Mask for above flags

    // In-memory representation of authority objects
    public const String PE_AUTHORITY_ESRI = "ESRI";
    /// <summary>
    /// Authority names are kept in upper case; "*" is a wildcard that matches any authority.
    /// </summary>
    public const String PE_AUTHORITY_EPSG = "EPSG";
    public const String PE_AUTHORITY_USER = "CUSTOM";
    public const String PE_AUTHORITY_ANY = "*";

    /// <summary>
    /// The low four bits (NEW, STRING, CODE, USER) form PE_STATUS_REGULAR = 0x0F. DISCONTINUED,
    /// DEAD and DONOTUSE form PE_STATUS_SPECIAL = 0x70.
    /// </summary>
    public const int PE_STATUS_NONE = 0x00000000;
    public const int PE_STATUS_NEW = 0x00000001;
    public const int PE_STATUS_STRING = 0x00000002;
    public const int PE_STATUS_CODE = 0x00000004;
    public const int PE_STATUS_USER = 0x00000008;
    public const int PE_STATUS_REGULAR = 0x0000000F;
    public const int PE_STATUS_CODECHANGE = 0x00000010;
    public const int PE_STATUS_DISCONTINUED = 0x00000020;
    public const int PE_STATUS_DEAD = 0x00000040;
    public const int PE_STATUS_DONOTUSE = 0x00000080;
    /// <summary>
    /// 0x70 is 0x10+0x20+0x40 less CODECHANGE? No: 0x20|0x40 = 0x60, plus 0x10 gives 0x70, so
    /// CODECHANGE is part of SPECIAL while DONOTUSE (0x80) is not.
    /// </summary>
    public const int PE_STATUS_SPECIAL = 0x00000070;
    /// <summary>
    /// STATE = REGULAR|SPECIAL = 0x0F|0x70; ALL also adds DONOTUSE, which gives 0xFF.
    /// </summary>
    public const int PE_STATUS_STATE = 0x0000007F;
    public const int PE_STATUS_ALL = 0x000000FF;

    // horizon modes
    public const int PE_HORIZON_RECT = 0;
    /// <summary>
    /// Shape modes and boundary modes reuse the values 0 and 1, so they must be passed in separate
    /// arguments and never ORed together.
    /// </summary>
    public const int PE_HORIZON_POLY = 1;
    public const int PE_HORIZON_LINE = 2;
    public const int PE_HORIZON_POINT = 3;
    public const int PE_HORIZON_EXCLUSIVE = 0;               // intersections without boundary are OK
    public const int PE_HORIZON_INCLUSIVE = 1;               // intersections with boundary are OK
    /// <summary>
    /// Tolerance for deciding whether a point lies on a horizon boundary.
    /// </summary>
    public const double PE_HORIZON_DELTA = 0.00000020;       // fabric precision

    //
    // Define applicator return values
    //
    public const int PE_POINT_OUTSIDE = 0;
    /// <summary>
    /// ON_EDGE_VERTEX (3) is ON_EDGE (1) plus bit 2, so a test with &amp; 1 is true for both kinds
    /// of edge hit.
    /// </summary>
    public const int PE_POINT_ON_EDGE = 1;
    public const int PE_POINT_ON_EDGE_VERTEX = 3;
    public const int PE_POINT_INSIDE = 4;

    // comparison values when polygon is bigger/smaller then the ref. extent
    public const int PE_EXTENT_INTERSECT_NONE = 0;
    /// <summary>
    /// PARTIAL2 is smaller in value than PARTIAL1; code that ranks results by number must keep this
    /// order.
    /// </summary>
    public const int PE_EXTENT_INTERSECT_UNKNOWN = 1;
    public const int PE_EXTENT_INTERSECT_PARTIAL2 = 2;
    public const int PE_EXTENT_INTERSECT_PARTIAL1 = 3;
    public const int PE_EXTENT_INTERSECT_FULL = 4;

    // Special return values from PElimitPoint()
    //
    public const int PE_CONSTANTS_BADEXTENT = -2;
    /// <summary>
    /// Negative values are failures, 0 is the plain "not loaded" state, and positive values are
    /// results, so a caller can test the sign first.
    /// </summary>
    public const int PE_CONSTANTS_CANTLOAD = -1;
    public const int PE_CONSTANTS_NOTLOADED = 0;
    public const int PE_CONSTANTS_LOADED = 1;
    public const int PE_CONSTANTS_NOTUSED = 2;

    /// <summary>
    /// Spheroid parameter index for semi-major radius
    /// </summary>
    public const int PE_SPH_A = 0;

    /// <summary>
    /// Spheroid parameter index for eccentricity-squared
    /// </summary>
    public const int PE_SPH_E2 = 1;

    /// <summary>
    /// Coordinate index for Easting
    /// </summary>
    public const int PE_COORD_LAM = 0;

    /// <summary>
    /// Coordinate index for Longitude
    /// </summary>
    public const int PE_COORD_LON = 0;

    /// <summary>
    /// Coordinate index for Northing
    /// </summary>
    public const int PE_COORD_PHI = 1;

    /// <summary>
    /// Coordinate index for Latitude
    /// </summary>
    public const int PE_COORD_LAT = 1;

    /// <summary>
    /// Coordinate index for X
    /// </summary>
    public const int PE_COORD_X = 0;

    /// <summary>
    /// Coordinate index for Y
    /// </summary>
    public const int PE_COORD_Y = 1;

    /// <summary>
    /// Projection parameter index for X0 (False Easting)
    /// </summary>
    public const int PE_PARM_X0 = 0;

    /// <summary>
    /// Projection parameter index for Y0 (False Northing)
    /// </summary>
    public const int PE_PARM_Y0 = 1;

    /// <summary>
    /// Projection parameter index for longitude of the central meridian
    /// </summary>
    public const int PE_PARM_LAM0 = 2;

    /// <summary>
    /// Projection parameter index for longitude of the central meridian
    /// </summary>
    public const int PE_PARM_LON0 = 2;

    /// <summary>
    /// Projection parameter index for longitude of a standard meridian
    /// </summary>
    public const int PE_PARM_LAM1 = 8;

    /// <summary>
    /// Projection parameter index for longitude of a standard meridian
    /// </summary>
    public const int PE_PARM_LON1 = 8;

    /// <summary>
    /// Projection parameter index for longitude of a standard meridian
    /// </summary>
    public const int PE_PARM_LAM2 = 9;

    /// <summary>
    /// Projection parameter index for longitude of a standard meridian
    /// </summary>
    public const int PE_PARM_LON2 = 9;

    /// <summary>
    /// Projection parameter index for longitude of a central point
    /// </summary>
    public const int PE_PARM_LAMC = 10;

    /// <summary>
    /// Projection parameter index for longitude of a central point
    /// </summary>
    public const int PE_PARM_LONC = 10;

    /// <summary>
    /// Projection parameter index for latitude of the central parallel (LAted OF ORigin)
    /// </summary>
    public const int PE_PARM_PHI0 = 6;

    /// <summary>
    /// Projection parameter index for latitude of the central parallel (LAted OF ORigin)
    /// </summary>
    public const int PE_PARM_LAT0 = 6;

    /// <summary>
    /// Projection parameter index for latitude of a standard parallel
    /// </summary>
    public const int PE_PARM_PHI1 = 3;

    /// <summary>
    /// Projection parameter index for latitude of a standard parallel
    /// </summary>
    public const int PE_PARM_LAT1 = 3;

    /// <summary>
    /// Projection parameter index for latitude of a standard parallel
    /// </summary>
    public const int PE_PARM_PHI2 = 4;

    /// <summary>
    /// Projection parameter index for latitude of a standard parallel
    /// </summary>
    public const int PE_PARM_LAT2 = 4;

    /// <summary>
    /// Projection parameter index for latitude of a central point
    /// </summary>
    public const int PE_PARM_PHIC = 11;

    /// <summary>
    /// Projection parameter index for latitude of a central point
    /// </summary>
    public const int PE_PARM_LATC = 11;

    /// <summary>
    /// Projection parameter index for scale factor
    /// </summary>
    public const int PE_PARM_K0 = 5;

    /// <summary>
    /// Projection parameter index for azimuth
    /// </summary>
    public const int PE_PARM_ALPHA = 7;

    /// <summary>
    /// Projection parameter index for height above reduction point (NZ)
    /// </summary>
    public const int PE_PARM_HEIGHT = 15;

    /// <summary>
    /// Projection parameter index for some auxiliary constant
    /// </summary>
    public const int PE_PARM_XS = 12;

    /// <summary>
    /// Projection parameter index for some other auxiliary constant
    /// </summary>
    public const int PE_PARM_YS = 13;

    /// <summary>
    /// Projection parameter index for some more auxiliary constants
    /// </summary>
    public const int PE_PARM_XYR = 14;

    /// <summary>
    /// Projection parameter index for when they are combined for this projection
    /// </summary>
    public const int PE_PARM_AUXS = 12;

    /// <summary>
    /// Projection parameter index for mod/ted stereographic option
    /// </summary>
    public const int PE_PARM_OPTION = 15;

    /// <summary>
    /// Geographic transformation parameter index for dispalcement in X
    /// </summary>
    public const int PE_PARM_DX = 0;

    /// <summary>
    /// Geographic transformation parameter index for dispalcement in Y
    /// </summary>
    public const int PE_PARM_DY = 1;

    /// <summary>
    /// Geographic transformation parameter index for dispalcement in Z
    /// </summary>
    public const int PE_PARM_DZ = 2;

    /// <summary>
    /// Geographic transformation parameter index for rotation about X axis
    /// </summary>
    public const int PE_PARM_RX = 3;

    /// <summary>
    /// Geographic transformation parameter index for rotation about Y axis
    /// </summary>
    public const int PE_PARM_RY = 4;

    /// <summary>
    /// Geographic transformation parameter index for rotation about Z axis
    /// </summary>
    public const int PE_PARM_RZ = 5;

    /// <summary>
    /// Geographic transformation parameter index for scale change
    /// </summary>
    public const int PE_PARM_DS = 6;

    /// <summary>
    /// Geographic transformation parameter index for component of line connecting conjugate pts
    /// </summary>
    public const int PE_PARM_XCR = 7;

    /// <summary>
    /// Geographic transformation parameter index for component of line connecting conjugate pts
    /// </summary>
    public const int PE_PARM_YCR = 8;

    /// <summary>
    /// Geographic transformation parameter index for component of line connecting conjugate pts
    /// </summary>
    public const int PE_PARM_ZCR = 9;

    /// <summary>
    /// Geographic transformation parameter index for scale factor of longitude transformation
    /// </summary>
    public const int PE_PARM_DLON = 10;

    /// <summary>
    /// Geographic transformation parameter index for scale factor of latitude transformation
    /// </summary>
    public const int PE_PARM_DLAT = 11;

    /// <summary>
    /// Jacobian parameter index for projection delta
    /// </summary>
    public const int PE_PARM_ND = 15;

    /// <summary>
    /// Vertical transformation parameter index for vertical offset (meters)
    /// </summary>
    public const int PE_PARM_VO = 0;

    /// <summary>
    /// Vertical transformation parameter index for lambda-e center of vertical subgrid
    /// </summary>
    public const int PE_PARM_LAME = 2;

    /// <summary>
    /// Vertical transformation parameter index for phi-e center of vertical subgrid
    /// </summary>
    public const int PE_PARM_PHIE = 6;

    /// <summary>
    /// Vertical transformation parameter index for interpolation method
    /// </summary>
    public const int PE_PARM_INTERP = 12;

    /// <summary>
    /// Vertical transformation parameter index for interpolation method
    /// </summary>
    public const int PE_PARM_INCN = 13;

    /// <summary>
    /// Vertical transformation parameter index for interpolation method
    /// </summary>
    public const int PE_PARM_INCE = 14;

    /// <summary>
    /// Interpolation codes start at 2; 0 and 1 are not valid methods in this list.
    /// </summary>
    public const int PE_VTM_INTERP_BILINEAR = 2;             // bilinear interpolation
    public const int PE_VTM_INTERP_BIQUADRATIC = 3;          // biquadratic interpolation
    public const int PE_VTM_INTERP_BICUBIC = 4;          // bicubic interpolation

    // Vertical parameter index
    //
    /// <summary>
    /// Geographic vertical parameter index for height
    /// </summary>
    public const int PE_PARM_Z0 = 0;

    // HvDatum parameter index
    //
    /// <summary>
    /// Projection parameter index for direction from datumed coordinates to horizontal cs coordinates
    /// </summary>
    public const int PE_PARM_DIR = 1;

    // Index into aux[] array in Spheroid. This section is included here to encapsulate all knowledge of
    // possible option flags for the spheroid's aux parameter.
    //
    public const int PE_AUXS_USE_SEMI_MAJOR_RADIUS_N = 0;
    /// <summary>
    /// These are slot numbers in the spheroid aux array, not bit flags, so they must not be ORed
    /// together.
    /// </summary>
    public const int PE_AUXS_USE_SEMI_MINOR_RADIUS_N = 1;
    public const int PE_AUXS_USE_AUTHALIC_RADIUS_ONLY_N = 2;
    public const int PE_AUXS_USE_AUTHALIC_SPHERE_N = 3;

    // ------------------------------------------------------------
    // Valid linetype constants to be passed to PEareaF()
    // Because most user sample programs compiled with ArcObjects
    // are prep'ed to print values of type esriGeodeticType as integers,
    // I can't extend that enum. I must just add the following.
    // ------------------------------------------------------------

    public const int PE_LINETYPE_GEODESIC = 0;
    /// <summary>
    /// Passed as plain ints instead of an enum, so a value out of the range 0 to 3 is not caught
    /// when the program is built.
    /// </summary>
    public const int PE_LINETYPE_LOXODROME = 1;
    public const int PE_LINETYPE_GREAT_ELLIPTIC = 2;
    public const int PE_LINETYPE_NORMAL_SECTION = 3;

    /// <summary>
    /// Machine epsilon
    /// </summary>
    public const double PE_EPS = 3.552713678800501E-015;

    /// <summary>
    /// Machine epsilon (52 bits)
    /// </summary>
    public const double PE_EPS52 = 2.220446049250313E-16;

    /// <summary>
    /// Machine epsilon (53 bits)
    /// </summary>
    public const double PE_EPS53 = 1.1102230246251565E-16;

    /// <summary>
    /// PI (3.1415926535897931...)
    /// </summary>
    public const double PE_PI = 3.1415926535897931;

    /// <summary>
    /// PI over 2
    /// </summary>
    public const double PE_PI2 = 1.5707963267948966;

    /// <summary>
    /// PI over 3
    /// </summary>
    public const double PE_PI3 = 1.0471975511965979;

    /// <summary>
    /// PI over 4
    /// </summary>
    public const double PE_PI4 = 0.78539816339744828;

    /// <summary>
    /// PI over 36
    /// </summary>
    public const double PE_PI36 = 0.08726646259971647;

    /// <summary>
    /// PI times 2
    /// </summary>
    public const double PE_2PI = 6.2831853071795862;

    /// <summary>
    /// PI times 2 over 3
    /// </summary>
    public const double PE_2PI3 = 2.0943951023931957;

    /// <summary>
    /// PI over 180
    /// </summary>
    public const double PE_PI180 = 0.017453292519943295;

    /// <summary>
    /// 180 over PI
    /// </summary>
    public const double PE_180PI = 57.295779513082323;

    /// <summary>
    /// Square root of 2
    /// </summary>
    public const double PE_SQRT2 = 1.4142135623730951;

    /// <summary>
    /// Square root of 3
    /// </summary>
    public const double PE_SQRT3 = 1.7320508075688772;

    /// <summary>
    /// Arc sec to radians conversion factor
    /// </summary>
    public const double PE_ARCSEC_TO_RAD = 4.84813681109536E-06;

    /// <summary>
    /// Parts per million to one conversion factor
    /// </summary>
    public const double PE_PPM_TO_ONE = 1.0E-06;

    /// <summary>
    /// WGS84 ellipsoid semi-major axis
    /// </summary>
    public const double PE_WGS84_A = 6378137.0;

    /// <summary>
    /// WGS84 ellipsoid eccenticity-squared
    /// </summary>
    public const double PE_WGS84_E2 = 0.0066943799901413165;


    // values for indicating direction of 7 parameter trasformation
    //
    public const int PE_TRANSFORM_1_TO_2 = 0;
    /// <summary>
    /// Both pairs of direction values use 0 and 1, so a direction value does not show which pair it
    /// came from.
    /// </summary>
    public const int PE_TRANSFORM_2_TO_1 = 1;

    public const int PE_TRANSFORM_P_TO_G = 0;
    public const int PE_TRANSFORM_G_TO_P = 1;

    // value indicating there is no accuracy info.
    //
    public const double PE_ACCURACY_NONE = 999.0;

    /// <summary>
    /// Replicate none
    /// </summary>
    public const int PE_HORIZON_REPLICATE_NONE = 0;
    /// <summary>
    /// Replicate right
    /// </summary>
    public const int PE_HORIZON_REPLICATE_RIGHT = 1;
    /// <summary>
    /// Replicate left
    /// </summary>
    public const int PE_HORIZON_REPLICATE_LEFT = 2;
    /// <summary>
    /// Replicate both left and right
    /// </summary>
    public const int PE_HORIZON_REPLICATE_BOTH = 3;

    /// <summary>
    /// Tolerance for equality tests on linear values in meters; PE_RADIAN_DELTA is the tolerance
    /// for angles in radians.
    /// </summary>
    public const double PE_METER_DELTA = 1e-006;
    public const double PE_RADIAN_DELTA = 2e-013;

}
}
