namespace ESRI.ArcGIS.PE
{

using System;

/* internal class PePrjMercatorAuxiliarySphere
 * Mercator_Auxiliary_Sphere projection
   Creates a Mercator projection from an auxiliary sphere latitude.
   The auxiliary sphere latitude type is one of:
   geocentric:	sph, 0
   rectifying:	sph, 1
   authalic:	sph, 2
   conformal:	sph, 3
 */
internal class PePrjMercatorAuxiliarySphere
{
    // static PeProjListEntry vector
    internal static PeProjListEntry vector = new PeProjListEntry(
	43104, "ESRI", "10.1.0",
	"Mercator_Auxiliary_Sphere",
	new PeProjectionFunction(forward),
	new PeProjectionFunction(inverse),
	new PePCSConstFunction(constants));

/* int forward(sph, parm, n_in, coord, iconst, dconst)
   projects the 'n_in' point coordinates in array 'coord' with
   projection parameters 'parm'. The 'sph' is the spherical constants.
   'iconst' and 'dconst' are the integer and double constants
   array lengths. 'sph' is the ellipsoid radius and eccentricity
   parameters.
 */
	internal static int
forward(double[] sph, double[] parm,
int n_in,
double[,] coord,
int[] iconst, double[] dconst)
{
	double a, e;
	PeConstants pc = null;
	double R;
	double[] integr_const = null;
	int lattype;
	bool convert_lat;
	int n_done;
	double[] tphi1 = new double[2];

	// Get auxiliary radius parameter
	a = sph[0];
	e = sph[1];

	// A sphere needs no auxiliary latitude, so the plain Mercator runs with the caller's own
	// radius and constants.
	if (PeMacros.PE_SPHERE(e))
	{
		n_done = PePrjMercator.forward(sph, parm, n_in, coord,
								iconst, dconst);
	}
	else
	{
		// The 0.001 keeps a type stored as, say, 2.9999999 from truncating to 2.
		lattype = (int) (parm[12] + .001);

		// Constants are built here only when the caller passes none; if that fails, 0 points are
		// reported done.
		if (dconst == null)
		{
			pc = constants(sph, parm);
			if (pc == null) return 0;
			dconst = pc.getDvals();
			iconst = pc.getIvals();
		}

		// auxiliary sphere radius is 'a' (parameter)
		integr_const = new double[dconst.Length-2];
		// dconst holds the cosine and scaled radius in slots 0 and 1, and any series coefficients
		// from slot 2 on. For types other than 3 the array has length 2, so this copy is empty.
		Array.Copy(dconst,2,integr_const,0,integr_const.Length);

		switch(lattype)
		{
		case 0: // Geocentric
			R = a;
			convert_lat = false;
			break;
		case 1: // Rectifying
			R = a * Math.Sqrt(1.0 - e);
			convert_lat = false;
			break;
		case 2: // Authalic
			R = PeMath.auth_r(a,e);
			convert_lat = false;
			break;
		case 3: // Conformal
			R = PeMath.auth_r(a,e);
			// The converted latitude goes into this call's own copy of the parameters, so the
			// caller's array keeps the standard parallel it passed.
			parm = (double[])parm.Clone();
			parm[3] = PeMath3.phi_to_beta_wconst(e,parm[3],integr_const);
			convert_lat = true;
			break;
		default:
			R = a;
			convert_lat = false;
			break;
		}

		if (convert_lat)
		{
			// Input latitudes are overwritten in place before projecting.
			for (int i = 0; i < n_in; ++i)
				coord[i,1] = PeMath3.phi_to_beta_wconst(e,
												coord[i,1],integr_const);
		}

		// Zero eccentricity makes PePrjMercator treat R as a sphere radius.
		tphi1[0] = R;
		tphi1[1] = 0;
		n_done = PePrjMercator.forward(tphi1,parm,n_in,
												coord,iconst,dconst);

		if (n_done == 0 && convert_lat)
		{
			// restore the input latitudes on failure
			for (int i = 0; i < n_in; ++i)
				coord[i,1] = 
				  PeMath3.beta_to_phi_wconst(e,coord[i,1],integr_const);
		}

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
	double a, e;
	PeConstants pc = null;
	double R;
	double[] integr_const = null;
	int lattype;
	bool convert_lat;
	int n_done;
	double[] tphi1 = new double[2];

	// Get auxiliary radius parameter
	a = sph[0];
	e = sph[1];

	if (PeMacros.PE_SPHERE(e))
	{
		n_done = PePrjMercator.inverse(sph,parm,n_in,coord,
												iconst,dconst);
	}
	else
	{
		lattype = (int)(parm[12] + .001);

		if (dconst == null)
		{
			pc = constants(sph, parm);
			if (pc == null) return 0;
			dconst = pc.getDvals();
			iconst = pc.getIvals();
		}

		// auxiliary sphere radius is 'a' (parameter)
		integr_const = new double[dconst.Length-2];
		Array.Copy(dconst,2,integr_const,0,integr_const.Length);

		switch(lattype)
		{
		case 0: // Geocentric
			R = a;
			convert_lat = false;
			break;
		case 1: // Rectifying
			R = a * Math.Sqrt(1.0 - e);
			convert_lat = false;
			break;
		case 2: // Authalic
			R = PeMath.auth_r(a,e);
			convert_lat = false;
			break;
		case 3: // Conformal
			R = PeMath.auth_r(a,e);
			parm = (double[])parm.Clone();
			parm[3] = PeMath3.phi_to_beta_wconst(e,parm[3],integr_const);
			convert_lat = true;
			break;
		default:
			R = a;
			convert_lat = false;
			break;
	}

		tphi1[0] = R;
		tphi1[1] = 0;
		n_done = PePrjMercator.inverse(tphi1,parm,n_in,coord,
												iconst,dconst);

		// Latitudes are converted back only when n_done is non-zero.
		if (n_done != 0)
		{
			if (convert_lat)
			{
				for (int i=0; i<n_in; ++i)
					coord[i,1] = PeMath3.beta_to_phi_wconst(e, 
												coord[i,1],integr_const);
			}
		}
	}

	return n_done;
}


/* PeConstants constants(sph, parm)
   calculates the 'iconst' and 'dconst' constant arrays
   using the projection parameters in 'parm'. The 'sph' is the
   spherical constants. Returns the new PeConstants object on success,
   null on failure.
 */
	internal static PeConstants
constants(double[] sph, double[] parm)
{
	PeConstants constants = null;
	int[] iconst = null;
	double[] dconst = null;
	double a, e, lat1;
	double[] integr_const = null;
	int nx, lattype, int_coef_size;

	// Get auxiliary radius parameter
	a = sph[0];
	e = sph[1];
	lat1 = parm[3];
	lattype = (int) (parm[12] + .001);

	// A sphere, like types 0 to 2, needs only the cosine and the scaled radius.
	if (PeMacros.PE_SPHERE(e))
	{
		int_coef_size = 2;
	}
	else
	{
		switch(lattype)
		{
		case 0: // Geocentric
		case 1: // Rectifying
		case 2: // Authalic
			int_coef_size = 2;
			break;
		case 3: // Conformal
			// Type 3 keeps 18 series coefficients after the two leading values.
			int_coef_size = 20;
			break;
		default:
			int_coef_size = 2;
			break;
		}
	}

	// size of iconst array
	nx = 2; 
	iconst = new int[nx];

	// size of dconst array
	dconst = new double[int_coef_size];

	if (iconst == null || dconst == null)
		return null;

	iconst[0] = nx;
	iconst[1] = int_coef_size;
	if (PeMacros.PE_SPHERE(e))
	{
		// Example: lat1 = 0 gives dconst[0] = 1 and dconst[1] = a.
		dconst[0] = Math.Cos(lat1);
		dconst[1] = a*dconst[0];
	}
	else
	{
		switch(lattype)
		{
		case 0: // Geocentric
			dconst[0] = Math.Cos(lat1);
			dconst[1] = a * dconst[0];
			break;
		case 1: // Rectifying
			dconst[0] = Math.Cos(lat1);
			dconst[1] = a * Math.Sqrt(1.0 - e) * dconst[0];
			break;
		case 2: // Authalic
			dconst[0] = Math.Cos(lat1);
			dconst[1] = PeMath.auth_r(a,e) * dconst[0];
			break;
		case 3: // Conformal
			// The coefficients go into dconst from slot 2, the same offset that forward() and
			// inverse() copy them back from.
			integr_const = new double[dconst.Length-2];
			PeMath3.beta_authalic_constants(e, integr_const, 0);
			double beta = PeMath3.phi_to_beta_wconst(e, lat1, integr_const);
			Array.Copy(integr_const,0,dconst,2,integr_const.Length);
			// This cosine is of the converted latitude, matching the latitudes that forward()
			// feeds to the Mercator.
			dconst[0] = Math.Cos(beta);
			dconst[1] = PeMath.auth_r(a,e) * dconst[0];

			break;
		default:
			dconst[0] = Math.Cos(lat1);
			dconst[1] = a * dconst[0];
			break;
		}
	}

	constants = new PeConstants();
	constants.ivals = iconst;
	constants.dvals = dconst;
	return constants;
}

} // End PePrjMercatorAuxiliarySphere
}
