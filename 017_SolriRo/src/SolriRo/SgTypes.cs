/*
 * Declares two callback delegate signatures, the numeric codes for binary shape types, and the
 * SGErr result codes.
 */
namespace SolriRo
{
    /// <summary>
    /// The callee receives opaque user data and a point array, and the count is passed separately
    /// from the array.
    /// </summary>
    internal delegate void UserCallback(object userData, SgIntPoint[] points, int count);
    /// <summary>
    /// The line is passed by reference, so the callee can read or change the caller's copy; the
    /// delegate returns an int.
    /// </summary>
    internal delegate int usertestDelegate(ref SE_COMPLINE line);
    /// <summary>
    /// Values are explicit and not contiguous, and the general codes are declared out of numeric
    /// order (52 before 50 and 51). Neither declaration order nor a simple range check picks out
    /// valid members, and an int cast to this enum can hold an unnamed value.
    /// </summary>
    public enum SgESRIBinaryShapeType
    {
        eSgBinaryNil = 0,
        eSgBinaryPoint = 1,
        eSgBinaryPolyline = 3,
        eSgBinaryPolygon = 5,
        eSgBinaryMultiPoint = 8,
        eSgBinaryPointZ = 9,
        eSgBinaryPolylineZ = 10,
        eSgBinaryPointZM = 11,
        eSgBinaryPolylineZM = 13,
        eSgBinaryPolygonZM = 15,
        eSgBinaryMultiPointZM = 18,
        eSgBinaryPolygonZ = 19,
        eSgBinaryMultiPointZ = 20,
        eSgBinaryPointM = 21,
        eSgBinaryPolylineM = 23,
        eSgBinaryPolygonM = 25,
        eSgBinaryMultiPointM = 28,
        eSgBinaryMultiPatch = 31,
        eSgBinaryMultiPatchM = 32,
        eSgBinaryGeneralPoint = 52,
        eSgBinaryGeneralPolyline = 50,
        eSgBinaryGeneralPolygon = 51,
        eSgBinaryGeneralMultiPoint = 53,
        eSgBinaryGeneralMultiPatch = 54,
        eSgBinaryPolylineCurve = 536870962,
        eSgBinaryPolygonCurve = 536870963
    }
    /// <summary>
    /// SG_SUCCESS is 0 and every named failure is negative. The failures run without gaps from
    /// -2000 to -2052, plus SG_NOT_IMPLEMENTED_YET at -2999, so any named result below zero is a
    /// failure.
    /// </summary>
    public enum SGErr
    {
        SG_SUCCESS = 0,
        SG_FAILURE = -2000,
        SG_INVALID_SHAPE_OBJECT = -2001,
        SG_INVALID_POINTER = -2002,
        SG_INVALID_PARAM_VALUE = -2003,
        SG_INVALID_SHAPE = -2004,
        SG_INVALID_PARTNUM = -2005,
        SG_INVALID_ENTITY_TYPE = -2006,
        SG_INCOMPATIBLE_SHAPES = -2007,
        SG_SHAPE_INTEGRITY_ERROR = -2008,
        SG_INVALID_SEARCH_METHOD = -2009,
        SG_INVALID_END_POINT = -2010,
        SG_INVALID_RADIUS = -2011,
        SG_TOO_MANY_POINTS = -2012,
        SG_ALL_SLIVERS = -2013,
        SG_POINT_NO_EXIST = -2014,
        SG_BUFFER_OUT_OF_BOUNDS = -2015,
        SG_INVALID_SYSTEM_UNITS = -2016,
        SG_PATH_NOT_FOUND = -2017,
        SG_OUT_OF_MEMORY = -2018,
        SG_INVALID_PART_OFFSET = -2019,
        SG_INCOMPATIBLE_COORDREFS = -2020,
        SG_COORD_OUT_OF_BOUNDS = -2021,
        SG_INVALID_ENVELOPE = -2022,
        SG_INVALID_COORDREF_OBJECT = -2023,
        SG_INVALID_COORDSYS_ID = -2024,
        SG_INVALID_COORDSYS_DESC = -2025,
        SG_PROJECTION_ERROR = -2026,
        SG_POLY_SHELLS_OVERLAP = -2027,
        SG_TOO_FEW_POINTS = -2028,
        SG_INVALID_PART_SEPARATOR = -2029,
        SG_INVALID_POLYGON_CLOSURE = -2030,
        SG_INVALID_OUTER_SHELL = -2031,
        SG_ZERO_AREA_POLYGON = -2032,
        SG_POLYGON_HAS_VERTICAL_LINE = -2033,
        SG_OUTER_SHELLS_OVERLAP = -2034,
        SG_SELF_INTERSECTING = -2035,
        SG_READ_ONLY_SHAPE = -2036,
        SG_INVALID_NUM_MEASURES = -2037,
        SG_INVALID_NUM_PARTS = -2038,
        SG_BINARY_TOO_SMALL = -2039,
        SG_INVALID_BYTE_ORDER = -2040,
        SG_INVALID_GEOMETRY_TYPE = -2041,
        SG_SHAPE_TEXT_TOO_LONG = -2042,
        SG_AMBIGUOUS_NIL_SHAPE = -2043,
        SG_TYPE_MISMATCH = -2044,
        SG_SQL_PARENTHESIS_MISMATCH = -2045,
        SG_SHAPE_TEXT_ERROR = -2046,
        SG_TOO_MANY_PARTS = -2047,
        SG_NIL_SHAPE_NOT_ALLOWED = -2048,
        SG_SCL_SYNTAX_ERROR = -2049,
        SG_INVALID_PRECISION = -2050,
        SG_SPATIALREF_NO_CLUSTER_TOL = -2051,
        SG_CANT_EVALUATE_RELATION_MATRIX = -2052,
        SG_NOT_IMPLEMENTED_YET = -2999,
    }
}
