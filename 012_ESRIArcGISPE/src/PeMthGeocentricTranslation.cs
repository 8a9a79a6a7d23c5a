/*
 * Shifts geographic points from one ellipsoid to another by a three-parameter geocentric
 * translation, overwriting coord (longitude in column 0, latitude in column 1) and the optional
 * heights in place. forward goes from ellipsoid sph1 to Cartesian, adds the shift and comes back
 * on ellipsoid sph2. inverse follows the same path backwards from sph2, subtracting the shift.
 * defaults names the three shift parameters that parm[0], parm[1] and parm[2] hold.
 */
namespace ESRI.ArcGIS.PE
{
/* PeMthGeocentricTranslation.cs
   this file defines the following class:
   PeMthGeocentricTranslation
 */

/* PeMthGeocentricTranslation class
   geocentric translation geographic transformation method
 */
internal class PeMthGeocentricTranslation
{
	internal static int
forward(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm,  int n,
 double[,] coord, double[] h)
{
int i;
double a1, e1, a2, e2, lon, lat, ht;
double x, y, z;
double lat2, lon2, h2;
double x1, y1, z1;
double dx, dy, dz;
// These holders first receive the Cartesian X, Y and Z from curv_to_cart, then cart_to_curv
// refills them with latitude, longitude and height.
PeDouble phi = new PeDouble();
PeDouble lam = new PeDouble();
PeDouble hgt = new PeDouble();

	a1 = sph1[0];
	e1 = sph1[1];
	a2 = sph2[0];
	e2 = sph2[1];

   dx = parm[0];
   dy = parm[1];
   dz = parm[2];

	for(i=0; i<n; i++)
	{
		lat = coord[i,1];
		lon = coord[i,0];
		// A null h means zero ellipsoidal height for every point, and then no height is written
		// back.
		ht  = h != null ? h[i] : 0.0;

		PeMath.curv_to_cart(a1,e1,lat,lon,ht,phi,lam,hgt);
		x = phi.val; y = lam.val; z = hgt.val;

		x1 = x + dx;
		y1 = y + dy;
		z1 = z + dz;

		PeMath.cart_to_curv(a2,e2,x1,y1,z1,phi,lam,hgt);
		lat2 = phi.val; lon2 = lam.val; h2 = hgt.val;

		// Latitude is clamped to ±PE_PI2 and longitude passes through PeMath.delta before each
		// overwrites the input.
		coord[i,1] = lat2 > PeDefs.PE_PI2 ? PeDefs.PE_PI2 :
					 lat2 < -PeDefs.PE_PI2 ? -PeDefs.PE_PI2 : lat2;
		coord[i,0] = PeMath.delta(lon2);
		if (h != null)
			h[i] = h2;
	}

	// Every point is processed, so the count returned is always n.
	return n;

}

	internal static int
inverse(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm,  int n,
 double[,] coord, double[] h)
{
int i;
double a1, e1, a2, e2, lon, lat, ht;
double x, y, z;
double lat1=0.0, lon1=0.0, h1=0.0;
double x1=0.0, y1=0.0, z1=0.0;
double dx, dy, dz;
PeDouble phi = new PeDouble();
PeDouble lam = new PeDouble();
PeDouble phi_res = new PeDouble();
PeDouble lam_res = new PeDouble();
PeDouble hgt = new PeDouble();
PeDouble hgt_res = new PeDouble();


	a1 = sph1[0];
	e1 = sph1[1];
	a2 = sph2[0];
	e2 = sph2[1];

   dx = parm[0];
   dy = parm[1];
   dz = parm[2];

	for(i=0; i<n; i++)
	{
		lat = coord[i,1];
		lon = coord[i,0];
		ht  = h != null ?  h[i] : 0.0;

		// The inverse starts on sph2 and ends on sph1, the mirror of forward.
		PeMath.curv_to_cart(a2,e2,lat,lon,ht,phi,lam,hgt);
		x1 = phi.val; y1 = lam.val; z1 = hgt.val;

		x = x1 - dx;
		y = y1 - dy;
		z = z1 - dz;

		PeMath.cart_to_curv(a1,e1,x,y,z,phi_res,lam_res,hgt_res);
		lat1 = phi_res.val; lon1 = lam_res.val; h1 = hgt_res.val;

		coord[i,1] = lat1 > PeDefs.PE_PI2 ? PeDefs.PE_PI2 :
					 lat1 < -PeDefs.PE_PI2 ? -PeDefs.PE_PI2 : lat1;
		coord[i,0] = PeMath.delta(lon1);
		if (h != null)
			h[i] = h1;
	}

	return n;

}

/* int defaults(parms)
   returns default parameter list for geocentric translation method
 */
internal static int
defaults(PeParameter[] parms)
{
	parms[0] = PeParmList.getParameter(100040);
	parms[1] = PeParmList.getParameter(100041);
	parms[2] = PeParmList.getParameter(100042);
	return 3;
}


/* static PeMethListEntry vector
   Defines the geocentric translation method object
 */
internal static PeMethListEntry vector = new PeMethListEntry(
	9603, "EPSG", "7.8.4",
	"Geocentric_Translation",
	new PeMethodFunction(forward),
	new PeMethodFunction(inverse),
	null,
	new PeGTDefaultsFunction(defaults));

} // End PeMthGeocentricTranslation
}
