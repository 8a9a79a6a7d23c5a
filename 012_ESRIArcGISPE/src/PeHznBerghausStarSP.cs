/*
 * Builds the five geographic horizons of the south-polar Berghaus Star. There is one excluded slit
 * per cut meridian, at the central meridian and ±72° and ±144° from it. Each slit runs from the
 * equator up one side to the north pole and back down the other, with the two sides 2e-7 radian
 * apart, and has 722 points at 0.25° steps. Replication follows the sign of each cut longitude,
 * and a longitude within 2e-7 of zero counts as both sides.
 */
using System;


namespace ESRI.ArcGIS.PE {


/*
 * Berghaus Star horizon functions, south polar aspect
 */


internal class PeHznBerghausStarSP {

/*-------------------------------------------------------*/
internal static PeHorizon[] horizonGCS(double[]  sph, double[] parm)

{
	const double Pi = Math.PI;
	PeHorizon[] hznptr = null;

	double a;
	double central = parm [(int)PeDefs.PE_PARM_LAMC];
	double d2r = 0.017453292519943295;

	double geo_tol = 0.25;

	double lon_radian;
	double[] lon_sector = new double[5];
	int i;
	int[] replicate = new int[5];

	/* normalize the central meridian */
	central = PeMath.delta (central);

	/* find the first longitude of each sector */
	lon_sector [0] = PeMath.delta (central);
	lon_sector [1] = PeMath.delta (central+72.0*d2r);
	lon_sector [2] = PeMath.delta (central+-72.0*d2r);
	lon_sector [3] = PeMath.delta (central+144.0*d2r);
	lon_sector [4] = PeMath.delta (central+-144.0*d2r);

	for (i = 0; i < 5; i++) {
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
		hznptr [i] = new PeHorizon();
		hznptr[i].nump        = 5;
		hznptr[i].kind        = (int)PeDefs.PE_HORIZON_POLY;
		hznptr[i].inclusive   = (int)PeDefs.PE_HORIZON_EXCLUSIVE;
		hznptr[i].replicate   = replicate[i];
		hznptr[i].size        = (int)(90.0/geo_tol + 0.5) * 2 + 2;
		hznptr[i].coord = new double [hznptr[i].size, 2];
		if (hznptr[i].coord != null)
		    {
		    int j,k;
		    int jlmt;

		    jlmt = (int)(90.0/geo_tol + 0.5);

		    hznptr[i].coord[0, 0] = lon_sector[i];
		    hznptr[i].coord[0, 1] = 0.0;

		    lon_radian = lon_sector[i] - 2.0e-7;	/* subtract a small bit to seperate sectors */

		    j = 1; k = 1;
		    while (j < jlmt)
				{
				hznptr[i].coord[k, 0] = lon_radian;
				// Latitudes rise by 0.25° per point, from 0.25° to 89.75°, before the pole point.
				hznptr[i].coord[k, 1] = (double)j*a;
				j ++;
				k ++;
				}

		    hznptr[i].coord[k, 0] = lon_radian;
		    hznptr[i].coord[k, 1] = 0.5*Pi;
		    k ++;

		    lon_radian = lon_sector[i] + 2.0e-7;	/* add a small bit to seperate sectors */

		    j = 0;
		    while (j < jlmt)
				{
				hznptr[i].coord[k, 0] = lon_radian;
				// The descent starts again at the pole latitude and stops at 0.25°. The closing
				// point then repeats the start on the equator.
				hznptr[i].coord[k, 1] = 0.5*Pi - (double)j*a;
				j ++;
				k ++;
				}

		    hznptr[i].coord[k, 0] = lon_sector[i];
		    hznptr[i].coord[k, 1] = 0.0;
		    }
			else
			{
			hznptr = null;
			break;
		    }
			}
	}

	return (hznptr);
}


} /* PeHznBerghausStarSP */

} // namespace ESRI.ArcGIS.PE
