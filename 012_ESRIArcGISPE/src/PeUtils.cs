/*
 * Converts between the integer object-type codes, their keyword names and three-letter
 * abbreviations, and between status codes, their short names and PE_STATUS_ macro names. Each
 * direction is a fixed switch or a chain of string comparisons. The tables agree both ways, so
 * converting any listed code to a name or abbreviation and back yields the same code. Unlisted
 * inputs give an empty string, type 0 or status -1. Most type codes are single bits; three of them
 * are unions of other codes.
 */
namespace ESRI.ArcGIS.PE {
    using System;

    public class PeUtils {
        /// <summary>
        /// Returns fixed text that does not depend on any input.
        /// </summary>
        public static string PeVersion() {
            return "ESRI Projection Engine Version 10.1.0";
        }

        /// <summary>
        /// Maps a type code to the keyword used in definition strings, for example 0x4000 to
        /// projection, the type PeProjection gives its header. Only exact codes match: a
        /// combination that is not itself listed, such as 0x4001, gives the empty string, as does
        /// 0.
        /// </summary>
        public static String typeToName(int type) {
            switch (type) {
                case 1:
                    return "geogcs";

                case 2:
                    return "projcs";

                // 3 equals geogcs 1 OR projcs 2.
                case 3:
                    return "coordsys";

                case 8:
                    return "vertcs";

                case 4:
                    return "geoxyzcs";

                // 16 is a bit of its own, not the OR of the horizontal and vertical codes, which
                // would give 9 or 10.
                case 16:
                    return "hvcoordsys";

                case 0x20:
                    return "datum";

                case 0x40:
                    return "vdatum";

                // 0x60 equals datum 0x20 OR vdatum 0x40.
                case 0x60:
                    return "hvdatum";

                case 0x80:
                    return "geogtran";

                case 0x80000:
                    return "verttran";

                case 0x200:
                    return "angunit";

                case 0x100:
                    return "linunit";

                // 0x300 equals linunit 0x100 OR angunit 0x200; areaunit 0x4000000 is not part of
                // it.
                case 0x300:
                    return "unit";

                case 0x4000000:
                    return "areaunit";

                case 0x400:
                    return "primem";

                case 0x800:
                    return "spheroid";

                case 0x1000:
                    return "method";

                case 0x2000:
                    return "htmethod";

                case 0x100000:
                    return "vtmethod";

                case 0x4000:
                    return "projection";

                case 0x8000:
                    return "parameter";

                case 0x1000000:
                    return "metadata";

                case 0x200000:
                    return "areainfo";

                case 0x2000000:
                    return "defstring";
            }
            // There is no case for 0, so it also yields the empty string.
            return "";
        }

        /// <summary>
        /// Reverse of typeToName. Null or empty input returns 0 before any comparison, and 0 is
        /// also the result for any unknown keyword, so callers cannot tell the two cases apart.
        /// </summary>
        public static int nameToType(string name) {
            if ((name == null) || (name.Length == 0)) {
                return 0;
            }
            if (PeString.equals(name, "geogcs")) {
                return 1;
            }
            if (PeString.equals(name, "projcs")) {
                return 2;
            }
            if (PeString.equals(name, "coordsys")) {
                return 3;
            }
            if (PeString.equals(name, "vertcs")) {
                return 8;
            }
            if (PeString.equals(name, "geoxyzcs")) {
                return 4;
            }
            if (PeString.equals(name, "hvcoordsys")) {
                return 0x10;
            }
            if (PeString.equals(name, "datum")) {
                return 0x20;
            }
            if (PeString.equals(name, "vdatum")) {
                return 0x40;
            }
            // Matches only the keyword hvdatum, returning the combined code rather than either
            // datum kind.
            if (PeString.equals(name, "hvdatum")) {
                return 0x60;
            }
            if (PeString.equals(name, "geogtran")) {
                return 0x80;
            }
            if (PeString.equals(name, "verttran")) {
                return 0x80000;
            }
            if (PeString.equals(name, "angunit")) {
                return 0x200;
            }
            if (PeString.equals(name, "linunit")) {
                return 0x100;
            }
            // Matches only the keyword unit, giving the combined 0x300 rather than either unit
            // kind.
            if (PeString.equals(name, "unit")) {
                return 0x300;
            }
            if (PeString.equals(name, "areaunit")) {
                return 0x4000000;
            }
            if (PeString.equals(name, "primem")) {
                return 0x400;
            }
            if (PeString.equals(name, "spheroid")) {
                return 0x800;
            }
            if (PeString.equals(name, "method")) {
                return 0x1000;
            }
            if (PeString.equals(name, "htmethod")) {
                return 0x2000;
            }
            if (PeString.equals(name, "vtmethod")) {
                return 0x100000;
            }
            if (PeString.equals(name, "projection")) {
                return 0x4000;
            }
            if (PeString.equals(name, "parameter")) {
                return 0x8000;
            }
            if (PeString.equals(name, "metadata")) {
                return 0x1000000;
            }
            if (PeString.equals(name, "areainfo")) {
                return 0x200000;
            }
            if (PeString.equals(name, "defstring")) {
                return 0x2000000;
            }
            // An unknown keyword falls through every comparison to 0.
            return 0;
        }

