/*
 * Maps numeric error codes to English message text through a single switch in find. The codes are
 * grouped by hundreds: general status, objedit entry and directory checks, factory codes, argument
 * validation, WKT parsing, database access, and string or type errors. A code without a case,
 * including every gap between and inside the groups, yields the empty string rather than null.
 * Callers can therefore print the result directly, but they can only tell an unknown code by
 * testing for empty.
 */
using System;
using System.IO;

namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// Holds no state and formats nothing: each message is a fixed string with no placeholders for
    /// values.
    /// </summary>
    class PeErrtbl_en
    {
        static internal String find(int code)
        {
            // Codes 2 to 100 have no case and fall through to the empty string.
            switch (code)
            {
                // 0 is the success value, and 1 reports a memory failure.
                case 0: return "No error";
                case 1: return "No memory";
                
                // Objedit group, 101 to 134: token counts, quotes, duplicates, missing parameters
                // and value ranges in objedit entries.
                case 101: return "Code value in objedit entry is out of range";
                case 102: return "Duplicate code in objedit entry";
                case 103: return "Invalid token/keyword count for object in objedit entry";
                case 104: return "Invalid object name in objedit entry";
                // The figure 64 is part of the text only; find checks no limit.
                case 105: return "Token/keyword count in objedit entry exceeds 64";
                case 106: return "Unbalanced quotes in objedit entry";
                case 107: return "Duplicate parameter code in objedit entry";
                case 108: return "Extra parameter for method in objedit entry";
                case 109: return "Invalid parameter count in objedit entry";
                case 110: return "Invalid parameter code for object in objedit entry";
                case 111: return "Semi-major axis in objedit entry is <= 0";
                // 112 tests inverse flattening, where 0 is allowed, while 303 tests flattening
                // itself, which must lie between 0 and 1.
                case 112: return "Flattening inverse in objedit entry is not 0 and is < 1";
                case 113: return "Unit factor in objedit entry is <= 0";
                case 114: return "Longitude in objedit entry is < -180 or > 180";
                case 115: return "Invalid coordsys type for vtmethod";
                case 116: return "Missing value for parameter in objedit entry";
                case 117: return "Missing parameter for method in objedit entry";
                case 118: return "Missing parameter for vtmethod in objedit entry";
                case 119: return "Missing direction parameter in objedit entry";
                case 120: return "Missing vertical shift parameter in objedit entry";
                case 121: return "Missing unit token/keyword in objedit entry";
                case 122: return "Missing coordsys and vertcs in objedit entry";
                case 123: return "Missing coordsys in verttran entry";
                case 124: return "Wrong unit type in objedit entry";
                // 125 to 127 check a directory name: empty, too long, or not a directory.
                case 125: return "Empty directory name";
                case 126: return "Directory name too long";
                case 127: return "Name not a directory";
                // 128 repeats the text of 107, so the message alone cannot tell which check
                // failed. Keep the code when the distinction matters.
                case 128: return "Duplicate parameter code in objedit entry";
                case 129: return "Duplicate name in objedit entry";
                case 130: return "Duplicate unit in objedit entry";
                // 131 and 132 report failed lookups by code and by name; 133 and 134 report a name
                // that is too long and an invalid status.
                case 131: return "Code not found";
                case 132: return "Name not found";
                case 133: return "Name too long";
                case 134: return "Invalid status";
                
                // Factory group, 201 to 228: factory codes that are invalid for the requested kind
                // of object, failed range matches, and macro lookups.
                case 201: return "Factory code is not in range for object";
                case 202: return "Invalid factory code";
                case 203: return "Invalid geographic CS factory code";
                case 204: return "Invalid projected CS factory code";
                case 205: return "Invalid vertical CS factory code";
                case 206: return "Invalid datum factory code";
                case 207: return "Invalid vertical datum factory code";
                case 208: return "Invalid datum or vertical datum factory code";
                case 209: return "Invalid geographic transformation factory code";
                case 210: return "Invalid unit factory code";
                case 211: return "Invalid angular unit factory code";
                case 212: return "Invalid linear unit factory code";
                case 213: return "Invalid prime meridian factory code";
                case 214: return "Invalid spheroid factory code";
                case 215: return "Invalid method factory code";
                case 216: return "Invalid htmethod factory code";
                case 217: return "Invalid projection factory code";
                case 218: return "Invalid parameter factory code";
                case 219: return "Invalid coordinate system factory code";
                case 220: return "Invalid vertcs1 factory code";
                case 221: return "Invalid vertcs2 factory code";
                case 222: return "Invalid vtmethod factory code";
                case 223: return "Invalid object type for code";
                case 224: return "Wrong unit type";
                // 225 and 226 cover the two ways a range lookup by code can fail: no range
                // matches, or more than one does.
                case 225: return "No range matches";
                case 226: return "Multiple range matches";
                // 227 and 228 cover a macro name that is unknown, or one that names an object of
                // another type.
                case 227: return "Macro not found";
                case 228: return "Macro wrong type";
                
                // Argument group: 301 to 313 report invalid values passed in, and 320 to 354
                // report null or invalid object and name arguments. 314 to 319 have no case.
                case 301: return "Longitude argument is < -180 or > 180";
                case 302: return "Semimajor axis argument is <= 0";
                case 303: return "Flattening argument is < 0 or > 1";
                case 304: return "Unit factor argument is <= 0";
                case 305: return "Invalid method name argument";
                case 306: return "Invalid htmethod name argument";
                case 307: return "Invalid vtmethod name argument";
                case 308: return "Invalid parameter name argument";
                case 309: return "Invalid projection name argument";
                case 310: return "Invalid num_values argument for array";
                case 311: return "Invalid authority code argument";
                case 312: return "Invalid coordsys type";
                case 313: return "Invalid areainfo code";
                
                case 320: return "Null or invalid authority name argument";
                case 321: return "Null or invalid vertical datum name argument";
                case 322: return "Null or invalid angular unit object argument";
                case 323: return "Null or invalid linear unit object argument";
                case 324: return "Null or invalid unit object argument";
                case 325: return "Null or invalid array object argument";
                case 326: return "Null or invalid values array argument";
                case 327: return "Null or invalid spheroid object argument";
                case 328: return "Null or invalid projection object argument";
                case 329: return "Null or invalid prime meridian object argument";
                case 330: return "Null parameters array argument";
                case 331: return "Null or invalid geographic CS object argument";
                case 332: return "Null or invalid geogcs1 object argument";
                case 333: return "Null or invalid geogcs2 object argument";
                case 334: return "Null or invalid datum object argument";
                case 335: return "Null or invalid method object argument";
                case 336: return "Null or invalid htmethod object argument";
                case 337: return "Null or invalid hvdatum object argument";
                case 338: return "Null or invalid coordsys object argument";
                case 339: return "Null or invalid coordsys and vertcs object arguments";
                case 340: return "Null forward or inverse function argument";
                case 341: return "Null or invalid vertcs1 argument";
                case 342: return "Null or invalid vertcs2 argument";
                case 343: return "Null or invalid vtmethod argument";
                case 344: return "Null or invalid areainfo name argument";
                case 345: return "Null or invalid areainfo category";
                case 346: return "Null or invalid dispname name argument";
                // 347 and 348 are the argument-level counterparts of the missing and extra
                // parameter messages in the objedit and WKT groups.
                case 347: return "Missing parameter";
                case 348: return "Extra parameter";
                case 349: return "Invalid projection code";
                case 350: return "Invalid method code";
                case 351: return "Invalid vtmethod code";
                case 352: return "Invalid accuracy";
                case 353: return "Missing extent";
                // 354 shares its text with 133, and 353 shares its text with 471.
                case 354: return "Name too long";
                
                // WKT group, 401 to 474: duplicates in 401 to 418, value ranges in 419 to 422,
                // invalid names or objects in 423 to 426, and missing or extra elements in 427 to
                // 455. String syntax follows in 456 to 469, then display name, extent, metadata
                // and authority checks in 470 to 474.
                case 401: return "Duplicate angular unit in WKT string";
                case 402: return "Duplicate array in WKT string";
                case 403: return "Duplicate authority in WKT string";
                case 404: return "Duplicate coordsys in WKT string";
                case 405: return "Duplicate datum in WKT string";
                case 406: return "Duplicate geographic CS in WKT string";
                case 407: return "Duplicate htmethod in WKT string";
                case 408: return "Duplicate hvdatum in WKT string";
                case 409: return "Duplicate linear unit in WKT string";
                case 410: return "Duplicate method in WKT string";
                case 411: return "Duplicate parameter in WKT string";
                case 412: return "Duplicate prime meridian in WKT string";
                case 413: return "Duplicate projected CS in WKT string";
                case 414: return "Duplicate projection in WKT string";
                case 415: return "Duplicate spheroid in WKT string";
                case 416: return "Duplicate unit in WKT string";
                case 417: return "Duplicate vtmethod in WKT string";
                case 418: return "Duplicate vertical CS in WKT string";
                case 419: return "Longitude in WKT string is < -180 or > 180";
                case 420: return "Semimajor axis in WKT string is <= 0";
                // 421 mirrors 112 for WKT input: inverse flattening must be 0 or at least 1.
                case 421: return "Flattening inverse in WKT string is not 0 and is < 1";
                case 422: return "Unit factor in WKT string is <= 0";
                case 423: return "Invalid parameter name in WKT string";
                case 424: return "Parameter in WKT string is not valid for object";
                case 425: return "Num_values in WKT string is != number of values";
                case 426: return "Invalid object type";
                case 427: return "Missing angular unit in WKT string";
                case 428: return "Missing array in WKT string";
                case 429: return "Missing coordsys in WKT string";
                case 430: return "Missing both coordsys and vertcs in WKT string";
                case 431: return "Missing datum in WKT string";
                case 432: return "Missing direction parameter in WKT string";
                case 433: return "Missing geographic CS in WKT string";
                case 434: return "Missing geogcs1 in WKT string";
                case 435: return "Missing geogcs2 in WKT string";
                case 436: return "Missing htmethod in WKT string";
                case 437: return "Missing hvdatum in WKT string";
                case 438: return "Missing linear unit in WKT string";
                case 439: return "Missing method in WKT string";
                case 440: return "Missing prime meridian in WKT string";
                case 441: return "Missing projection in WKT string";
                case 442: return "Missing spheroid in WKT string";
                case 443: return "Missing vertcs1 in WKT string";
                case 444: return "Missing vertcs2 in WKT string";
                case 445: return "Missing vtmethod in WKT string";
                case 446: return "Missing unit in WKT string";
                case 447: return "Missing vertical shift parameter in WKT string";
                case 448: return "Missing num_values in WKT string";
                case 449: return "Missing longitude value in WKT string";
                case 450: return "Missing parameter value in WKT string";
                case 451: return "Missing semimajor axis in WKT string";
                case 452: return "Missing flattening value in WKT string";
                case 453: return "Missing parameter for method in WKT string";
                case 454: return "Extra parameter for method in WKT string";
                case 455: return "Missing unit conversion factor in WKT string";
                // 456 covers a null WKT string and 457 an empty one, so the two cases stay
                // distinguishable.
                case 456: return "Null WKT string";
                case 457: return "Empty WKT string";
                case 458: return "Expecting ',' or '[' in WKT string";
                case 459: return "Insufficient tokens in WKT string";
                case 460: return "Invalid object level in WKT string";
                // 461 reports a keyword that is not recognized, while 466 reports that no object
                // type keyword was found at all.
                case 461: return "Unrecognized object keyword in WKT string";
                case 462: return "Token start in WKT string is out of range";
                case 463: return "WKT string must start with a letter";
                case 464: return "Missing closing ] character(s) in WKT string";
                case 465: return "Name not found in WKT string";
                case 466: return "Object type keyword not found in WKT string";
                // 467 gives no number, while 468 and 105 state their token limits in the text.
                case 467: return "WKT string length exceeds max characters";
                case 468: return "Token count in WKT string exceeds 256";
                case 469: return "Unbalanced quotes in WKT string";
                case 470: return "Duplicate display name";
                case 471: return "Missing extent";
                case 472: return "Duplicate metadata";
                case 473: return "Missing authority code";
                case 474: return "Missing authority name";

                // Database group, 501 to 513: read-only or disabled databases, bad IDs and codes,
                // failures loading a library or finding its entry points, and name or language
                // strings that are too long.
                case 501: return "Database error";
                case 502: return "Database is read-only";
                case 503: return "Invalid name syntax";
                // 504 reports a null object reference, which the text calls a pointer.
                case 504: return "NULL object pointer";
                case 505: return "Invalid code value";
                case 506: return "Invalid database ID";
                case 507: return "Database is disabled";
                case 508: return "Cannot find entry point";
                case 509: return "Code marked do-not-use";
                case 510: return "Cannot load library";
                case 511: return "DLL returned NULL routine vector";
                case 512: return "Database name too long";
                case 513: return "Database language too long";

                // String and type group, 601 to 604. Codes beyond 604 fall through to the empty
                // string.
                case 601: return "Null string";
                case 602: return "Invalid string";
                case 603: return "Invalid type";
                case 604: return "Invalid parameter";
                
            }
            // Reached for every code without a case, including negative numbers.
            return "";
        }
    }
}
