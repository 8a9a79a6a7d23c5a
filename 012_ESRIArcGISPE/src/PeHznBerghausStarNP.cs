/*
 * Builds the horizons of the north-polar Berghaus Star. horizonGCS returns five excluded slits,
 * one per cut meridian. Each slit runs from the equator down one side to the south pole and back
 * up the other, with the two sides 2e-7 radian apart, and gets a replication flag from the sign of
 * its cut longitude. horizonPCS traces the whole star outline as one inclusive polygon, cut by
 * cut. It then projects the polygon after writing central meridian 0 and latitude π/2 into the
 * caller's parm array.
 */
using System;


namespace ESRI.ArcGIS.PE {


/*
 * Berghaus Star horizon functions, north polar aspect
 */


internal class PeHznBerghausStarNP {

/*-------------------------------------------------------*/
internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)

{
	const double Pi = Math.PI;
	PeHorizon[] hznptr = null;

	/*
	 * For northern aspect Berghaus star, do the north polar aspect of the azim. equidistant
	 * and partition it into 5 sectors.
	 */
	double central = parm [(int)PeDefs.PE_PARM_LAMC];
	double d2r = 0.017453292519943295;

	double geo_tol = 0.25;

	double[] lon_sector = new double[5];
	double lon_radian;
	double a;
	int i;
	int[] replicate = new int[5];

	/* normalize the central meridian */
	central = PeMath.delta (central);

	/* find the first longitude of each sector */
	lon_sector [0] = PeMath.delta (central+36.0*d2r);
	lon_sector [1] = PeMath.delta (central+-36.0*d2r);
	lon_sector [2] = PeMath.delta (central+108.0*d2r);
	lon_sector [3] = PeMath.delta (central+-108.0*d2r);
	lon_sector [4] = PeMath.delta (central+180.0*d2r);

	for (i = 0; i < 5; i++) {
	    // A cut within 2e-7 of longitude 0 replicates to both sides; otherwise a positive
	    // longitude replicates right and a negative one left.
	    if (PeMacros.PE_ABS (lon_sector[i]) <= 2.0E-7)
			replicate [i] = (int)PeDefs.PE_HORIZON_REPLICATE_BOTH;
	    else if (lon_sector[i] > 0.0)
			replicate [i] = (int)PeDefs.PE_HORIZON_REPLICATE_RIGHT;
	    else
			replicate [i] = (int)PeDefs.PE_HORIZON_REPLICATE_LEFT;
	}

	hznptr = new PeHorizon[5];
	if (hznptr != null) {
		a = geo_tol*d2r;
		for (i = 0; i < 5; i++) {
			hznptr[i] = new PeHorizon();
			hznptr[i].nump        = 5;
			hznptr[i].kind        = (int)PeDefs.PE_HORIZON_POLY;
			hznptr[i].inclusive   = (int)PeDefs.PE_HORIZON_EXCLUSIVE;
			hznptr[i].replicate   = replicate[i];
			// 0.25° steps give jlmt 360 and size 722. That is the start point, 359 steps down at
			// +2e-7, the pole, 360 points back up at −2e-7 (the first at the pole latitude again),
			// and a closing point.
			hznptr[i].size        = (int)(90.0/geo_tol + 0.5) * 2 + 2;
			hznptr[i].coord = new double [hznptr[i].size, 2];
			if (hznptr[i].coord != null) {
		    	int j,k;
		    	int jlmt;

		    	jlmt = (int)(90.0/geo_tol + 0.5);
		    	hznptr[i].coord[0, 0] = lon_sector[i];
		    	hznptr[i].coord[0, 1] = 0.0;
		    	lon_radian = lon_sector[i] + 2.0e-7;	/* add a small bit to seperate sectors */
		    	j = 1; k = 1;
		    	while (j < jlmt) {
					hznptr[i].coord[k, 0] = lon_radian;
					hznptr[i].coord[k, 1] = -(double)j*a;
					j ++;
					k ++;
		    	}
		    	hznptr[i].coord[k, 0] = lon_radian;
		    	hznptr[i].coord[k, 1] = -0.5*Pi;
		    	k++;
		    	lon_radian = lon_sector[i] - 2.0e-7;	/* subtract a small bit to seperate sectors */
		    	j = 0;
		    	while (j < jlmt) {
					hznptr[i].coord[k, 0] = lon_radian;
					hznptr[i].coord[k, 1] = -0.5*Pi + (double)j*a;
					j ++;
					k ++;
		    	}
		    	hznptr[i].coord[k, 0] = lon_sector[i];
		    	hznptr[i].coord[k, 1] = 0.0;
	    	} else {
					hznptr = null;
					break;
		    	}
		}
	}

	return (hznptr);
}

internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)

