using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    internal class PeDBobjeditGeogtran
    {
        /// <summary>
        /// The leading "geogtran" keyword is optional; num1 shifts every field index by one when it
        /// is present. Example: "geogtran, code, name, gcs1, gcs2, method" has 6 fields, and
        /// without the keyword 5.
        /// </summary>
        internal static PeFactoryObj load(PeDatabaseInfo db, string line)
        {
            string[] strArray = PeString.parseLine(line, ",");
            int num1 = 1;
            if (!PeString.equals(strArray[0], "geogtran"))
                num1 = 0;
            if (strArray.Length < 5 + num1)
                return (PeFactoryObj)null;
            PeInteger peInteger = new PeInteger();
            int num2 = PeFactoryDefstring.macroToCode(peInteger, strArray[num1]);
            // Each macro field is checked against the type mask reported in peInteger.val; a wrong
            // type rejects the whole line.
            if ((peInteger.val & 128) == 0)
                return (PeFactoryObj)null;
            string str = strArray[num1 + 1];
            int num3 = PeFactoryDefstring.macroToCode(peInteger, strArray[num1 + 2]);
            if ((peInteger.val & 1) == 0)
                return (PeFactoryObj)null;
            int num4 = PeFactoryDefstring.macroToCode(peInteger, strArray[num1 + 3]);
            if ((peInteger.val & 1) == 0)
                return (PeFactoryObj)null;
            int num5 = PeFactoryDefstring.macroToCode(peInteger, strArray[num1 + 4]);
            if ((peInteger.val & 4096) == 0)
                return (PeFactoryObj)null;
            string str1 = (string)null;
            PeFactoryObjParameter[] peFactoryObjParameterArray = new PeFactoryObjParameter[16];
            for (int index = 0; index < 16; ++index)
                peFactoryObjParameterArray[index] = (PeFactoryObjParameter)null;
            int index1 = num1 + 5;
            // Parameters come as name/value pairs after the five fixed fields. An odd trailing
            // name without a value rejects the whole line.
            while (index1 < strArray.Length)
            {
                if (index1 + 1 >= strArray.Length)
                    return (PeFactoryObj)null;
                int num6 = PeFactoryDefstring.macroToCode(peInteger, strArray[index1]);
                if ((peInteger.val & 32768) != 0)
                {
                    if ((PeParmList.getType(num6) & 128) == 0)
                        return (PeFactoryObj)null;
                    int index2 = PeParmList.getIndex(num6);
                    // Slot 15 holds the dataset name as text instead of a numeric value.
                    if (index2 == 15)
                    {
                        str1 = strArray[index1 + 1];
                    }
                    else
                    {
                        double d = PeConvert.atod(strArray[index1 + 1]);
                        peFactoryObjParameterArray[index2] = new PeFactoryObjParameter(num6, d);
                    }
                    index1 += 2;
                }
                else
                    return (PeFactoryObj)null;
            }
            PeFactoryObjGeogtran geogtran = new PeFactoryObjGeogtran();
            geogtran.mHdr.setName(str);
            PeDBobjeditUtils.setCode(db, 128, geogtran, num2);
            geogtran.mHdr.setStatus(db.dbStatus);
            geogtran.mMacroGeogcs1 = num3;
            geogtran.mMacroGeogcs2 = num4;
            geogtran.mMacroMethod = num5;
            geogtran.mDataset = str1;
            geogtran.mParams = peFactoryObjParameterArray;
            return (PeFactoryObj)geogtran;
        }

        /// <summary>
        /// Bit 2 of opts switches to continuation-line layout with a blank line after the record;
        /// bit 4 omits the leading keyword.
        /// </summary>
        internal static string save(PeFactoryObj obj, int opts)
        {
            PeFactoryObjGeogtran geogtran = (PeFactoryObjGeogtran)obj;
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
                string str4 = "geogtran".ToUpper();
                str1 = str1 + str4 + ", ";
            }
            string str5 = ((str1 + PeDBobjeditUtils.toMacro(128, geogtran.mHdr.getCode(), opts)) + str2 + "\"" + geogtran.mHdr.getName() + "\"") + str2 + PeDBobjeditUtils.toMacro(1, geogtran.mMacroGeogcs1, opts) + str2 + PeDBobjeditUtils.toMacro(1, geogtran.mMacroGeogcs2, opts) + str2 + PeDBobjeditUtils.toMacro(4096, geogtran.mMacroMethod, opts);
            for (int index = 0; index < 16; ++index)
            {
                if (geogtran.mParams[index] != null)
                {
                    str5 = str5 + str2 + PeDBobjeditUtils.toMacro(32768, geogtran.mParams[index].mCode, opts) + ", " + PeConvert.dtoa(geogtran.mParams[index].mValue);
                }
            }
            // The dataset is written last, under parameter code 100047, after the 16 numeric
            // slots, so load puts it back in slot 15.
            if (geogtran.mDataset != null)
            {
                str5 = str5 + str2 + PeDBobjeditUtils.toMacro(32768, 100047, opts) + ", " + geogtran.mDataset;
            }
            string str6 = str5 + str3;
            return str6;
        }
    }
}
