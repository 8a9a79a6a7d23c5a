/*
 * Reads and writes a geographic transformation record: a code macro, a name, two geographic
 * coordinate system macros, a method macro, and any number of parameter name/value pairs. load
 * checks the type of each macro and stores numeric parameters in a 16-slot array at the index
 * PeParmList gives for their code; the value for slot 15 is kept as raw dataset text instead. save
 * writes the fixed fields, then the filled slots in slot order, then the dataset under parameter
 * code 100047, so parameter order in a saved record can differ from the order read.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    internal class PeDBobjeditGeogtran
    {
        /// <summary>
        /// The leading "geogtran" keyword is optional; offset shifts every field index by one when it
        /// is present. Example: "geogtran, code, name, gcs1, gcs2, method" has 6 fields, and
        /// without the keyword 5.
        /// </summary>
        internal static PeFactoryObj load(PeDatabaseInfo db, string line)
        {
            string[] strArray = PeString.parseLine(line, ",");
            int offset = 1;
            if (!PeString.equals(strArray[0], "geogtran"))
                offset = 0;
            // Only a minimum is checked here: the fixed part needs 5 fields after the keyword, and
            // everything past those is parsed as pairs.
            if (strArray.Length < 5 + offset)
                return null;
            PeInteger peInteger = new PeInteger();
            int code = PeFactoryDefstring.macroToCode(peInteger, strArray[offset]);
            if ((peInteger.val & PeDefs.PE_TYPE_GEOGTRAN) == 0)
                return null;
            string name = strArray[offset + 1];
            int geogcs1Code = PeFactoryDefstring.macroToCode(peInteger, strArray[offset + 2]);
            if ((peInteger.val & PeDefs.PE_TYPE_GEOGCS) == 0)
                return null;
            int geogcs2Code = PeFactoryDefstring.macroToCode(peInteger, strArray[offset + 3]);
            if ((peInteger.val & PeDefs.PE_TYPE_GEOGCS) == 0)
                return null;
            int methodCode = PeFactoryDefstring.macroToCode(peInteger, strArray[offset + 4]);
            if ((peInteger.val & PeDefs.PE_TYPE_METHOD) == 0)
                return null;
            string dataset = null;
            // A slot left null means that parameter was not given, and save skips it.
            PeFactoryObjParameter[] peFactoryObjParameterArray = new PeFactoryObjParameter[16];
            for (int index = 0; index < 16; ++index)
                peFactoryObjParameterArray[index] = null;
            int field = offset + 5;
            // Parameters come as name/value pairs after the five fixed fields. An odd trailing
            // name without a value rejects the whole line.
            while (field < strArray.Length)
            {
                if (field + 1 >= strArray.Length)
                    return null;
                int parameterCode = PeFactoryDefstring.macroToCode(peInteger, strArray[field]);
                // Any token in a name position that is not a parameter macro rejects the line.
                if ((peInteger.val & PeDefs.PE_TYPE_PARAMETER) != 0)
                {
                    // A parameter whose type lacks bit 128 rejects the line as well.
                    if ((PeParmList.getType(parameterCode) & 128) == 0)
                        return null;
                    int slot = PeParmList.getIndex(parameterCode);
                    if (slot == 15)
                    {
                        // The dataset value is kept as text without numeric conversion, and a
                        // second dataset pair replaces the first.
                        dataset = strArray[field + 1];
                    }
                    else
                    {
                        double d = PeConvert.atod(strArray[field + 1]);
                        // A repeated parameter overwrites its slot, so the last pair for a given
                        // code wins.
                        peFactoryObjParameterArray[slot] = new PeFactoryObjParameter(parameterCode, d);
                    }
                    field += 2;
                }
                else
                    return null;
            }
            PeFactoryObjGeogtran geogtran = new PeFactoryObjGeogtran();
            geogtran.mHdr.setName(name);
            PeDBobjeditUtils.setCode(db, PeDefs.PE_TYPE_GEOGTRAN, geogtran, code);
            geogtran.mHdr.setStatus(db.dbStatus);
            geogtran.mMacroGeogcs1 = geogcs1Code;
            geogtran.mMacroGeogcs2 = geogcs2Code;
            geogtran.mMacroMethod = methodCode;
            geogtran.mDataset = dataset;
            geogtran.mParams = peFactoryObjParameterArray;
            return geogtran;
        }

        internal static string save(PeFactoryObj obj, int opts)
        {
            PeFactoryObjGeogtran geogtran = (PeFactoryObjGeogtran)obj;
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
                string keyword = "geogtran".ToUpper();
                prefix = prefix + keyword + ", ";
            }
            string line = ((prefix + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_GEOGTRAN, geogtran.mHdr.getCode(), opts)) + delim + "\"" + geogtran.mHdr.getName() + "\"") + delim + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_GEOGCS, geogtran.mMacroGeogcs1, opts) + delim + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_GEOGCS, geogtran.mMacroGeogcs2, opts) + delim + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_METHOD, geogtran.mMacroMethod, opts);
            // Slots are written in index order, so a record read as "B, 2, A, 1" saves A first
            // when A's slot index is lower than B's.
            for (int index = 0; index < 16; ++index)
            {
                if (geogtran.mParams[index] != null)
                {
                    // The name and value are joined by a plain ", " even in the continued layout,
                    // so each pair stays on one line.
                    line = line + delim + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_PARAMETER, geogtran.mParams[index].mCode, opts) + ", " + PeConvert.dtoa(geogtran.mParams[index].mValue);
                }
            }
            if (geogtran.mDataset != null)
            {
                // The dataset text is written unquoted, after the macro for parameter code 100047.
                line = line + delim + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_PARAMETER, 100047, opts) + ", " + geogtran.mDataset;
            }
            string record = line + delim2;
            return record;
        }
    }
}
