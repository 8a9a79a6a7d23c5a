using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    internal class PeDBobjeditDatum
    {
        /// <summary>
        /// Exactly three fields are required (code, name, spheroid), plus the optional "datum"
        /// keyword; any other count returns null.
        /// </summary>
        internal static PeFactoryObj load(PeDatabaseInfo db, string line)
        {
            string[] strArray = PeString.parseLine(line, ",");
            int num1 = 1;
            if (!PeString.equals(strArray[0], "datum"))
                num1 = 0;
            if (strArray.Length != 3 + num1)
                return (PeFactoryObj)null;
            PeInteger peInteger = new PeInteger();
            int num2 = PeFactoryDefstring.macroToCode(peInteger, strArray[num1]);
            if ((peInteger.val & 32) == 0)
                return (PeFactoryObj)null;
            string str = strArray[num1 + 1];
            int num3 = PeFactoryDefstring.macroToCode(peInteger, strArray[num1 + 2]);
            // The third field must be a spheroid macro; its code is stored, not the spheroid
            // itself.
            if ((peInteger.val & 2048) == 0)
                return (PeFactoryObj)null;
            PeFactoryObjDatum datum = new PeFactoryObjDatum();
            datum.mHdr.setName(str);
            PeDBobjeditUtils.setCode(db, 32, datum, num2);
            datum.mHdr.setStatus(db.dbStatus);
            datum.mMacroSpheroid = num3;
            return (PeFactoryObj)datum;
        }

        /// <summary>
        /// Writes the same field order that load reads, so a saved line loads back into an equal
        /// datum.
        /// </summary>
        internal static string save(PeFactoryObj obj, int opts)
        {
            PeFactoryObjDatum peFactoryObjDatum = (PeFactoryObjDatum)obj;
            string str1 = "";
            string str2;
            string str3;
            if ((opts & 2) == 0)
            {
                str2 = ", ";
                str3 = "\n";
            }
            else
            {
                str2 = ", \\\n   ";
                str3 = "\n\n";
            }
            if ((opts & 4) == 0)
            {
                string str4 = "datum".ToUpper();
                str1 = str1 + str4 + ", ";
            }
            string str5 = ((str1 + PeDBobjeditUtils.toMacro(32, peFactoryObjDatum.mHdr.getCode(), opts)) + str2 + "\"" + peFactoryObjDatum.mHdr.getName() + "\"") + str2 + PeDBobjeditUtils.toMacro(2048, peFactoryObjDatum.mMacroSpheroid, opts) + str3;
            return str5;
        }
    }
}
