/*
 * Integer error causes, grouped in numeric bands by the stage that reports them: object editing,
 * factory lookup, construction from arguments, WKT parsing, the database and XML. Code raises a
 * cause by passing it, with a method label and sometimes the offending text, to the
 * PeProjectionException constructor, as the geogtran constructor and parser do. Callers such as
 * PeGeogtran.fromArgs and fromString catch that exception and return null, so the code is not
 * passed on from those paths. The values are C# constants, so they are copied into every assembly
 * that uses them, and renumbering one means rebuilding each user.
 */
namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// Error cause definitions.
    /// </summary>
    public class PeExceptionDefs
    {
        // SYS  Errors (1-100)
        public const int PE_ERR_NO_ERROR = 0;
        /// <summary>
        /// The SYS band holds just 0 and 1, and 0 lies below the 1-100 range its heading names, so
        /// a test against that range would not include it.
        /// </summary>
        public const int PE_ERR_NO_MEMORY = 1;

        /* Objedit Errors (101-200) */
        public const int PE_ERR_OBJEDIT_CODE_OUT_OF_RANGE = 101;
        /// <summary>
        /// Objedit codes run without gaps from 101 to 134, far short of the band's upper end of
        /// 200.
        /// </summary>
        public const int PE_ERR_OBJEDIT_DUPLICATE_CODE = 102;
        public const int PE_ERR_OBJEDIT_INVALID_TOKEN_COUNT = 103;
        public const int PE_ERR_OBJEDIT_INVALID_TOKEN_NAME = 104;
        public const int PE_ERR_OBJEDIT_TOO_MANY_TOKENS = 105;
        public const int PE_ERR_OBJEDIT_UNBALANCED_QUOTES = 106;
        public const int PE_ERR_OBJEDIT_DUPLICATE_PARAMETER = 107;
        public const int PE_ERR_OBJEDIT_EXTRA_PARAMETER = 108;
        public const int PE_ERR_OBJEDIT_INVALID_PARAMETER_COUNT = 109;
        public const int PE_ERR_OBJEDIT_INVALID_PARAMETER_FOR_OBJECT = 110;
        public const int PE_ERR_OBJEDIT_INVALID_SPHEROID_AXIS = 111;
        public const int PE_ERR_OBJEDIT_INVALID_SPHEROID_FLATTENING = 112;
        public const int PE_ERR_OBJEDIT_INVALID_UNIT_FACTOR = 113;
        public const int PE_ERR_OBJEDIT_INVALID_PRIMEM_LONGITUDE = 114;
        public const int PE_ERR_OBJEDIT_INVALID_COORDSYS_TYPE = 115;
        public const int PE_ERR_OBJEDIT_MISSING_PARAMETER_VALUE = 116;
        public const int PE_ERR_OBJEDIT_MISSING_GEOGTRAN_PARAMETER = 117;
        public const int PE_ERR_OBJEDIT_MISSING_VERTTRAN_PARAMETER = 118;
        public const int PE_ERR_OBJEDIT_MISSING_VERTCS_DIRECTION = 119;
        public const int PE_ERR_OBJEDIT_MISSING_VERTCS_SHIFT = 120;
        public const int PE_ERR_OBJEDIT_MISSING_UNIT = 121;
        public const int PE_ERR_OBJEDIT_MISSING_CS_VERTCS = 122;
        public const int PE_ERR_OBJEDIT_MISSING_COORDSYS_IN_VERTTRAN = 123;
        public const int PE_ERR_OBJEDIT_WRONG_UNIT_TYPE = 124;
        public const int PE_ERR_OBJEDIT_EMPTY_DIRECTORY_NAME = 125;
        public const int PE_ERR_OBJEDIT_DIRECTORY_NAME_TOO_LONG = 126;
        public const int PE_ERR_OBJEDIT_NAME_NOT_DIRECTORY = 127;
        public const int PE_ERR_OBJEDIT_DUPLICATE_PARAMETER_CODE = 128;
        public const int PE_ERR_OBJEDIT_DUPLICATE_NAME = 129;
        public const int PE_ERR_OBJEDIT_DUPLICATE_UNIT = 130;
        public const int PE_ERR_OBJEDIT_CODE_NOT_FOUND = 131;
        public const int PE_ERR_OBJEDIT_NAME_NOT_FOUND = 132;
        public const int PE_ERR_OBJEDIT_NAME_TOO_LONG = 133;
        public const int PE_ERR_OBJEDIT_INVALID_STATUS = 134;

        /* Factory Errors (201-300) */
        public const int PE_ERR_FACTORY_CODE_NOT_IN_RANGE = 201;
        /// <summary>
        /// Codes 202 to 222 pair the invalid-code cause with the kind of object being looked up,
        /// one constant per kind, and the band ends at 228.
        /// </summary>
        public const int PE_ERR_FACTORY_INVALID_CODE = 202;
        public const int PE_ERR_FACTORY_INVALID_CODE_GEOGCS = 203;
        public const int PE_ERR_FACTORY_INVALID_CODE_PROJCS = 204;
        public const int PE_ERR_FACTORY_INVALID_CODE_VERTCS = 205;
        public const int PE_ERR_FACTORY_INVALID_CODE_DATUM = 206;
        public const int PE_ERR_FACTORY_INVALID_CODE_VDATUM = 207;
        public const int PE_ERR_FACTORY_INVALID_CODE_HVDATUM = 208;
        public const int PE_ERR_FACTORY_INVALID_CODE_GEOGTRAN = 209;
        public const int PE_ERR_FACTORY_INVALID_CODE_UNIT = 210;
        public const int PE_ERR_FACTORY_INVALID_CODE_ANGUNIT = 211;
        public const int PE_ERR_FACTORY_INVALID_CODE_LINUNIT = 212;
        public const int PE_ERR_FACTORY_INVALID_CODE_PRIMEM = 213;
        public const int PE_ERR_FACTORY_INVALID_CODE_SPHEROID = 214;
        public const int PE_ERR_FACTORY_INVALID_CODE_METHOD = 215;
        public const int PE_ERR_FACTORY_INVALID_CODE_HTMETHOD = 216;
        public const int PE_ERR_FACTORY_INVALID_CODE_PROJECTION = 217;
        public const int PE_ERR_FACTORY_INVALID_CODE_PARAMETER = 218;
        public const int PE_ERR_FACTORY_INVALID_CODE_COORDSYS = 219;
        public const int PE_ERR_FACTORY_INVALID_CODE_VERTCS1 = 220;
        public const int PE_ERR_FACTORY_INVALID_CODE_VERTCS2 = 221;
        public const int PE_ERR_FACTORY_INVALID_CODE_VTMETHOD = 222;
        public const int PE_ERR_FACTORY_INVALID_OBJECT_TYPE = 223;
        public const int PE_ERR_FACTORY_WRONG_UNIT_TYPE = 224;
        public const int PE_ERR_FACTORY_NO_RANGE_MATCHES = 225;
        public const int PE_ERR_FACTORY_MULTIPLE_RANGE_MATCHES = 226;
        public const int PE_ERR_FACTORY_MACRO_NOT_FOUND = 227;
        public const int PE_ERR_FACTORY_MACRO_WRONG_TYPE = 228;
        /* New Errors (301-400) */
        public const int PE_ERR_NEW_INVALID_PRIMEM_LONGITUDE = 301;
        /// <summary>
        /// This band covers faults found while building an object from explicit values; the
        /// geogtran constructor checks them before init runs, so a failed call leaves no partly
        /// built object.
        /// </summary>
        public const int PE_ERR_NEW_INVALID_SPHEROID_AXIS = 302;
        public const int PE_ERR_NEW_INVALID_SPHEROID_FLATTENING = 303;
        public const int PE_ERR_NEW_INVALID_UNIT_FACTOR = 304;
        public const int PE_ERR_NEW_INVALID_METHOD_NAME = 305;
        public const int PE_ERR_NEW_INVALID_HTMETHOD_NAME = 306;
        public const int PE_ERR_NEW_INVALID_VTMETHOD_NAME = 307;
        public const int PE_ERR_NEW_INVALID_PARAMETER_NAME = 308;
        public const int PE_ERR_NEW_INVALID_PROJECTION_NAME = 309;
        public const int PE_ERR_NEW_INVALID_NUM_VALUES = 310;
        public const int PE_ERR_NEW_INVALID_AUTHCODE = 311;
        public const int PE_ERR_NEW_INVALID_COORDSYS_TYPE = 312;
        public const int PE_ERR_NEW_INVALID_AREAINFO_CODE = 313;
        /// <summary>
        /// Numbering jumps from 313 to 320 here, leaving 314 to 319 unassigned; the null-argument
        /// causes start at this point.
        /// </summary>
        public const int PE_ERR_NEW_NULL_AUTHORITY_NAME = 320;
        public const int PE_ERR_NEW_NULL_VDATUM_NAME = 321;
        public const int PE_ERR_NEW_NULL_ANGUNIT = 322;
        public const int PE_ERR_NEW_NULL_LINUNIT = 323;
        public const int PE_ERR_NEW_NULL_UNIT = 324;
        public const int PE_ERR_NEW_NULL_ARRAY = 325;
        public const int PE_ERR_NEW_NULL_VALUES = 326;
        public const int PE_ERR_NEW_NULL_SPHEROID = 327;
        public const int PE_ERR_NEW_NULL_PROJECTION = 328;
        public const int PE_ERR_NEW_NULL_PRIMEM = 329;
        /// <summary>
        /// The geogtran constructor raises this only for a null parameters array; a non-null array
        /// of any length is accepted and fitted to PeDefs.PE_PARM_MAX slots.
        /// </summary>
        public const int PE_ERR_NEW_NULL_PARAMETERS = 330;
        public const int PE_ERR_NEW_NULL_GEOGCS = 331;
        /// <summary>
        /// The geogtran constructor checks name, geogcs1, geogcs2, method and parameters in that
        /// order and throws on the first failure, so with both systems null the cause is 332, not
        /// 333.
        /// </summary>
        public const int PE_ERR_NEW_NULL_GEOGCS1 = 332;
        public const int PE_ERR_NEW_NULL_GEOGCS2 = 333;
        public const int PE_ERR_NEW_NULL_DATUM = 334;
        /// <summary>
        /// Raised by the geogtran constructor when method is null, which is only reached once both
        /// coordinate systems are non-null.
        /// </summary>
        public const int PE_ERR_NEW_NULL_METHOD = 335;
        public const int PE_ERR_NEW_NULL_HTMETHOD = 336;
        public const int PE_ERR_NEW_NULL_HVDATUM = 337;
        public const int PE_ERR_NEW_NULL_COORDSYS = 338;
        public const int PE_ERR_NEW_NULL_COORDSYS_VERTCS = 339;
        public const int PE_ERR_NEW_NULL_FORWARD_INVERSE = 340;
        public const int PE_ERR_NEW_NULL_VERTCS1 = 341;
        public const int PE_ERR_NEW_NULL_VERTCS2 = 342;
        public const int PE_ERR_NEW_NULL_VTMETHOD = 343;
        public const int PE_ERR_NEW_NULL_AREAINFO_NAME = 344;
        public const int PE_ERR_NEW_NULL_AREAINFO_CATEGORY = 345;
        public const int PE_ERR_NEW_NULL_DISPNAME_NAME = 346;
        public const int PE_ERR_NEW_MISSING_PARAMETER = 347;
        public const int PE_ERR_NEW_EXTRA_PARAMETER = 348;
        public const int PE_ERR_NEW_INVALID_PROJECTION_CODE = 349;
        public const int PE_ERR_NEW_INVALID_METHOD_CODE = 350;
        public const int PE_ERR_NEW_INVALID_VTMETHOD_CODE = 351;
        public const int PE_ERR_NEW_INVALID_ACCURACY = 352;
        public const int PE_ERR_NEW_MISSING_EXTENT = 353;
        /// <summary>
        /// The geogtran constructor raises this, with the name attached, when a non-null name has
        /// 80 or more characters: a 79-character name passes and an 80-character one yields 354. A
        /// null name skips the check.
        /// </summary>
        public const int PE_ERR_NEW_NAME_TOO_LONG = 354;

        /* WKT Errors (401-480) */
        public const int PE_ERR_WKT_DUPLICATE_ANGUNIT = 401;
        /// <summary>
        /// WKT codes fill 401 to 474 without gaps, six short of the band's stated end of 480.
        /// </summary>
        public const int PE_ERR_WKT_DUPLICATE_ARRAY = 402;
        /// <summary>
        /// Geogtran parsing raises this on a second AUTHORITY child; the first is held in a local
        /// until the whole record is read, so the object is unchanged when this is thrown.
        /// </summary>
        public const int PE_ERR_WKT_DUPLICATE_AUTHORITY = 403;
        public const int PE_ERR_WKT_DUPLICATE_COORDSYS = 404;
        public const int PE_ERR_WKT_DUPLICATE_DATUM = 405;
        /// <summary>
        /// Geogtran parsing fills geogcs1 from the first GEOGCS child and geogcs2 from the second;
        /// a third one raises this.
        /// </summary>
        public const int PE_ERR_WKT_DUPLICATE_GEOGCS = 406;
        public const int PE_ERR_WKT_DUPLICATE_HTMETHOD = 407;
        public const int PE_ERR_WKT_DUPLICATE_HVDATUM = 408;
        public const int PE_ERR_WKT_DUPLICATE_LINUNIT = 409;
        /// <summary>
        /// Geogtran parsing raises this when a second METHOD child appears in the same record.
        /// </summary>
        public const int PE_ERR_WKT_DUPLICATE_METHOD = 410;
        /// <summary>
        /// Geogtran parsing raises this when the PeParmList index of a parameter is already filled;
        /// the message carries the repeated name.
        /// </summary>
        public const int PE_ERR_WKT_DUPLICATE_PARAMETER = 411;
        public const int PE_ERR_WKT_DUPLICATE_PRIMEM = 412;
        public const int PE_ERR_WKT_DUPLICATE_PROJCS = 413;
        public const int PE_ERR_WKT_DUPLICATE_PROJECTION = 414;
        public const int PE_ERR_WKT_DUPLICATE_SPHEROID = 415;
        public const int PE_ERR_WKT_DUPLICATE_UNIT = 416;
        public const int PE_ERR_WKT_DUPLICATE_VTMETHOD = 417;
        public const int PE_ERR_WKT_DUPLICATE_VERTCS = 418;
        public const int PE_ERR_WKT_INVALID_PRIMEM_LONGITUDE = 419;
        public const int PE_ERR_WKT_INVALID_SPHEROID_AXIS = 420;
        public const int PE_ERR_WKT_INVALID_SPHEROID_FLATTENING = 421;
        public const int PE_ERR_WKT_INVALID_UNIT_FACTOR = 422;
        /// <summary>
        /// Geogtran parsing raises this when PeParmList.getEntry finds no entry for the parameter
        /// name.
        /// </summary>
        public const int PE_ERR_WKT_INVALID_PARAMETER = 423;
        /// <summary>
        /// Raised when the entry exists but bit 128 of its type is clear: a type of 0x80 or 0x81
        /// passes, while 0x01 fails.
        /// </summary>
        public const int PE_ERR_WKT_INVALID_PARAMETER_FOR_OBJECT = 424;
        public const int PE_ERR_WKT_INVALID_NUM_VALUES = 425;
        public const int PE_ERR_WKT_INVALID_OBJECT_TYPE = 426;
        public const int PE_ERR_WKT_MISSING_ANGUNIT = 427;
        public const int PE_ERR_WKT_MISSING_ARRAY = 428;
        public const int PE_ERR_WKT_MISSING_COORDSYS = 429;
        public const int PE_ERR_WKT_MISSING_COORDSYS_VERTCS = 430;
        public const int PE_ERR_WKT_MISSING_DATUM = 431;
        public const int PE_ERR_WKT_MISSING_DIRECTION = 432;
        public const int PE_ERR_WKT_MISSING_GEOGCS = 433;
        /// <summary>
        /// After the child loop, geogtran parsing checks geogcs1, then geogcs2, then method, so a
        /// record with one GEOGCS and no METHOD reports 435 rather than 439.
        /// </summary>
        public const int PE_ERR_WKT_MISSING_GEOGCS1 = 434;
        public const int PE_ERR_WKT_MISSING_GEOGCS2 = 435;
        public const int PE_ERR_WKT_MISSING_HTMETHOD = 436;
        public const int PE_ERR_WKT_MISSING_HVDATUM = 437;
        public const int PE_ERR_WKT_MISSING_LINUNIT = 438;
        public const int PE_ERR_WKT_MISSING_METHOD = 439;
        public const int PE_ERR_WKT_MISSING_PRIMEM = 440;
        public const int PE_ERR_WKT_MISSING_PROJECTION = 441;
        public const int PE_ERR_WKT_MISSING_SPHEROID = 442;
        public const int PE_ERR_WKT_MISSING_VERTCS1 = 443;
        public const int PE_ERR_WKT_MISSING_VERTCS2 = 444;
        public const int PE_ERR_WKT_MISSING_VTMETHOD = 445;
        public const int PE_ERR_WKT_MISSING_UNIT = 446;
        public const int PE_ERR_WKT_MISSING_VERTICAL_SHIFT = 447;
        public const int PE_ERR_WKT_MISSING_NUM_VALUES = 448;
        public const int PE_ERR_WKT_MISSING_PRIMEM_LONGITUDE = 449;
        public const int PE_ERR_WKT_MISSING_PARAM_VALUE = 450;
        public const int PE_ERR_WKT_MISSING_SPHEROID_AXIS = 451;
        public const int PE_ERR_WKT_MISSING_SPHEROID_FLATTENING = 452;
        public const int PE_ERR_WKT_MISSING_PARAMETER = 453;
        public const int PE_ERR_WKT_EXTRA_PARAMETER = 454;
        public const int PE_ERR_WKT_MISSING_UNIT_FACTOR = 455;
        /// <summary>
        /// PeGeogtran.fromString raises this for a null string and then catches it itself,
        /// returning null.
        /// </summary>
        public const int PE_ERR_WKT_NULL_STRING = 456;
        public const int PE_ERR_WKT_SYNTAX_EMPTY_STRING = 457;
        public const int PE_ERR_WKT_SYNTAX_EXPECTING_TOKEN = 458;
        /// <summary>
        /// Raised when the start token has no children: the span from it to the next token at its
        /// level or shallower is then 1, below the 2 the parser needs.
        /// </summary>
        public const int PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS = 459;
        public const int PE_ERR_WKT_SYNTAX_INVALID_OBJECT_LEVEL = 460;
        public const int PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME = 461;
        /// <summary>
        /// Raised, with the index as text, when parsing is asked to start at or past the end of the
        /// token list.
        /// </summary>
        public const int PE_ERR_WKT_SYNTAX_INVALID_TOKEN_INDEX = 462;
        public const int PE_ERR_WKT_SYNTAX_INVALID_SYNTAX = 463;
        public const int PE_ERR_WKT_SYNTAX_MISSING_TOKEN = 464;
        /// <summary>
        /// Raised when the token after the type keyword sits deeper than one level below it, so no
        /// name is found.
        /// </summary>
        public const int PE_ERR_WKT_SYNTAX_NAME_NOT_FOUND = 465;
        /// <summary>
        /// Raised, with the expected keyword attached, when the start token is not that keyword.
        /// </summary>
        public const int PE_ERR_WKT_SYNTAX_TYPE_NOT_FOUND = 466;
        public const int PE_ERR_WKT_SYNTAX_TOO_LONG = 467;
        public const int PE_ERR_WKT_SYNTAX_TOO_MANY_TOKENS = 468;
        public const int PE_ERR_WKT_SYNTAX_UNBALANCED_QUOTES = 469;
        public const int PE_ERR_WKT_DUPLICATE_DISPNAME = 470;
        public const int PE_ERR_WKT_MISSING_EXTENT = 471;
        /// <summary>
        /// Geogtran parsing raises this when a second METADATA child appears, checked the same way
        /// as a repeated authority.
        /// </summary>
        public const int PE_ERR_WKT_DUPLICATE_METADATA = 472;
        public const int PE_ERR_WKT_MISSING_AUTHORITY_CODE = 473;
        public const int PE_ERR_WKT_MISSING_AUTHORITY_NAME = 474;

        /* Database Errors (501-599)  */
        public const int PE_ERR_DB_DATABASE_ERROR = 501;
        /// <summary>
        /// Database codes run from 501 to 513, leaving most of the 501-599 band unassigned.
        /// </summary>
        public const int PE_ERR_DB_READ_ONLY = 502;
        public const int PE_ERR_DB_INVALID_NAME_SYNTAX = 503;
        public const int PE_ERR_DB_NULL_OBJECT = 504;
        public const int PE_ERR_DB_INVALID_CODE = 505;
        public const int PE_ERR_DB_INVALID_DBID = 506;
        public const int PE_ERR_DB_DISABLED = 507;
        public const int PE_ERR_DB_CANNOT_FIND_ENTRY_POINT = 508;
        public const int PE_ERR_DB_DO_NOT_USE = 509;
        public const int PE_ERR_DB_CANNOT_LOAD = 510;
        public const int PE_ERR_DB_NULL_VECTOR = 511;
        public const int PE_ERR_DB_NAME_TOO_LONG = 512;
        public const int PE_ERR_DB_LANG_TOO_LONG = 513;

        // XML Errors
        public const int PE_ERR_XML_NULL_STRING = 601;
        /// <summary>
        /// XML codes have no range in their heading; they start at 601, above the database band's
        /// top of 599.
        /// </summary>
        public const int PE_ERR_XML_INVALID_STRING = 602;
        public const int PE_ERR_XML_INVALID_TYPE = 603;
        public const int PE_ERR_XML_INVALID_PARAMETER = 604;
    }
}
