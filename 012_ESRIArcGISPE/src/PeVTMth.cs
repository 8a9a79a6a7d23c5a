/*
 * Signatures for a constants loader keyed by dataset name, a defaults filler, and a method over n
 * coordinates and their h values with unit factor, longitude, axis directions and constants.
 */
namespace ESRI.ArcGIS.PE {
	internal delegate PeConstants PeVTConstFunction(string datasetName);
	internal delegate int PeVTDefaultsFunction(PeParameter[] parms);
	internal delegate int PeVTMethodFunction(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm,             
		string dataset_name, int[] iconst, float[] fconst, double[] dconst, int n,              
		double[,] coord, double[] h);
}