        /// <summary>
        /// Uses the same codes as typeToName but returns three-letter abbreviations; for example,
        /// 0x4000 gives prj and 0x300 gives uni. Unknown codes, including 0, give the empty string.
        /// </summary>
        public static string typeToAbbr(int type) {
            switch (type) {
                case 1:
                    return "gcs";

                case 2:
                    return "pcs";

                case 3:
                    return "crs";

                case 8:
                    return "vcs";

                case 4:
                    return "xyz";

                case 16:
                    return "hvc";

                case 0x20:
                    return "dat";

                case 0x40:
                    return "vdt";

                case 0x60:
                    return "hvd";

                case 0x80:
                    return "gtf";

                case 0x80000:
                    return "vtf";

                case 0x200:
                    return "ang";

                case 0x100:
                    return "lin";

                case 0x300:
                    return "uni";

                case 0x4000000:
                    return "are";

                case 0x400:
                    return "pri";

                case 0x800:
                    return "sph";

                case 0x1000:
                    return "mth";

                case 0x2000:
                    return "htm";

                case 0x100000:
                    return "vtm";

                case 0x4000:
                    return "prj";

                case 0x8000:
                    return "par";

                case 0x1000000:
                    return "mda";

                case 0x200000:
                    return "inf";

                case 0x2000000:
                    return "def";
            }
            return "";
        }

        /// <summary>
        /// Accepts either the abbreviation or the full keyword for each type, so both prj and
        /// projection give 0x4000; it therefore also accepts every input nameToType accepts. Null
        /// or empty input gives 0.
        /// </summary>
        public static int abbrToType(string abbr) {
            if ((abbr == null) || (abbr.Length == 0)) {
                return 0;
            }
            if (PeString.equals(abbr, "gcs") || PeString.equals(abbr, "geogcs")) {
                return 1;
            }
            if (PeString.equals(abbr, "pcs") || PeString.equals(abbr, "projcs")) {
                return 2;
            }
            if (PeString.equals(abbr, "crs") || PeString.equals(abbr, "coordsys")) {
                return 3;
            }
            if (PeString.equals(abbr, "vcs") || PeString.equals(abbr, "vertcs")) {
                return 8;
            }
            if (PeString.equals(abbr, "xyz") || PeString.equals(abbr, "geoxyzcs")) {
                return 4;
            }
            if (PeString.equals(abbr, "hvc") || PeString.equals(abbr, "hvcoordsys")) {
                return 0x10;
            }
            if (PeString.equals(abbr, "dat") || PeString.equals(abbr, "datum")) {
                return 0x20;
            }
            if (PeString.equals(abbr, "vdt") || PeString.equals(abbr, "vdatum")) {
                return 0x40;
            }
            if (PeString.equals(abbr, "hvd") || PeString.equals(abbr, "hvdatum")) {
                return 0x60;
            }
            if (PeString.equals(abbr, "gtf") || PeString.equals(abbr, "geogtran")) {
                return 0x80;
            }
            if (PeString.equals(abbr, "vtf") || PeString.equals(abbr, "verttran")) {
                return 0x80000;
            }
            if (PeString.equals(abbr, "ang") || PeString.equals(abbr, "angunit")) {
                return 0x200;
            }
            if (PeString.equals(abbr, "lin") || PeString.equals(abbr, "linunit")) {
                return 0x100;
            }
            if (PeString.equals(abbr, "uni") || PeString.equals(abbr, "unit")) {
                return 0x300;
            }
            if (PeString.equals(abbr, "are") || PeString.equals(abbr, "areaunit")) {
                return 0x4000000;
            }
            if (PeString.equals(abbr, "pri") || PeString.equals(abbr, "primem")) {
                return 0x400;
            }
            if (PeString.equals(abbr, "sph") || PeString.equals(abbr, "spheroid")) {
                return 0x800;
            }
            if (PeString.equals(abbr, "mth") || PeString.equals(abbr, "method")) {
                return 0x1000;
            }
            if (PeString.equals(abbr, "htm") || PeString.equals(abbr, "htmethod")) {
                return 0x2000;
            }
            if (PeString.equals(abbr, "vtm") || PeString.equals(abbr, "vtmethod")) {
                return 0x100000;
            }
            if (PeString.equals(abbr, "prj") || PeString.equals(abbr, "projection")) {
                return 0x4000;
            }
            if (PeString.equals(abbr, "par") || PeString.equals(abbr, "parameter")) {
                return 0x8000;
            }
            if (PeString.equals(abbr, "mda") || PeString.equals(abbr, "metadata")) {
                return 0x1000000;
            }
            if (PeString.equals(abbr, "inf") || PeString.equals(abbr, "areainfo")) {
                return 0x200000;
            }
            if (PeString.equals(abbr, "def") || PeString.equals(abbr, "defstring")) {
                return 0x2000000;
            }
            // 0 again stands for no match.
            return 0;
        }

