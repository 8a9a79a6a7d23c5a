/*
 * Implements the Position_Vector datum transformation by handing both forward and inverse calls to
 * the Bursa-Wolf routines after flipping the sign of parameters 3, 4 and 5. The registration entry
 * below ties the forward, inverse and defaults functions together under code 9606.
 */
using ESRI.ArcGIS.PE;
namespace ESRI.ArcGIS.PE {
class PeMthPositionVector {

internal static PeMethListEntry vector =new PeMethListEntry(9606,
				"EPSG", 
				"7.8.4", 
				"Position_Vector", 
				new PeMethodFunction(forward), new PeMethodFunction(inverse),
				null,
				new PeGTDefaultsFunction(defaults));

internal static int forward (PeGeogtran geogtran,double[] sph1,double[] sph2,double[] parm,int n,double[,] coord,double[] h) {
	int err;
	// Works on a 16-slot copy so the caller's parm array keeps its signs; parm must hold at least
	// 16 values or the copy loop throws.
	double[] zparm = new double[16];

	for (int i=0;i<16;i++) {
		zparm[i]=parm[i];
	}
	
	/* reverse the sign of some parms*/
	zparm[3] = -zparm[3];
	zparm[4] = -zparm[4];
	zparm[5] = -zparm[5];

	// Passes on whatever error code the Bursa-Wolf forward call returns.
	err= PeMthBursaWolf.forward (geogtran,sph1,sph2,zparm,n,coord,h);
	return err;
}
internal static int inverse (PeGeogtran geogtran,double[] sph1,double[] sph2,double[] parm,int n,double[,] coord,double[] h) {
	double[] zparm = new double[16];
	int i;
	int err;

	for (i=0;i<16;i++) {
		zparm[i]=parm[i];	
	}
	// Applies the same sign flip as forward, so the two directions stay paired around the shared
	// Bursa-Wolf math.
	zparm[3] = -zparm[3];
	zparm[4] = -zparm[4];
	zparm[5] = -zparm[5];
	err = PeMthBursaWolf.inverse (geogtran, sph1, sph2,zparm, n, coord, h);
	return err;
	}
internal static int defaults(PeParameter[] parms) {
	// Fills only slots 0 to 6, so parms must have room for seven entries; the method always
	// returns 0.
	parms[0]= PeParmList.getParameter(100040);
	parms[1]= PeParmList.getParameter(100041);
	parms[2]= PeParmList.getParameter(100042);
	parms[3] = PeParmList.getParameter(100043);
	parms[4] = PeParmList.getParameter(100044);
	parms[5] = PeParmList.getParameter(100045);
	parms[6] = PeParmList.getParameter(100046);
	return 0;

	}
}
}
