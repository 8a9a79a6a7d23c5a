/*
 * Builds the Cassini horizons and registers them with parameter defaults and pole facts. On the
 * sphere, horizonGCS gives a thin excluded strip along the equator covering the 180° of longitude
 * centred opposite the central meridian. On the ellipsoid it gives an inclusive box reaching 45°
 * either side of the central meridian, from pole to pole. Both cases set a replication code chosen
 * from the central meridian. horizonPCS gives a projected box on the sphere. On the ellipsoid it
 * projects the ±45° meridians from pole to pole after setting parm[2] to 0 in the caller's array.
 */
using System;


namespace ESRI.ArcGIS.PE {


/*
 * Cassini horizon functions
 */


internal class PeHznCassini {

internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
{
	const double Pi = Math.PI;
	const double epsln4 = 2.0e-7;
	PeHorizon[] hznptr = null;
	double a = sph[0];
	double es = sph[1];
	double clong = parm[2];

	double op_left, op_right, op_top, op_bottom;
	int crossm;

	/* convert to -180<=x<=180 */
	clong = PeMath.delta (clong);

	// The two branches choose replication codes the opposite way. On the sphere a positive central
	// meridian inside 90 degrees gives 1. On the ellipsoid a meridian beyond 135 degrees east gives
	// 2.
	if (PeMacros.PE_SPHERE (es)) {
		if (PeMacros.PE_ABS(clong) < 0.5 * Pi) {
		   if (clong >= 0.0)
		      crossm = 1;
		   else
			  crossm = 2;
		}
		else
		   crossm = 3;
	   // For clong ≥ 0 the strip runs from clong−270° to clong−90°; otherwise it runs from
	   // clong+90° to clong+270°. In both cases it is widened by 2e-7 on every side. For example,
	   // clong 30° gives −240° to −60°, centred on −150°.
	   if (clong >= 0.0) {
			  op_left = clong - 1.5 * Pi - epsln4;
			  op_bottom = - epsln4;
			  op_right = clong - 0.5 * Pi + epsln4;
			  op_top = epsln4;
		   }
		else {
			  op_left = clong + 0.5 * Pi - epsln4;
			  op_bottom = - epsln4;
			  op_right = clong + 1.5 * Pi + epsln4;
			  op_top = epsln4;
		   }

		hznptr = new PeHorizon[1];
		if (hznptr != null) {
		   hznptr[0] = new PeHorizon();
		   hznptr[0].nump        = 1;
		   hznptr[0].kind        = (int)PeDefs.PE_HORIZON_POLY;
		   hznptr[0].inclusive   = (int)PeDefs.PE_HORIZON_EXCLUSIVE;
		   hznptr[0].replicate   = crossm;
		   hznptr[0].size        = 5;
		   hznptr[0].coord = new double [hznptr[0].size, 2];
		   if (hznptr[0].coord != null) {
		      hznptr[0].coord [0, 0] = op_left;
		      hznptr[0].coord [0, 1] = op_bottom;
		      hznptr[0].coord [1, 0] = op_left;
		      hznptr[0].coord [1, 1] = op_top;
		      hznptr[0].coord [2, 0] = op_right;
		      hznptr[0].coord [2, 1] = op_top;
		      hznptr[0].coord [3, 0] = op_right;
		      hznptr[0].coord [3, 1] = op_bottom;
		      hznptr[0].coord [4, 0] = op_left;
		      hznptr[0].coord [4, 1] = op_bottom;
		      }
		   else {
			  hznptr = null;
			  }
		   }
		}
	else {
		double quart_pi = Pi/4.0;
		op_left = clong - quart_pi;
		op_bottom = - 0.5 * Pi;
		op_right = clong + quart_pi;
		op_top = 0.5 * Pi;

		// A |clong| up to 135° gives 3. Beyond that, an east meridian gives 2 and a west one gives
		// 1.
		if (PeMacros.PE_ABS(clong) <= Pi - quart_pi)
		   crossm = 3;
		else if (clong > quart_pi)
		   crossm = 2;
		else
		   crossm = 1;

		/* ellipsoid */
		hznptr = new PeHorizon[1];
		if (hznptr != null) {
		   hznptr[0] = new PeHorizon();
		   hznptr[0].nump        = 1;
		   hznptr[0].kind        = (int)PeDefs.PE_HORIZON_POLY;
		   hznptr[0].inclusive   = (int)PeDefs.PE_HORIZON_INCLUSIVE;
		   hznptr[0].replicate   = crossm;
		   // Only the lower-left and upper-right corners are stored.
		   hznptr[0].size        = 2;
		   hznptr[0].coord = new double [hznptr[0].size, 2];
		   if (hznptr[0].coord != null) {
		      hznptr[0].coord [0, 0] = op_left;
		      hznptr[0].coord [0, 1] = op_bottom;
		      hznptr[0].coord [1, 0] = op_right;
		      hznptr[0].coord [1, 1] = op_top;
		      }
		   else {
			  hznptr = null;
			  }
		   }
		}

	return (hznptr);
}


internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
{
	const double Pi = Math.PI;
	const double d2r = 0.017453292519943295;
	PeHorizon[] hznptr = null;
	double a = sph[0];
	double f = sph[1];
	double k0 = parm[5];
	double central_mer = parm[6];

	if (PeMacros.PE_SPHERE (f)) {
		/*
		 * Sphere: make a rectangle bounding the Earth.
		 */
		hznptr = new PeHorizon[1];
		if (hznptr != null) {
		   hznptr[0] = new PeHorizon();
		   hznptr[0].nump        = 1;
		   hznptr[0].kind        = (int)PeDefs.PE_HORIZON_POLY;
		   hznptr[0].inclusive   = (int)PeDefs.PE_HORIZON_INCLUSIVE;
		   hznptr[0].replicate   = (int)PeDefs.PE_HORIZON_REPLICATE_NONE;
		   hznptr[0].size        = 2;
		   hznptr[0].coord = new double [hznptr[0].size, 2];
		   if (hznptr[0].coord != null) {
		      // x spans ±a·π/2·k0 and y spans a·(±π − parm[6])·k0. With a = 1, k0 = 1 and parm[6]
		      // = 0, that is x ±1.5708 and y ±3.1416.
		      hznptr[0].coord [0, 0] = a * -0.5 * Pi * k0;
		      hznptr[0].coord [0, 1] = a * ( -Pi - central_mer) * k0 ;
		      hznptr[0].coord [1, 0] = a * 0.5 * Pi * k0;
		      hznptr[0].coord [1, 1] = a * ( Pi - central_mer) * k0;
		      }
		   else {
			  hznptr = null;
			  }
		   }
		}
	else {
		/*
		 * Ellipsoid: build the horizon as a series of points along the
		 * geographic horizon, then project them.
		 */
		int i, j, hw;
		int ncorners;
		double step = 0.1;  /* degrees */
		double geo_tol;
		double latc;

		// 0.1° steps give 3601 points: the north pole, 1799 points down longitude 45°, the south
		// pole, 1799 points up longitude −45°, and a copy of the first.
		ncorners = (int)(360.0 / step + 0.5) + 1;
		
		hznptr = new PeHorizon[1];
		if (hznptr != null) {
		   hznptr[0] = new PeHorizon();
		   hznptr[0].nump        = 1;
		   hznptr[0].kind        = (int)PeDefs.PE_HORIZON_POLY;
		   hznptr[0].inclusive   = (int)PeDefs.PE_HORIZON_INCLUSIVE;
		   hznptr[0].replicate   = (int)PeDefs.PE_HORIZON_REPLICATE_NONE;
		   hznptr[0].size        = ncorners;
		   hznptr[0].coord = new double [hznptr[0].size, 2];
		   if (hznptr[0].coord != null) {
		      geo_tol = step*d2r;
		      hw = (int)(180.0 / step + 0.5);
		      hznptr[0].coord [0, 0] = 0.0;
		      hznptr[0].coord [0, 1] = 0.5 * Pi;
		      for (i = 1; i < hw; i++) {
			  	 latc = 0.5 * Pi - i * geo_tol;
			  	 hznptr[0].coord [i, 0] = 0.25 * Pi;
			  	 hznptr[0].coord [i, 1] = latc;
		      	}
		      j = hw;
		      hznptr[0].coord [j, 0] = 0.0;
		      hznptr[0].coord [j, 1] = -0.5 * Pi;
		      j++;
		      for (i = 1; i < hw; i++) {
			  	 latc = -0.5 * Pi + i * geo_tol;
			  	 hznptr[0].coord [j, 0] = -0.25 * Pi;
			  	 hznptr[0].coord [j, 1] = latc;
		      	 j++;
		      	}
		      hznptr[0].coord [j, 0] = hznptr[0].coord [0, 0];
		      hznptr[0].coord [j, 1] = hznptr[0].coord [0, 1];
		      
		      /*
		       * Project the horizon points with a zero central meridian.
		       */
		      parm[2] = 0.0;
		      // The outline is projected in the array it was built in. The caller's parm[2] stays
		      // 0 after this call.
		      j = PePrjCassini.forward (sph, parm, hznptr[0].size, hznptr[0].coord, null, null);
		      }
		   else {
			  hznptr = null;
			  }
		   }
	}

	return (hznptr);
}


/// <summary>
/// Fills the five parameter slots this projection uses, including the scale factor, and returns
/// that count.
/// </summary>
internal static int defaults (PeParameter[] parms)
{
	parms [(int)PeDefs.PE_PARM_X0] = PeParmList.getParameter (PeParameterDefs.PE_PAR_FALSE_EASTING);
	parms [(int)PeDefs.PE_PARM_Y0] = PeParmList.getParameter (PeParameterDefs.PE_PAR_FALSE_NORTHING);
	parms [(int)PeDefs.PE_PARM_K0] = PeParmList.getParameter (PeParameterDefs.PE_PAR_SCALE_FACTOR);
	parms [(int)PeDefs.PE_PARM_LAMC] = PeParmList.getParameter (PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
	parms [(int)PeDefs.PE_PARM_PHIC] = PeParmList.getParameter (PeParameterDefs.PE_PAR_LATITUDE_OF_ORIGIN);
	return (5);
}


internal static int pcsinfo (PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
{
	double f = sph[1];
	// On the sphere both poles lie on the edge and the whole world is covered. On the ellipsoid
	// both poles lie inside and the whole world is not covered.
	if (PeMacros.PE_SPHERE (f)) {
		pcsinfo.north_pole_location          = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
		pcsinfo.south_pole_location          = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
		pcsinfo.is_entire_world              = true;
	} else {
		pcsinfo.north_pole_location          = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
		pcsinfo.south_pole_location          = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
		pcsinfo.is_entire_world              = false;
	}
	pcsinfo.north_pole_geometry          = (int)PePCSInfo.POLE_GEOMETRY.POINT;
	pcsinfo.south_pole_geometry          = (int)PePCSInfo.POLE_GEOMETRY.POINT;
	pcsinfo.is_horizon_convex_hull       = true;
	pcsinfo.is_central_meridian_vertical = true;
	// The central meridian from parm[2] is divided by ang, the angular unit passed in.
	pcsinfo.central_meridian             = parm [2] / ang;
	return (0);
}

/* Cassini horizon structure */
internal static PeHorzListEntry vector = new PeHorzListEntry (PeProjectionDefs.PE_PRJ_CASSINI, new PeHorizonFunction (horizonGCS), new PeHorizonFunction (horizonPCS), null, null, new PePCSDefaultsFunction (defaults), new PePCSInfoFunction (pcsinfo));
} /* PeHznCassini */

} // namespace ESRI.ArcGIS.PE
