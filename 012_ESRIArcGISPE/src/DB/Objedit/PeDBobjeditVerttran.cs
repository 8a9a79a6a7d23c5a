/*
 * Parses one comma-separated database line into a vertical transformation factory object, and
 * turns such an object back into that text form. load reads fixed macro fields, checks each one's
 * type, then collects optional parameter pairs. It rejects the whole line by returning null. save
 * writes the same field order, adding parameters and then the dataset.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
	class PeDBobjeditVerttran
	{
		internal static PeFactoryObj load(PeDatabaseInfo db, String line)
		{
			String[] fields = PeString.parseLine(line, ",");
			// Offset for an optional leading keyword: 1 if the first field is "verttran", else 0.
			// Every later index adds it, so "verttran,A,B,C,D,E,F" needs at least 7 fields.
			int verttran = 1;

			if (!PeString.equals(fields[0], "verttran"))
				verttran = 0;
			if (fields.Length < 6 + verttran)
				return null;

			PeInteger type = new PeInteger();
			int horiz = PeFactoryDefstring.macroToCode(type, fields[verttran]);
			if ((type.val & PeDefs.PE_TYPE_VERTTRAN) == 0)
				return null;
			String name = fields[verttran + 1];

			int coordsys = PeFactoryDefstring.macroToCode(type, fields[verttran + 2]);
			// A code of zero or less skips the type check.
			if (coordsys > 0 && (type.val & PeDefs.PE_TYPE_COORDSYS) == 0)
				return null;

			int vertcs1 = PeFactoryDefstring.macroToCode(type, fields[verttran + 3]);
			if ((type.val & PeDefs.PE_TYPE_VERTCS) == 0)
				return null;

			int vertcs2 = PeFactoryDefstring.macroToCode(type, fields[verttran + 4]);
			if ((type.val & PeDefs.PE_TYPE_VERTCS) == 0)
				return null;

			int vtMethod = PeFactoryDefstring.macroToCode(type, fields[verttran + 5]);
			if ((type.val & PeDefs.PE_TYPE_VTMETHOD) == 0)
				return null;

			String dataset  = null;
			PeFactoryObjParameter[] parms = new PeFactoryObjParameter[16];
			for (var i = 0; i < 16; i++ )
				parms[i] = null;
			// Trailing fields are read as parameter-macro/value pairs, advancing two at a time. A
			// macro with no value after it returns null.
			int j = verttran + 6;
			while (j < fields.Length) {
				int parm = PeFactoryDefstring.macroToCode(type, fields[j]);
				if ((type.val & PeDefs.PE_TYPE_PARAMETER) != 0) {
					if ((PeParmList.getType(parm) & 524288) == 0)
						return null;
					else
{
					    int k = PeParmList.getIndex(parm);
					    if (j + 1 >= fields.Length)
						    return null;
                        // Slot 15 holds the dataset name as raw text instead of a number, so
                        // parms[15] stays null.
                        if (k == 15)
						    dataset = fields[j + 1];
                        else
{
						    double value = PeConvert.atod(fields[j + 1]);
						    parms[k] = new PeFactoryObjParameter(parm, value);
}}
					j += 2;
				}
				else
					return null;
			}
			PeFactoryObjVerttran obj = new PeFactoryObjVerttran();
			obj.mHdr.setName(name);
			PeDBobjeditUtils.setCode(db, PeDefs.PE_TYPE_VERTTRAN, obj, horiz);
			obj.mHdr.setStatus(db.dbStatus);
			obj.mMacroCoordsys = coordsys;
			obj.mMacroVertcs1 = vertcs1;
			obj.mMacroVertcs2 = vertcs2;
			obj.mMacroVTMethod = vtMethod;
			obj.mDataset = dataset;
			obj.mParams = parms;
			return obj;
		}
		internal static String save(PeFactoryObj obj, int opts)
		{
		    PeFactoryObjVerttran S = (PeFactoryObjVerttran)obj;
		    String  ret = "";
		    String    prefix1, sep;
		    // Bit 2 of opts gives multi-line output with backslash continuations and a blank line
		    // after the record. Bit 4 omits the leading keyword.
		    if ((opts & 2) == 0)
			{    prefix1 = ", ";   sep = "\n";    }
		    else
			{    prefix1 = ", \\\n   ";    sep = "\n\n";    }
		    if ((opts & 4) == 0)
		    {
			    String prefix = "verttran".ToUpper();
			    ret += prefix + ", ";
		    }
		    ret += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_VERTTRAN, S.mHdr.getCode(), opts) + prefix1 +
		      "\"" + S. mHdr.getName() + "\"" + prefix1 +
		      PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_COORDSYS, S.mMacroCoordsys, opts) + prefix1 +
		      PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_VERTCS, S.mMacroVertcs1, opts) + prefix1 +
		      PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_VERTCS, S.mMacroVertcs2, opts) + prefix1 +
		      PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_VTMETHOD, S.mMacroVTMethod, opts);
		    // Only filled slots are written, in index order. The dataset, if any, comes last under
		    // parameter code 100047.
		    for (int p = 0; p < 16; p++)
			if (S.mParams[p] != null)
		{	ret += prefix1 + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_PARAMETER, S.mParams[p].mCode, opts) + ", " +
			    PeConvert.dtoa(S.mParams[p].mValue);
		}
		if (S.mDataset != null)
		{
		ret += prefix1 + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_PARAMETER, 100047, opts) + ", " + S.mDataset;
		}
		    ret += sep;
		    return ret;

		}
	}
}
