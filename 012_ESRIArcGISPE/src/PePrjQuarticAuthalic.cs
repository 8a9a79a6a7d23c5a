using System;

namespace ESRI.ArcGIS.PE
{
	internal class PePrjQuarticAuthalic
	{
		// sph - sph[0] is the radius of sphere
		// parm - parm[0] = FE, parm[1] = FN, parm[2] = lam0
		// n_in - # of elements in coord
		// coord - input ordinates: coord[0][0] = x = lon, coord[0][1] = y = lat ...
		// iconst - INT used to store the size of dconst array
		// dconst - DOUBLE used to hold pc constants
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int [] iconst, double[] dconst) 
		/* spherical */
		{
		    double R = sph[0];		// Radius of the earth (sphere) 
		    double lam0 = parm[2];	// Longitude of natural origin 
		    double lam,phi;		// Longitude, latitude respectively 
		    double x,y;		// Projected easting, northing 
		    int i, nout = 0;
		    for (i = 0; i < n_in; i++)  {
		        phi = coord[i,1];
		        lam = PeMath.delta(coord[i,0] - lam0);
		        // At phi = 0 and lam = 1 rad this gives x = R and y = 0. At a pole cos(phi) is 0,
		        // so x = 0 and y = ±√2·R.
		        x = R * lam * Math.Cos(phi) / Math.Cos(phi/2);
		        y = 2 * R * Math.Sin(phi/2);
		
		        coord[i,0] = x;
		        coord[i,1] = y;
		
		        nout++;
		    }
		    return nout;
		}
		
		// sph - sph[0] is the radius of sphere
		// parm - parm[0] = FE, parm[1] = FN, parm[2] = lam0
		// n_in - # of elements in coord
		// coord - input ordinates: coord[0][0] = x = lon, coord[0][1] = y = lat ...
		// iconst - INT used to store the size of dconst array
		// dconst - DOUBLE used to hold pc constants
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int [] iconst, double[] dconst) 
		/* spherical */
		{
		    double R = sph[0];		// Radius of the earth (sphere) 
		    double lam0 = parm[2];	// Longitude of natural origin 
		    double lam,phi;		// Longitude, latitude 
		    double x,y,s;		// Projected easting, northing, sine 
		    int i, nout = 0;
		    for (i = 0; i < n_in; i++) {
		        x = coord[i,0];
		        y = coord[i,1];
		
		        // Clamping s to [-1, 1] keeps Asin from returning NaN for northings beyond ±2R.
		        s = y / (2 * R);
		        s = (Math.Abs(s) <= 1.0) ? s : (s > 0) ? 1 : -1;
		        phi = 2 * Math.Asin( s );
		
		        // At a pole cos(phi) is zero, so longitude is undefined; it is set to 0 instead of
		        // dividing by zero.
		        lam = PeMacros.PE_EQ(Math.Abs(phi),Math.PI/2) ? 0 : x / R * ( Math.Cos(phi/2) / Math.Cos(phi) );
		
		        coord[i,1] = phi;
		        coord[i,0] = PeMath.delta(lam + lam0);
		
		        nout++;
		    }
		    return nout;
		}
		
		internal static PeProjListEntry vector = new PeProjListEntry(43022, "ESRI", "10.1.0", "Quartic_Authalic", forward, inverse, null);
	}
}
