namespace ESRI.ArcGIS.PE
{
	class PeConfigTbl
	{
		//////////////////////////////////////////////////////////////
		// Internal data structures
		//////////////////////////////////////////////////////////////

		// Config setup

		internal static string		mobile_name		= "<none>";
		internal static string		cfg_file		= "<none>";

		// 'do' section flags

		internal static bool		do_mobile		= false;
		internal static bool		do_chgs			= true;
		internal static bool		do_macs			= true;
		internal static bool		do_deps			= true;
		internal static bool		do_defs			= true;
		internal static bool		do_syns			= true;
		internal static bool		do_objnames		= true;
		internal static bool		do_areanames	= true;
		internal static bool		do_horizons		= true;
		internal static bool		do_areainfo		= true;
		internal static bool		do_descriptions	= true;
		internal static bool		do_codelists	= true;
		internal static bool		do_predefines	= true;
		internal static bool		do_notations	= true;
		internal static bool		do_objedit		= true;

		// 'cull' section flags and code lists

		internal static bool		cull_gcs		= false;
		internal static bool		cull_vcs		= false;
		internal static bool		cull_geo		= false;
		internal static bool		cull_hvc		= false;
		internal static bool		cull_dat		= false;
		internal static bool		cull_vdt		= false;
		internal static bool		cull_ang		= false;
		internal static bool		cull_lin		= false;
		internal static bool		cull_pri		= false;
		internal static bool		cull_sph		= false;
		/// <summary>
		/// Null here is distinct from an empty array, so readers must check for null before taking
		/// Length or indexing.
		/// </summary>
		internal static string[]	mth_codes		= null;
		internal static string[]	htm_codes		= null;
		internal static string[]	vtm_codes		= null;
		internal static string[]	prj_codes		= null;
	}// eoc
}// eons ESRI.ArcGIS.PE
