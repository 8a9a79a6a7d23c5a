using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    internal class PeDBobjeditAreaunit
    {
        /// <summary>
        /// Accepts either 3 fields (code, name, factor) or 7 (adding display, plural, abbreviation
        /// and reference code), plus the optional "areaunit" keyword. In the short form the text
        /// fields stay null and the reference code is 0.
        /// </summary>
        internal static PeFactoryObj load(PeDatabaseInfo db, string line)
        {
            string[] strArray = PeString.parseLine(line, ",");
            string str1 = (string)null;
            string str2 = (string)null;
            string str3 = (string)null;
            string str4;
            int num1 = 0;
            int num2 = 1;
            if (!PeString.equals(strArray[0], "areaunit"))
                num2 = 0;
            if (strArray.Length == 3 + num2)
            {
                str4 = strArray[num2 + 2];
            }
            else
            {
                if (strArray.Length != 7 + num2)
                    return (PeFactoryObj)null;
                str4 = strArray[num2 + 2];
                str1 = strArray[num2 + 3];
                str2 = strArray[num2 + 4];
                str3 = strArray[num2 + 5];
                num1 = PeConvert.atoi(strArray[num2 + 6]);
            }
            PeInteger peInteger = new PeInteger();
            int num3 = PeFactoryDefstring.macroToCode(peInteger, strArray[num2]);
            if ((peInteger.val & 67108864) == 0)
                return (PeFactoryObj)null;
            string str5 = strArray[num2 + 1];
            double num4 = PeConvert.atod(str4);
            // The factor must be positive; zero, negative or unparsable text rejects the record.
            if (num4 <= 0.0)
                return (PeFactoryObj)null;
            PeFactoryObjAreaunit areaunit = new PeFactoryObjAreaunit();
            areaunit.mHdr.setName(str5);
            PeDBobjeditUtils.setCode(db, 67108864, areaunit, num3);
            areaunit.mHdr.setStatus(db.dbStatus);
            areaunit.mDisplay = str1;
            areaunit.mPlural = str2;
            areaunit.mAbbr = str3;
            areaunit.mFactor = num4;
            areaunit.mRefcode = num1;
            return (PeFactoryObj)areaunit;
        }

        /// <summary>
        /// Always writes the 7-field form, so a short-form record is saved with its null text
        /// fields written between quotes.
        /// </summary>
        internal static string save(PeFactoryObj obj, int opts)
        {
            PeFactoryObjAreaunit peFactoryObjAreaunit = (PeFactoryObjAreaunit)obj;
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
                string str4 = "areaunit".ToUpper();
                str1 = str1 + str4 + ", ";
            }
            string str5 = ((str1 + PeDBobjeditUtils.toMacro(67108864, peFactoryObjAreaunit.mHdr.getCode(), opts) + str2 + "\"" + peFactoryObjAreaunit.mHdr.getName() + "\"") + str2 + PeConvert.dtoa(peFactoryObjAreaunit.mFactor) + str2 + "\"" + peFactoryObjAreaunit.mDisplay + "\"" + str2 + "\"" + peFactoryObjAreaunit.mPlural + "\"" + str2 + "\"" + peFactoryObjAreaunit.mAbbr + "\"" + str2 + (object)peFactoryObjAreaunit.mRefcode) + str3;
            return str5;
        }
    }
}
