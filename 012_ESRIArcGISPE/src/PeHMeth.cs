/*
 * Signatures for a projected system's defaults, info and constants routines; the first two match
 * the defaults and pcsinfo methods below.
 */
namespace ESRI.ArcGIS.PE {
	internal delegate int PePCSDefaultsFunction(PeParameter[] parms);
	internal delegate int PePCSInfoFunction(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm);
	internal delegate PeConstants PePCSConstFunction(double[] sph, double[] parm);
}
