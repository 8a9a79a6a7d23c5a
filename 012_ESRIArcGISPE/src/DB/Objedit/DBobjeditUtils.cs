// general Utilities (independent of data format)

using System;
using System.Collections;
using ESRI.ArcGIS.PE.DB.Builtin;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    /// <summary>
    /// Static helpers for objedit loading and saving: finding a database's per-type data, choosing
    /// macro or number text, stamping authority onto new objects, and resolving data file names.
    /// </summary>
    class PeDBobjeditUtils
    {
        /// <summary>
        /// Scans the list linearly and returns the first entry whose objtype matches, or null when
        /// none matches or the list is empty. dbData must hold a List&lt;PeDBobjeditData&gt;, or
        /// the cast throws.
        /// </summary>
        internal static PeDBobjeditData findData(PeDatabaseInfo db, int objtype)
        {
            List<PeDBobjeditData> list = (List<PeDBobjeditData>)db.dbData;
            for (int i = 0; i < list.Count; ++i)
            {
                if (list[i].objtype == objtype)
                {
                    return list[i];
                }
            }
            return null;
        }
        
        internal static String toMacro(int objtype, int code, int opts)
        {
            String macro = null;
            // Bit 1 of opts asks for the symbolic macro name. When the bit is clear, or
            // codeToMacro finds no macro for this type and code, the number text from
            // PeConvert.itoa is used instead.
            if ((opts & 1) != 0)
            {
                macro = PeFactoryDefstring.codeToMacro(objtype, code);
            }
            if (macro == null)
            {
                macro = PeConvert.itoa(code);
            }
            return macro;
        }

        internal static void setCode(PeDatabaseInfo db, int objtype, PeFactoryObj p, int code)
        {
            PeFactoryCodeRangeEntry range = null;

            // With the wildcard authority "*", the authority name and version come from the code
            // range holding this code. A null name skips the lookup, and if no range matches, the
            // database's own authority name and version are stamped.
            if (db.dbAuthName != null && db.dbAuthName.Equals("*"))
            {
                range = PeFactoryCodeRanges.getRange(objtype, code);
            }
            if (range != null)
            {
                p.mHdr.setCode(code, range.getAuthName(), range.getAuthVersion());
            }
            else
            {
                p.mHdr.setCode(code, db.dbAuthName, db.dbAuthVersion);
            }
        }

        internal static String getPath(PeDatabaseInfo db, int objtype, int rectype)
        {
            StringBuilder sb;
            String path;
            String suffix = "";
            // Maps the record type to a suffix: 1 gives none, 2 gives _chg, 3 _dep, 4 _syn and 129
            // _dat. Any other value leaves the suffix empty, like 1, but never gets the _dat retry
            // below.
            switch (rectype)
            {
                case 1:
                    suffix = "";
                    break;

                case 2:
                    suffix = "_chg";
                    break;

                case 3:
                    suffix = "_dep";
                    break;

                case 4:
                    suffix = "_syn";
                    break;

                case 129:
                    suffix = "_dat";
                    break;
            }
            
            // Candidates are tried in order, and the first file that exists wins:
            // dbName/abbr+suffix[_lang], then the same with .txt, then
            // dbName/typename+suffix[_lang], then that with .txt. Example: dbName "pedb", lang
            // "en" and rectype 2 give "pedb/<abbr>_chg_en" first. dbLang must not be null; an
            // empty one adds no language part.
            sb = new StringBuilder(db.dbName);
            sb.Append("/");
            sb.Append(PeUtils.typeToAbbr(objtype));
            sb.Append(suffix);
            if (!db.dbLang.Equals(""))
            {
                sb.Append("_");
                sb.Append(db.dbLang);
            }
            path = sb.ToString();
            if (File.Exists(path))
            {
                return path;
            }
            sb.Append(".txt");
            path = sb.ToString();
            if (File.Exists(path))
            {
                return path;
            }

            sb = new StringBuilder(db.dbName);
            sb.Append("/");
            sb.Append(PeUtils.typeToName(objtype));
            sb.Append(suffix);
            if (!db.dbLang.Equals(""))
            {
                sb.Append("_");
                sb.Append(db.dbLang);
            }
            path = sb.ToString();
            if (File.Exists(path))
            {
                return path;
            }
            sb.Append(".txt");
            path = sb.ToString();
            if (File.Exists(path))
            {
                return path;
            }

            // A plain record (rectype 1) with no file gets one more attempt as rectype 129 (1 |
            // 128), using the _dat suffix. The recursion stops there because 129 is not 1.
            if (rectype == 1)
            {
                return getPath(db, objtype, rectype | 128);
            }
            // When no candidate exists, the last one tried (type name, suffix and .txt) is
            // returned, or for rectype 1 the result of the _dat attempt. The result is never a
            // verdict that the file exists, so callers must check.
            return path;
        }

        // comparators

        // compareSynS compares (alphabetically):
        // 1. the syn_name's only, or
        // 2. if the auth_name's are the same for both, on the syn_name's, else
        // 3. if auth_name for p1 is "*", match, otherwise on the auth_name's
        internal static int compareSynS(PeFactoryObjSynonym p1, PeFactoryObjSynonym p2)
        {
            int j = p1.syn_name.CompareTo(p2.syn_name);
            if (j != 0)
            {
                return j;
            }
            // On equal names, a null authority counts as empty text, and "*" acts as a wildcard
            // only on p1. The function is therefore not symmetric: compareSynS(a, b) can be 0
            // while compareSynS(b, a) is not.
            String a1 = p1.auth_name;
            if (a1 == null)
            {
                a1 = "";
            }
            if (a1.Equals("*"))
            {
                return 0;
            }
            String a2 = p2.auth_name;
            if (a2 == null)
            {
                a2 = "";
            }
            return a1.CompareTo(a2);
        }

        // compareSynA compares (alphabetically):
        // 1. the act_name's only, or
        // 2. if the auth_name's are the same for both, on the act_name's, else
        // 3. if auth_name for p1 is "*", match, otherwise on the auth_name's
        internal static int compareSynA(PeFactoryObjSynonym p1, PeFactoryObjSynonym p2)
        {
            // Same tie rules as compareSynS, but keyed on act_name, so synonyms group by the
            // actual object name.
            int j = p1.act_name.CompareTo(p2.act_name);
            if (j != 0)
            {
                return j;
            }
            String a1 = p1.auth_name;
            if (a1 == null)
            {
                a1 = "";
            }
            if (a1.Equals("*"))
            {
                return 0;
            }
            String a2 = p2.auth_name;
            if (a2 == null)
            {
                a2 = "";
            }
            return a1.CompareTo(a2);
        }
    }

    // code comparator
    internal class PeDBobjeditCompareCode : IComparer<PeFactoryObj>
    {
        public int Compare(PeFactoryObj p1, PeFactoryObj p2)
        {
            // Sorts ascending by code through subtraction. Example: codes 120 and 100 give 20, so
            // the object with code 100 sorts first.
            return p1.mHdr.getCode() - p2.mHdr.getCode();
        }
    }

    // name (alphabetical) comparator
    internal class PeDBobjeditCompareName : IComparer<PeFactoryObj>
    {
        public int Compare(PeFactoryObj p1, PeFactoryObj p2)
        {
            // Orders by header name using String.CompareTo, which is culture-sensitive. The names
            // must not be null.
            return p1.mHdr.getName().CompareTo(p2.mHdr.getName());
        }
    }
    
    // compare objects first by type, then by code
    internal class PeDBobjeditCompareTypeCode : IComparer<PeFactoryObj>
    {
        public int Compare(PeFactoryObj v1, PeFactoryObj v2)
        {
            // Both objects must be PeFactoryObjMetadata, or the cast throws. Sorting groups
            // records by mType and orders each group by code.
            PeFactoryObjMetadata p1 = (PeFactoryObjMetadata)v1;
            PeFactoryObjMetadata p2 = (PeFactoryObjMetadata)v2;
            int d = p1.mType - p2.mType;
            if (d != 0)
            {
                return d;
            }
            return p1.mHdr.getCode() - p2.mHdr.getCode();
        }
    }

    // codechange comparator
    internal class PeDBobjeditCompareCodechange : IComparer<PeFactoryObjCodechange>
    {
        public int Compare(PeFactoryObjCodechange p1, PeFactoryObjCodechange p2)
        {
            // Orders code-change records by old code only, so records that share an old code
            // compare equal and keep no fixed relative order after sorting.
            return p1.old_code - p2.old_code;
        }
    }
        
    // deprecated comparator
    internal class PeDBobjeditCompareDeprecated : IComparer<PeFactoryObjDeprecated>
    {
        public int Compare(PeFactoryObjDeprecated p1, PeFactoryObjDeprecated p2)
        {
            return p1.code - p2.code;
        }
    }

    // synonym comparators
    internal class PeDBobjeditCompareSynonymS : IComparer<PeFactoryObjSynonym>
    {
        public int Compare(PeFactoryObjSynonym p1, PeFactoryObjSynonym p2)
        {
            // Swapping the arguments and negating the result keeps the sort direction but moves
            // the "*" wildcard onto the second argument. A key with authority "*" then compares
            // equal to any synonym with the same syn_name.
            return -PeDBobjeditUtils.compareSynS(p2, p1);
        }
    }

    // areainfo comparator
    internal class PeDBobjeditCompareAreainfo : IComparer<PeFactoryObj>
    {
        public int Compare(PeFactoryObj v1, PeFactoryObj v2)
        {
            PeFactoryObjAreainfo p1 = (PeFactoryObjAreainfo)v1;
            PeFactoryObjAreainfo p2 = (PeFactoryObjAreainfo)v2;
            // Sorts by type, then code, then name, then category, so records that differ only in
            // category still get a fixed order. Both arguments must be PeFactoryObjAreainfo.
            int d = p1.mType - p2.mType;
            if (d != 0)
            {
                return d;
            }
            d = p1.mHdr.getCode() - p2.mHdr.getCode();
            if (d != 0)
            {
                return d;
            }
            d = p1.mHdr.getName().CompareTo(p2.mHdr.getName());
            if (d != 0)
            {
                return d;
            }
            return p1.mCategory.CompareTo(p2.mCategory);
        }
    }

    // areainfo {save,load} code
    internal class PeDBobjeditAreainfo
    {
        // load [in] returns object if successful, otherwise returns null
        //
        internal static PeFactoryObj load(PeDatabaseInfo db, String line)
        {
            // The keyword "areainfo" is optional, and start marks where the four fields begin:
            // code, type name, name and category. Example: "areainfo, <code>, <type>, <name>,
            // <cat>" has 5 tokens with start 1; without the keyword it has 4 tokens with start 0.
            String[] token = PeString.parseLine(line, ",");
            int start = 1;
            if (!PeString.equals(token[0], "areainfo"))
            {
                start = 0;
            }
            // Any other token count rejects the line with null.
            if (token.Length != 4 + start)
            {
                return null;
            }
            int type = PeUtils.nameToType(token[start + 1]);
            if (type == 0)
            {
                return null;
            }
            PeInteger allowed = new PeInteger();
            // macroToCode fills allowed with a bitmask, and the line is rejected when that mask
            // shares no bit with the parsed type.
            int code = PeFactoryDefstring.macroToCode(allowed, token[start]);
            if ((allowed.val & type) == 0)
            {
                return null;
            }
            String name = token[start + 2];
            PeFactoryObjAreainfo p = new PeFactoryObjAreainfo();
            p.mHdr.setName(name);
            // Authority comes from setCode, so a "*" database takes it from the matching code
            // range. The status comes from the database, not from the line.
            PeDBobjeditUtils.setCode(db, type, p, code);
            p.mHdr.setStatus(db.dbStatus);
            p.mType = type;
            p.mCategory = token[start + 3];
            return p;
        }

        // save [in] [out] returns string to append to data file
        //
        internal static String save(PeFactoryObj obj, int opts)
        {
            PeFactoryObjAreainfo p = (PeFactoryObjAreainfo)obj;
            String s = "";
            String comma, fmt;
            // Bit 2 of opts puts each field on a continuation line (comma, backslash, newline and
            // a three-space indent) and ends the record with a blank line. Bit 4 drops the
            // AREAINFO keyword, and bit 1 reaches toMacro.
            if ((opts & 2) == 0)
            {
                comma = ", ";
                fmt = "\n";
            }
            else
            {
                comma = ", \\\n   ";
                fmt = "\n\n";
            }
            if ((opts & 4) == 0)
            {
                String s1 = "areainfo".ToUpper();
                s = s + s1 + ", ";
            }
            // The macro lookup uses the header's type, not mType. Example with opts 0: AREAINFO,
            // 12, <typename>, "N", "C" followed by a newline.
            s = s + PeDBobjeditUtils.toMacro(p.mHdr.getType(), p.mHdr.getCode(), opts);
            s = s + comma;
            s = s + PeUtils.typeToName(p.mType);
            s = s + comma;
            s = s + "\"" + p.mHdr.getName() + "\"";
            s = s + comma;
            s = s + "\"" + p.mCategory + "\"" + fmt;
            return s;
        }
    }
}
