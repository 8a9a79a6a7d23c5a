/*
 * Reads and writes one comma-separated text line that describes an HVCOORDSYS factory object. load
 * splits the line, checks the type bits of each macro and builds a PeFactoryObjHVCoordsys. save
 * writes such an object back in the same field order: code macro, quoted name, horizontal coordsys
 * macro, then vertical coordsys macro.
 */
using System;
namespace ESRI.ArcGIS.PE.DB.Objedit
{
	/// <exclude/>
	internal class PeDBobjeditHVCoordsys
	{
		/////////////////////////////////////////////////////////////////////////////
		/////////////////////////////////////////////////////////////////////////////

		internal static PeFactoryObj load (PeDatabaseInfo db, string line)
		{
			string [] subline = PeString.parseLine (line, ",");

			// The leading keyword is optional, so argv is the offset of the four data fields:
			// "HVCOORDSYS, M, name, G, V" has five parts and argv 1, while "M, name, G, V" has
			// four parts and argv 0.
			int argv = 1;
			if (!PeString.equals (subline [0], PeDefs.PE_NAME_HVCOORDSYS))
				argv = 0;

			if (subline.Length != 4 + argv)
				return null;
			PeInteger code = new PeInteger ();
			int macro_code = PeFactoryDefstring.macroToCode (code, subline [argv + 0]);
			if ((code.val & PeDefs.PE_TYPE_HVCOORDSYS) == 0)
				return null;
			string name = subline [argv + 1];
			// code is reused for every macro lookup, so each type test reads the bits left by the
			// lookup just before it.
			int macro_coordsys = PeFactoryDefstring.macroToCode (code, subline [argv + 2]);
			// A macro value of zero or less skips the type test, so an unresolved horizontal part
			// is still accepted.
			if (macro_coordsys > 0 && (code.val & (PeDefs.PE_TYPE_GEOGCS | PeDefs.PE_TYPE_PROJCS)) == 0)
				return null;
			int macro_vertcs = PeFactoryDefstring.macroToCode (code, subline [argv + 3]);
			if (macro_vertcs > 0 && (code.val & PeDefs.PE_TYPE_VERTCS) == 0)
				return null;

			PeFactoryObjHVCoordsys obj = new PeFactoryObjHVCoordsys ();
			obj.mHdr.setName (name);
			PeDBobjeditUtils.setCode (db, PeDefs.PE_TYPE_HVCOORDSYS, obj, macro_code);
			obj.mHdr.setStatus (db.dbStatus);
			obj.mMacroCoordsys = macro_coordsys;
			obj.mMacroVertcs = macro_vertcs;
			return obj;
		}

		internal static string save (PeFactoryObj obj, int opts)
		{
			PeFactoryObjHVCoordsys t_obj = (PeFactoryObjHVCoordsys) obj;
			string str = "";
			string delim, eol;
			// Bit 2 of opts switches to one field per backslash-continued line with a blank line
			// after the record, and bit 4 leaves out the leading keyword.
			if ((opts & 2) == 0) {
				delim = ", ";
				eol = "\n";
			} else {
				delim = ", \\\n   ";
				eol = "\n\n";
			}
			if ((opts & 4) == 0) {
				string cmd_str = PeDefs.PE_NAME_HVCOORDSYS.ToUpper ();
				str += cmd_str + ", ";
			}
			str +=
				PeDBobjeditUtils.toMacro (PeDefs.PE_TYPE_HVCOORDSYS, t_obj.mHdr.getCode (), opts) + delim + 
				"\"" + t_obj.mHdr.getName () + "\"" + delim + 
				PeDBobjeditUtils.toMacro (PeDefs.PE_TYPE_GEOGCS | PeDefs.PE_TYPE_PROJCS, t_obj.mMacroCoordsys, opts) + delim + 
				PeDBobjeditUtils.toMacro (PeDefs.PE_TYPE_VERTCS, t_obj.mMacroVertcs, opts) + eol;

			return str;
		}
	}
}
