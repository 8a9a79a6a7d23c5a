/*
 * Registers a Unit_Change transformation, code 109601, whose forward and inverse leave every
 * coordinate untouched and report all n points as done, while defaults sets no parameters and
 * returns 0.
 */
using ESRI.ArcGIS.PE;
namespace ESRI.ArcGIS.PE {
class PeMthUnitChange {

internal static PeMethListEntry vector =new PeMethListEntry(109601,
				"EPSG", 
				"7.8.4", 
				"Unit_Change", 
				new PeMethodFunction(forward), new PeMethodFunction(inverse),
				null,
				new PeGTDefaultsFunction(defaults));

internal static int forward (PeGeogtran geogtran,double[] sph1,double[] sph2,double[] parm,int n,double[,] coord,double[] h) {
	return n;
}
internal static int inverse (PeGeogtran geogtran,double[] sph1,double[] sph2,double[] parm,int n,double[,] coord,double[] h) {
	return n;
}

internal static int defaults(PeParameter[] parms) {
	return 0;
	}
}
}
