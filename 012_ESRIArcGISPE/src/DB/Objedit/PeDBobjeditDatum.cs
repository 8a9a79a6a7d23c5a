/*
 * Reads and writes one datum record made of a datum code macro, a quoted name and the macro of its
 * spheroid. load takes an optional leading "datum" keyword, needs exactly three fields after it,
 * and returns null unless both macros carry the expected type bits. save writes the same fields
 * back, prefixed by "DATUM" unless bit 4 of opts is set.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    internal class PeDBobjeditDatum
    {
        internal static PeFactoryObj load(PeDatabaseInfo db, string line)
        {
            string[] strArray = PeString.parseLine(line, ",");
            int offset = 1;
            if (!PeString.equals(strArray[0], "datum"))
                offset = 0;
            // Extra or missing fields reject the line, so "datum, CODE, name, SPHEROID" must have
            // exactly 4 parts.
            if (strArray.Length != 3 + offset)
                return null;
            PeInteger peInteger = new PeInteger();
            int code = PeFactoryDefstring.macroToCode(peInteger, strArray[offset]);
            if ((peInteger.val & PeDefs.PE_TYPE_DATUM) == 0)
                return null;
            string name = strArray[offset + 1];
            // The same PeInteger is reused, so its val now holds the spheroid macro's type and no
            // longer the datum's.
            int spheroidCode = PeFactoryDefstring.macroToCode(peInteger, strArray[offset + 2]);
            if ((peInteger.val & PeDefs.PE_TYPE_SPHEROID) == 0)
                return null;
            PeFactoryObjDatum datum = new PeFactoryObjDatum();
            datum.mHdr.setName(name);
            PeDBobjeditUtils.setCode(db, PeDefs.PE_TYPE_DATUM, datum, code);
            datum.mHdr.setStatus(db.dbStatus);
            datum.mMacroSpheroid = spheroidCode;
            return datum;
        }

        internal static string save(PeFactoryObj obj, int opts)
        {
            PeFactoryObjDatum peFactoryObjDatum = (PeFactoryObjDatum)obj;
            string prefix = "";
            string delim;
            string delim2;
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
                string keyword = "datum".ToUpper();
                prefix = prefix + keyword + ", ";
            }
            string line = ((prefix + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_DATUM, peFactoryObjDatum.mHdr.getCode(), opts)) + delim + "\"" + peFactoryObjDatum.mHdr.getName() + "\"") + delim + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_SPHEROID, peFactoryObjDatum.mMacroSpheroid, opts) + delim2;
            return line;
        }
    }
}
