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

			int argv = 1;
			if (!PeString.equals (subline [0], TNPOConst.akpe_HVCOORDSYS))
				argv = 0;

			if (subline.Length != TNPOConst.pe_DEFLINE_nArgvs[TNPOConst.peTYPE_HVCOORDSYS] + argv)
				return null;
			PeInteger code = new PeInteger ();
			int macro_code = PeFactoryDefstring.macroToCode (code, subline [argv + TNPOConst.pe_DEFLINE_code]);
			if ((code.val & TNPOConst.pe_FactoryTerm_fHVCS) == 0)
				return null;
			string name = subline [argv + TNPOConst.pe_DEFLINE_name];
			int macro_coordsys = PeFactoryDefstring.macroToCode (code, subline [argv + TNPOConst.pe_DEFLINE_coordsys]);
			if (macro_coordsys > 0 && (code.val & (TNPOConst.pe_FactoryTerm_fGCS | TNPOConst.pe_FactoryTerm_fPCS)) == 0)
				return null;
			int macro_vertcs = PeFactoryDefstring.macroToCode (code, subline [argv + TNPOConst.pe_DEFLINE_vertcs]);
			if (macro_vertcs > 0 && (code.val & TNPOConst.pe_FactoryTerm_fVCS) == 0)
				return null;

			PeFactoryObjHVCoordsys obj = new PeFactoryObjHVCoordsys ();
			obj.mHdr.setName (name);
			PeDBobjeditUtils.setCode (db, TNPOConst.pe_FactoryTerm_fHVCS, obj, macro_code);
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
			if ((opts & 2) == 0) {
				delim = ", ";
				eol = "\n";
			} else {
				delim = ", \\\n   ";
				eol = "\n\n";
			}
			if ((opts & 4) == 0) {
				string cmd_str = TNPOConst.akpe_HVCOORDSYS.ToUpper ();
				str += cmd_str + ", ";
			}
			str +=
				PeDBobjeditUtils.toMacro (TNPOConst.pe_FactoryTerm_fHVCS, t_obj.mHdr.getCode (), opts) + delim + 
				"\"" + t_obj.mHdr.getName () + "\"" + delim + 
				PeDBobjeditUtils.toMacro (TNPOConst.pe_FactoryTerm_fGCS | TNPOConst.pe_FactoryTerm_fPCS, t_obj.mMacroCoordsys, opts) + delim + 
				PeDBobjeditUtils.toMacro (TNPOConst.pe_FactoryTerm_fVCS, t_obj.mMacroVertcs, opts) + eol;

			return str;
		}
	}
}
