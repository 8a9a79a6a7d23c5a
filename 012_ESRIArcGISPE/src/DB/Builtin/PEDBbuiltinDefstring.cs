/*
 * Presents the definition tables for all listed object types as one flat list of definition-string
 * objects. Each lookup walks the table list in its declared order. That order fixes both the
 * indices that index hands out and which table wins when several could match. Matching entries are
 * turned into new PeFactoryObjDefstring objects named by their macro.
 */
using System;

using ESRI.ArcGIS.PE;


namespace ESRI.ArcGIS.PE.DB.Builtin
{
	class PeDBbuiltinDefstring
	{
		/// <summary>
		/// Angular and linear units share the PE_U_ prefix, so a name search can pass through both
		/// tables.
		/// </summary>
		private static PeDBbuiltinDefTableEntry[] list = new PeDBbuiltinDefTableEntry[]
		{ 
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_GEOGCS,   "PE_GCS_",     PeDBbuiltinGeogcsDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_PROJCS,   "PE_PCS_",     PeDBbuiltinProjcsDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_VERTCS,   "PE_VCS_",     PeDBbuiltinVertcsDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_GEOXYZCS,"PE_XYZ_",     PeDBbuiltinGeoxyzcsDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_HVCOORDSYS,   "PE_HVC_",     PeDBbuiltinHVCoordsysDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_DATUM,    "PE_D_",       PeDBbuiltinDatumDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_VDATUM,    "PE_VERTD_",   PeDBbuiltinVDatumDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_GEOGTRAN,    "PE_GT_",      PeDBbuiltinGeogtranDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_VERTTRAN,    "PE_VT_",      PeDBbuiltinVerttranDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_ANGUNIT,  "PE_U_",       PeDBbuiltinAngunitDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_LINUNIT,  "PE_U_",       PeDBbuiltinLinunitDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_AREAUNIT, "PE_AU_",      PeDBbuiltinAreaunitDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_PRIMEM,    "PE_PM_",      PeDBbuiltinPrimemDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_SPHEROID,   "PE_S_",       PeDBbuiltinSpheroidDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_METHOD,"PE_MTH_",     PeDBbuiltinMethodDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_HTMETHOD, "PE_HTMTH_",   PeDBbuiltinHTMethodDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_VTMETHOD, "PE_VTMTH_",   PeDBbuiltinVTMethodDef.getList()),
			new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_PROJECTION,  "PE_PRJ_",     PeDBbuiltinProjectionDef.getList()),
		    new PeDBbuiltinDefTableEntry(PeDefs.PE_TYPE_PARAMETER,  "PE_PAR_",     PeDBbuiltinParameterDef.getList())
		};
		
		/// <summary>
		/// A null entry gives null, so the searches can pass a failed lookup straight through.
		/// </summary>
		private static PeFactoryObjDefstring toObj(int type, PeDBbuiltinDefEntry e)
		{
		   if (e == null) return null;
		
		   PeFactoryObjDefstring obj = new PeFactoryObjDefstring();
		   obj.mHdr.setName(e.macro);
		   obj.type = type;
		   obj.code = e.code;
		   return obj;
		}
		
		internal static int count()
		{
		   int size = 0;
		   for (int i=0; i<list.Length; i++)
		      size += list[i].entries.Length;
		   return size;
		}
		
		/// <summary>
		/// Treats the tables as one concatenated list. With tables of 3 and 5 entries, n = 4 skips
		/// the first table (n becomes 1) and returns entry 1 of the second. An n at or past the
		/// total gives null.
		/// </summary>
		internal static PeFactoryObjDefstring index(int n)
		{
		   if (n < 0) return null;
		
		   for (int i=0; i<list.Length; i++)
		   {
		      if (n < list[i].entries.Length)
		         return toObj(list[i].type, list[i].entries[n]);
		      n -= list[i].entries.Length;
		   }
		   return null;
		}
		
		/// <summary>
		/// Codes of zero or below are rejected. Only the first table whose type matches is
		/// searched, and its result is returned even when null, without trying later tables.
		/// </summary>
		private static PeFactoryObjDefstring search(int type, int code)
		{
		   if (code <= 0) return null;
		
		   for (int n=0; n<list.Length; n++)
		   {
		      if (type != list[n].type) continue;
		      PeDBbuiltinDefEntry entry = list[n].findByInt(code);
		      return toObj(list[n].type, entry);
		   }
		   return null;
		}
		
		private static PeFactoryObjDefstring search(String name)
		{
		   if (name == null) return null;
		
		   for (int i=0; i<list.Length; i++)
		   {
		      // Tables whose prefix fails PeString.equalsLen2 against the name are skipped. A
		      // table that passes but lacks the macro lets the scan continue, so the first table
		      // that holds the macro wins.
		      if (PeString.equalsLen2(name, list[i].prefix) == false) continue;
		      PeDBbuiltinDefEntry entry = list[i].findByMacro(name);
		      if (entry == null) continue;
		      return toObj(list[i].type, entry);
		   }
		   return null;
		}
		
		/// <summary>
		/// Key types other than DB_KEY_TYPECODE and DB_KEY_NAME give null. The key must be of the
		/// class that matches keytype, or the cast throws.
		/// </summary>
		internal static PeFactoryObjDefstring search(PeDatabaseKey key, int keytype)
		{
		   if (keytype == PeDatabase.DB_KEY_TYPECODE)
		   {
		      PeDatabaseKeyTypeCode tcodekey = (PeDatabaseKeyTypeCode)key;
		      return search(tcodekey.type, tcodekey.code);
		   }
		   if (keytype == PeDatabase.DB_KEY_NAME)
		   {
		      PeDatabaseKeyName tnamekey = (PeDatabaseKeyName)key;
		      return search(tnamekey.name);
		   }
		   return null;
		}
	}
}