        /// <summary>
        /// Accepts either the PE_STATUS_ macro name or the short name and returns its code. -1
        /// marks an unknown string, because 0 is the valid code for none. Null is not checked here
        /// and is passed straight to PeString.equals.
        /// </summary>
        public static int nameToStatus(string str) {
            if (PeString.equals(str, "PE_STATUS_NONE") || PeString.equals(str, "none")) {
                return 0;
            }
            if (PeString.equals(str, "PE_STATUS_NEW") || PeString.equals(str, "new")) {
                // PeProjection sets 1 on objects built from a name and 2 on objects parsed from a
                // string.
                return 1;
            }
            if (PeString.equals(str, "PE_STATUS_STRING") || PeString.equals(str, "string")) {
                return 2;
            }
            if (PeString.equals(str, "PE_STATUS_CODE") || PeString.equals(str, "code")) {
                return 4;
            }
            if (PeString.equals(str, "PE_STATUS_USER") || PeString.equals(str, "user")) {
                return 8;
            }
            if (PeString.equals(str, "PE_STATUS_CODECHANGE") || PeString.equals(str, "codechange")) {
                return 0x10;
            }
            if (PeString.equals(str, "PE_STATUS_DISCONTINUED") || PeString.equals(str, "discontinued")) {
                return 0x20;
            }
            if (PeString.equals(str, "PE_STATUS_DEAD") || PeString.equals(str, "dead")) {
                return 0x40;
            }
            if (PeString.equals(str, "PE_STATUS_DONOTUSE") || PeString.equals(str, "donotuse")) {
                return 0x80;
            }
            return -1;
        }

        /// <summary>
        /// Inverse of nameToStatus for the short names. Listed codes are 0 and single bits up to
        /// 0x80, so a combination such as 3, or any other unlisted value, returns the empty string
        /// rather than -1.
        /// </summary>
        public static string statusToName(int status) {
            switch (status) {
                case 0:
                    return "none";

                case 1:
                    return "new";

                case 2:
                    return "string";

                case 4:
                    return "code";

                case 8:
                    return "user";

                case 0x10:
                    return "codechange";

                case 0x20:
                    return "discontinued";

                case 0x40:
                    return "dead";

                case 0x80:
                    return "donotuse";
            }
            return "";
        }

        /// <summary>
        /// Uses the same codes as statusToName but returns the macro text, so
        /// nameToStatus(statusToMacro(s)) gives back s for each listed s. Unknown codes give the
        /// empty string.
        /// </summary>
        public static string statusToMacro(int status) {
            switch (status) {
                case 0:
                    return "PE_STATUS_NONE";

                case 1:
                    return "PE_STATUS_NEW";

                case 2:
                    return "PE_STATUS_STRING";

                case 4:
                    return "PE_STATUS_CODE";

                case 8:
                    return "PE_STATUS_USER";

                case 0x10:
                    return "PE_STATUS_CODECHANGE";

                case 0x20:
                    return "PE_STATUS_DISCONTINUED";

                case 0x40:
                    return "PE_STATUS_DEAD";

                case 0x80:
                    return "PE_STATUS_DONOTUSE";
            }
            return "";
        }
    }
}
