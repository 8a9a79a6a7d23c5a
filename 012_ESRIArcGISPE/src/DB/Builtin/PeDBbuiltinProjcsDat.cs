/*
 * Exposes three static arrays through getters that return the array references themselves, so
 * element changes made by one caller are visible to every other caller.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	internal partial class PeDBbuiltinProjcsDat 
	{
	  private static PeDBbuiltinProjcs[] list;
	  private static int[] pcodes;
	  private static double[] pvalues;
	  internal static PeDBbuiltinProjcs[] getList()
	  {
	    return list;
	  }
	  internal static int[] getPcodes()
	  {
	    return pcodes;
	  }
	  internal static double[] getPvalues()
	  {
	    return pvalues;
	  }
	} // eof class PeDBbuiltinProjcsDat
} // eof namespace
