namespace ESRI.ArcGIS.PE
{

using System;

/* PePrjCrasterParabolic.cs
 * Craster_Parabolic projection
 */
internal class PePrjCrasterParabolic
{
    // static PeProjListEntry vector
    internal static PeProjListEntry vector = new PeProjListEntry(
	43046, "ESRI", "10.1.0",
	"Craster_Parabolic",
	new PeProjectionFunction(forward),
	new PeProjectionFunction(inverse),
	new PePCSConstFunction(constants));

    /* int forward(sph, parm, n_in, coord, iconst, dconst)
   projects the 'n_in' point coordinates in array 'coord' with
   projection parameters 'parm'. The 'sph' is the spherical constants.
   'iconst' and 'dconst' are the integer and double constants
   array lengths.
   Returns 'n_in' on success with projected coordinates in 'coord'.
 */
	internal static int
forward(double[] sph, double[] parm,
int n_in,
double[,] coord,
int[] iconst, double[] dconst)
{
	double x, y, lon, lat;
	PeConstants pc = null;
	double R, lon0;
	int n_done,i;
	double k0, k1;

	R  = sph[0];  /* get sphere radius */
	lon0 = parm[2];  // PROJECTION_CENTER_LONGITUDE

	if (dconst == null)
	{
		pc = constants(sph, parm);
		if (pc == null)
			return 0;
		dconst = pc.getDvals();
		iconst = pc.getIvals();
	}
	k0 = dconst[0];
	k1 = dconst[1];

	n_done = 0;
	// Every point counts as done; no input is rejected.
	for (i=0; i<n_in; ++i)
	{
		// delta wraps the difference from the central meridian back into range.
		lon = PeMath.delta(coord[i,0]-lon0);
		lat = coord[i,1];
		// Example with R = 1 at lat = 0: the bracket is 2·1 − 1 = 1, so x = 0.9772·lon and y = 0.
		x = k0 * lon*(2 * Math.Cos(2.0/3.0 * lat) - 1);
		y = k1 * Math.Sin(1.0/3.0 * lat);

		coord[i,0] = x;
		coord[i,1] = y;
		n_done++;
	}
	return n_done;
}


/* int inverse(sph, parm, n_in, coord, iconst, dconst)
   performs the inverse projection on the the 'n_in' points
   in the 'coord' array with projection parameters 'parm'.
   See forward() for more details.
 */
	internal static int
inverse(double[] sph, double[] parm,
int n_in,
double[,] coord,
int[] iconst,
double[] dconst)
{
	double x, y, lon, lat;
	PeConstants pc = null;
	double R, temp, lon0;
	int n_done,i;
	double k0, k1;

	R  = sph[0];  /* get sphere radius */
	lon0 = parm[2];  // PROJECTION_CENTER_LONGITUDE

	if (dconst == null)
	{
		pc = constants(sph, parm);
		if (pc == null)
			return 0;
		dconst = pc.getDvals();
		iconst = pc.getIvals();
	}
	k0 = dconst[0];
	k1 = dconst[1];

	n_done = 0;
	for (i=0; i<n_in; ++i)
	{
		x = coord[i,0];
		y = coord[i,1];

		// If |y| exceeds k1, Asin returns NaN, and that NaN is stored as the latitude while the
		// point still counts as done.
		lat = Math.Asin(y/k1) * 3;
		// At the poles cos(π/3) = 0.5 makes the bracket zero, so the longitude divides by zero.
		temp = x/(k0* (2 * Math.Cos(2.0/3.0 * lat) - 1));
		lon = temp;
		coord[i,0] = PeMath.delta(lon + lon0);
		coord[i,1] = lat;
		n_done++;
	}
	return n_done;
}


/* PeConstants constants(sph, parm)
   calculates the 'iconst' and 'dconst' constant arrays
   using the projection parameters in 'parm'. The 'sph' is the
   spherical constants. Returns the new PeConstants object.
 */
	internal static PeConstants
constants(double[] sph, double[] parm)
{
	PeConstants pc = new PeConstants();
	double R = sph[0];
	int nx;
	// These are √(3/π) and √(3π); their product is 3. With R = 1 they are k0 and k1 unchanged.
	double sqrt_3_over_pi = 0.9772050238058398;
	double sqrt_3_pi = 3.0699801238394655;

	/* size of iconst array */
	nx = 2; 
	int[] iconst = new int[nx];

	/* size of dconst array */
	nx = 2; 
	double[] dconst = new double[nx];

	iconst[0] = 2;
	iconst[1] = 2;
	dconst[0] = R * sqrt_3_over_pi; 
	dconst[1] = R * sqrt_3_pi;

	pc.ivals = iconst;
	pc.dvals = dconst;
	return pc;
}

} // End PePrjCrasterParabolic
}
