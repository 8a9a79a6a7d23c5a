/*
 * Signature for a projection routine that works on n coordinate pairs, given spheroid values,
 * parameters and integer and double constants.
 */
namespace ESRI.ArcGIS.PE { 
	internal delegate int PeProjectionFunction(double[] sph, double[] parm, int n, double[,] coord, int[] iconst, double[] dconst);
}