{
	const double Pi = Math.PI;
	PeHorizon[] hznptr = null;
	double d2r = 0.017453292519943295;
	double geo_tol = 0.25;	/* step in degrees */
	double start_lon_geo = 2.0E-7;	/* small offset to separate the sectors */

	int col_index;
	int size;
	int j, i;
	double[] lon_rect = new double[5];
	double[] lon_sector = new double[5];
	double a1_lat, a1_lon;

	lon_sector [0] = -36.0*d2r;
	lon_rect [0] = 0.0*d2r;
	lon_sector [1] = -108.0*d2r;
	lon_rect [1] = -72.0*d2r;
	lon_sector [2] = -180.0*d2r;
	lon_rect [2] = -144.0*d2r;
	lon_sector [3] = 108.0*d2r;
	lon_rect [3] = 144.0*d2r;
	lon_sector [4] = 36.0*d2r;
	lon_rect [4] = 72.0*d2r;

	// Each of the 5 sectors writes 1 + 359 + 1 + 359 = 720 points, and one closing point follows:
	// 11 + 10·359 = 3601.
	size = 11 + 10 * ((int)(90.0 / geo_tol + 0.5) - 1);
	a1_lat = d2r * geo_tol;

	hznptr = new PeHorizon[1];
	if (hznptr != null) {
		hznptr[0] = new PeHorizon();
		hznptr[0].nump        = 1;
		hznptr[0].kind        = (int)PeDefs.PE_HORIZON_POLY;
		hznptr[0].inclusive   = (int)PeDefs.PE_HORIZON_INCLUSIVE;
		hznptr[0].replicate   = (int)PeDefs.PE_HORIZON_REPLICATE_NONE;
		hznptr[0].size        = size;
		hznptr[0].coord = new double [hznptr[0].size, 2];
		if (hznptr[0].coord != null) {
			// A sector starts at the south pole at its lon_rect longitude. It climbs
			// lon_sector+2e-7 to 0.25° short of the equator, touches (lon_sector, 0), and descends
			// lon_sector−2e-7. The final point repeats the first pole point.
			for (i = col_index = 0; i < 5; i++) {
			    a1_lon     = -0.5 * Pi;
			    hznptr[0].coord [col_index, 0] = lon_rect [i];
			    hznptr[0].coord [col_index, 1] = a1_lon;
			    col_index ++;
			    for (j = 1; j <= (int)(90.0 / geo_tol + 0.5) - 1; j++) {
					a1_lon = -0.5 * Pi + (j * a1_lat);
					hznptr[0].coord [col_index, 0] = PeMath.delta (lon_sector[i] + start_lon_geo);
					hznptr[0].coord [col_index, 1] = a1_lon;
					col_index ++;
			    	}
			    hznptr[0].coord [col_index, 0] = lon_sector[i];
			    hznptr[0].coord [col_index, 1] = 0.0;
			    col_index ++;
			    for (j = 1; j <= (int)(90.0 / geo_tol + 0.5) - 1; j++) {
					a1_lon = -j * a1_lat;
					hznptr[0].coord [col_index, 0] = PeMath.delta (lon_sector[i] - start_lon_geo);
					hznptr[0].coord [col_index, 1] = a1_lon;
					col_index ++;
				}
			}
			a1_lon     = -0.5*Pi;
			hznptr[0].coord [col_index, 0] = lon_rect[0];
			hznptr[0].coord [col_index, 1] = a1_lon;
		}
		} /* hzn not null */

	/* project the outline in the north polar aspect */
	parm[(int)PeDefs.PE_PARM_LAMC] = 0.0;
	// The caller's parm array keeps central meridian 0 and origin latitude π/2 after this call.
	parm[(int)PeDefs.PE_PARM_PHIC] = 0.5 * Pi ;
	if (hznptr != null) {
		i = PePrjBerghausStar.forward (sph, parm, hznptr[0].size, hznptr[0].coord, null, null);
	}

	return (hznptr);

}


} /* PeHznBerghausStarNP */

} // namespace ESRI.ArcGIS.PE
