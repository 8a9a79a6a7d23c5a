/*
 * Bundles four parallel sets of state for one object type: a path, a dirty flag and a list each
 * for data, code changes, deprecations and synonyms, along with a load routine and a save routine.
 */
using System.Collections.Generic;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
	internal class PeDBobjeditData
	{
		internal int                    		objtype;
		internal string                 		path_data;
		internal string                 		path_chgs;
		internal string                 		path_deps;
		internal string                 		path_syns;
		internal bool                   		dirty_data;
		internal bool                   		dirty_chgs;
		internal bool                   		dirty_deps;
		internal bool                   		dirty_syns;
		internal List<PeFactoryObj>          	vec_data;
		internal List<PeFactoryObjCodechange>	vec_chgs;
		internal List<PeFactoryObjDeprecated>   vec_deps;
		internal List<PeFactoryObjSynonym>		vec_syns;
		internal PeDBobjeditLoadRtn     		load_rtn;
		internal PeDBobjeditSaveRtn     		save_rtn;
		/// <summary>
		/// Only the type and the two routines come from the caller; every path and list starts null
		/// and every dirty flag false, so no list exists until something assigns it.
		/// </summary>
		internal PeDBobjeditData(int type, PeDBobjeditLoadRtn load, PeDBobjeditSaveRtn save)
		{
			objtype    = type;
			path_data  = null;
			path_chgs  = null;
			path_deps  = null;
			path_syns  = null;
			dirty_data = false;
			dirty_chgs = false;
			dirty_deps = false;
			dirty_syns = false;
			vec_data   = null;
			vec_chgs   = null;
			vec_deps   = null;
			vec_syns   = null;
			load_rtn   = load;
			save_rtn   = save;
		}
	};
}
