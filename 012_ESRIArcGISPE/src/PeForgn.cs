/*
 * Signatures for constants loaded by dataset name, defaults fillers, method arrays, coordinate
 * methods and horizon builders; PeHorizonFunction is the shape of the horizonGCS and horizonPCS
 * methods below.
 */
namespace ESRI.ArcGIS.PE { 
	internal delegate PeConstants PeGTConstFunction(string datasetName);
	internal delegate int PeGTDefaultsFunction(PeParameter[] parms);
	internal delegate PeArray PeHTMethodArrayFunction();
	internal delegate int PeHTMethodFunction(int num_values, double[] values, int n, double[,] coord);
	internal delegate PeHorizon[] PeHorizonFunction(double[] sph, double[] parm);
	internal delegate int PeMethodFunction(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, int n, double[,] coord, double[] h);
}
