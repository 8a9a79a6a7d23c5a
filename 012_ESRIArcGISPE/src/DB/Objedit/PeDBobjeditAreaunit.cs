/*
 * Reads and writes one comma-separated area-unit record for the object-edit database. load accepts
 * an optional leading "areaunit" keyword and then either a short form (code macro, name, factor)
 * or a long form that adds display name, plural, abbreviation and reference code. It returns null
 * on any other field count, on a macro of the wrong type, or on a factor that is not positive.
 * save always writes the long form, so a short record comes back with empty quoted strings and a
 * reference code of 0, because C# concatenates null strings as empty.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    internal class PeDBobjeditAreaunit
    {
        internal static PeFactoryObj load(PeDatabaseInfo db, string line)
        {
            string[] strArray = PeString.parseLine(line, ",");
            string display = null;
            string plural = null;
            string abbr = null;
            string factorText;
            int refcode = 0;
            int offset = 1;
            if (!PeString.equals(strArray[0], "areaunit"))
                offset = 0;
            // With the keyword, the short form "areaunit, CODE, name, factor" has 4 fields and the
            // long form has 8; without the keyword they have 3 and 7.
            if (strArray.Length == 3 + offset)
            {
                factorText = strArray[offset + 2];
            }
            else
            {
                if (strArray.Length != 7 + offset)
                    return null;
                factorText = strArray[offset + 2];
                display = strArray[offset + 3];
                plural = strArray[offset + 4];
                abbr = strArray[offset + 5];
                refcode = PeConvert.atoi(strArray[offset + 6]);
            }
            PeInteger peInteger = new PeInteger();
            int code = PeFactoryDefstring.macroToCode(peInteger, strArray[offset]);
            // macroToCode reports the macro's object type through peInteger.val, and a macro whose
            // type bits lack the area-unit flag rejects the line.
            if ((peInteger.val & PeDefs.PE_TYPE_AREAUNIT) == 0)
                return null;
            string name = strArray[offset + 1];
            double factor = PeConvert.atod(factorText);
            if (factor <= 0.0)
                return null;
            PeFactoryObjAreaunit areaunit = new PeFactoryObjAreaunit();
            areaunit.mHdr.setName(name);
            PeDBobjeditUtils.setCode(db, PeDefs.PE_TYPE_AREAUNIT, areaunit, code);
            areaunit.mHdr.setStatus(db.dbStatus);
            areaunit.mDisplay = display;
            areaunit.mPlural = plural;
            areaunit.mAbbr = abbr;
            areaunit.mFactor = factor;
            areaunit.mRefcode = refcode;
            return areaunit;
        }

        internal static string save(PeFactoryObj obj, int opts)
        {
            PeFactoryObjAreaunit peFactoryObjAreaunit = (PeFactoryObjAreaunit)obj;
            string prefix = "";
            string delim;
            string delim2;
            // Bit 2 of opts switches to a continued layout: fields are joined by a
            // backslash-newline and the record is followed by a blank line.
            if ((opts & 2) == 0)
            {
                delim = ", ";
                delim2 = "\n";
            }
            else
            {
                delim = ", \\\n   ";
                delim2 = "\n\n";
            }
            if ((opts & 4) == 0)
            {
                string keyword = "areaunit".ToUpper();
                prefix = prefix + keyword + ", ";
            }
            string line = ((prefix + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_AREAUNIT, peFactoryObjAreaunit.mHdr.getCode(), opts) + delim + "\"" + peFactoryObjAreaunit.mHdr.getName() + "\"") + delim + PeConvert.dtoa(peFactoryObjAreaunit.mFactor) + delim + "\"" + peFactoryObjAreaunit.mDisplay + "\"" + delim + "\"" + peFactoryObjAreaunit.mPlural + "\"" + delim + "\"" + peFactoryObjAreaunit.mAbbr + "\"" + delim + peFactoryObjAreaunit.mRefcode) + delim2;
            return line;
        }
    }
}
