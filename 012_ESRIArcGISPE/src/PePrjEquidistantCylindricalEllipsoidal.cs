using System;
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Equidistant cylindrical projection on an ellipsoid. parm[2] is the origin longitude and
	/// parm[3] the standard parallel, despite the variable names k0 and lam0 being swapped.
	/// </summary>
	internal class PePrjEquidistantCylindricalEllipsoidal
	{

		/// <summary>Performs the forward transformation from geographic space to 
		/// projected space.  
		/// </summary>
		/// <param name="sph">Ellipsoid.  Input.
		/// </param>
		/// <param name="parm">Parameter array.  Input.
		/// </param>
		/// <param name="n_in">Number of value pairs.  Input.
		/// </param>
		/// <param name="coord">Coordinate value pairs.  Input and output.
		/// </param>
		/// <param name="iconst">Integer constants.  Input.  If null, the library
		/// will call the constants function for this map projection to 
		/// obtain constants.  Otherwise this argument is the same as the 
		/// output from the constants function.
		/// </param>
		/// <param name="dconst">Floating point constants.  Input.  If null, the 
		/// library will call the constants function for this map projection
		/// to obtain constants.  Otherwise this argument is the same as
		/// the output from the constants function.
		/// </param>
		/// <returns>Number of value pairs forward transformed.
		/// </returns>
		internal static int forward(double[] sph, double[] parm, 
			int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			//
			// Foward equidistant cylindrical ellipsoidal projection function
			//

			PeConstants pc = null;
			double a;		// Ellipsoid semimajor axis
			double es;		// Ellipsoid First Eccentricity Squared
			double lam0;	// Standard parallel
			double R;
			double x;		// Projected X coordinate
			double y;		// Projected Y coordinate
			int i;
			double lam;		// Longitude
			double phi;		// Latitude
			double kva = 0;
			double p = 0;
			double k0;		// Origin longitude
			double[] rvals = new double[18];  // Rectifying constant array

			a = sph[0];
			es = sph[1];
			k0 = parm[2];
			lam0 = parm[3];

			// Missing constants are computed on demand; failure returns 0 with coord unchanged.
			if (dconst == null)
			{
				pc = constants(sph, parm);
				if (pc == null)
					return 0;
				dconst = pc.getDvals ();
				iconst = pc.getIvals ();
			}

			R = dconst[0];
			if (!PeMacros.PE_SPHERE(es))
			{
				kva = dconst[1];
				p   = dconst[2];
				// Slots 3 to 20 hold the 18 rectifying latitude terms; the constants array must
				// have 21 entries on an ellipsoid.
				System.Array.Copy (dconst, 3, rvals, 0, 18);
			}

			int count = 0;
			for (i = 0; i < n_in; i++)
			{
				phi = coord[i, 1];
				lam = PeMath.delta(coord[i, 0] - k0);
				// x is R times the normalised longitude, with R = a*cos of the standard parallel.
				x = R*lam;
				if (PeMacros.PE_SPHERE(es))
				{
					y = a*phi;
				}
				else
				{
					// On an ellipsoid x is divided by kva, the w value of the standard parallel,
					// and y is the rectifying latitude times the rectifying radius p.
					x = x/kva;
					y =  p * PeMath3.phi_to_mu_wconst (es, phi, rvals);
				}
				coord[i, 0] = x;
				coord[i, 1] = y;
				count++;
			}

			return (count);
		}  // forward

		/// <summary>Performs the inverse transformation from projected space to 
		/// geographic space.  
		/// </summary>
		/// <param name="sph">Array containing semimajor axis and eccentricity squared.</param>
		/// <param name="parm">An array for holding varies projection parameters.</param>
		/// <param name="n_in">Number of points to inverse transformed.</param>
		/// <param name="coord">An array to hold the x,y coordiantes.  Input and output.</param>
		/// <param name="iconst">Constants needed.  If null, the library will call the constants 
		/// function for this map projection to obtain constants.  Otherwise this argument is 
		/// the same as the output from the constants function.  
		/// </param>
		/// <param name="dconst">Constants needed.  If null, the library will call the constants 
		/// function for this map projection to obtain constants.  Otherwise this argument is 
		/// the same as the output from the constants function.
		/// </param>
		/// <returns>Number of value pairs inverse transformed.
		/// </returns>
		internal static int inverse(double[] sph, double[] parm, 
			int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			//
			// inverse equidistant cylindrical ellipsoidal projection function
			//

			PeConstants pc = null;
			double a;		// Ellipsoid semimajor axis
			double es;		// Ellipsoid First Eccentricity Squared
			double lam0;	// Standard parallel
			double R;
			double x;		// Projected X coordinate
			double y;		// Projected Y coordinate
			int i;
			double lam;		// Longitude
			double phi;		// Latitude
			double kva = 0;
			double p = 0;
			double k0;		// Origin longitude
			double[] rvals = new double[18];  // Rectifying constant array

			a = sph[0];
			es = sph[1];
			k0 = parm[2];
			lam0 = parm[3];

			if (dconst == null)
			{
				pc = constants(sph, parm);
				if (pc == null)
					return 0;
				dconst = pc.getDvals ();
				iconst = pc.getIvals ();
			}

			R = dconst[0];
			if (!PeMacros.PE_SPHERE(es))
			{
				kva = dconst[1];
				p   = dconst[2];
				System.Array.Copy (dconst, 3, rvals, 0, 18);
			}

			int count = 0;
			for (i = 0; i < n_in; i++)
			{
				x =  coord[i, 0];
				y = coord[i, 1];
				lam = x/R;
				if (PeMacros.PE_SPHERE(es))
				{
					phi = y/a;
				}
				else
				{
					// Undoes the forward division by kva before the central longitude is added
					// back.
					lam *= kva;
					// y/p recovers the rectifying latitude, which the series converts back to
					// geodetic latitude.
					phi = PeMath3.mu_to_phi_wconst ( es, y/p, rvals );
				}
				coord[i, 1] = phi;
				coord[i, 0] = PeMath.delta(lam + k0);
				count++;
			}
			return count;
		}  // inverse 

		/// <summary>Computes PEtconst structure that supports the forward and inverse
		/// transformations in this map projection file.  
		/// </summary>
		/// <param name="sph">Ellipsoid.  Input.
		/// </param>
		/// <param name="parm">Parameter array.  Input.
		/// </param>
		/// <returns>A PeConstants structure.
		/// </returns>
		internal static PeConstants constants(double[] sph, double[] parm)
		{
			//
			// constants for the equidistant cylindrical ellipsoidal projection function
			//

			PeConstants pc = new PeConstants();
			double a;		// Ellipsoid semimajor axis
			double es;		// Ellipsoid First Eccentricity Squared
			double R;		// Intermediate Value
			double cmlat;
			double[] rvals = new double[18];  // Rectifying constant array
			double k0;		// Standard parallel
			double rlt;

			a = sph[0];
			es = sph[1];
			k0 = parm[3];

			int iCount = 2;
			// Sphere stores only R; ellipsoid stores R, kva, p and 18 rectifying terms, 21 doubles
			// in all.
			int dCount = PeMacros.PE_SPHERE (es) ? 1 : 21;
			pc.ivals = new int[iCount];
			pc.dvals = new double[dCount];
			pc.ivals[0] = iCount;
			pc.ivals[1] = dCount;

			// A zero standard parallel uses a directly instead of a*cos(0); the results agree.
			R = (PeMacros.PE_ZERO(k0)) ? (a) : (a*System.Math.Cos(k0));
			pc.dvals[0] = R;

			if (!PeMacros.PE_SPHERE(es))
			{
				// With a zero standard parallel kva is 1, so x on an ellipsoid equals a times the
				// longitude.
				cmlat = (PeMacros.PE_ZERO(k0)) ? 1.0 : (PeMath.w(es, k0));
				rlt = PeMath.rect_r(a, es);
				pc.dvals[1] = cmlat;
				pc.dvals[2] = rlt;
				PeMath3.mu_rectifying_constants (es, rvals, 0);
				System.Array.Copy (rvals, 0, pc.dvals, 3, 18);
			}

			return pc;
		}  // constants 

		internal static PeProjListEntry vector = new PeProjListEntry(43061, 
			"ESRI", "10.1.0",
			"Equidistant_Cylindrical_Ellipsoidal", 
			new PeProjectionFunction(forward), 
			new PeProjectionFunction(inverse), 
			new PePCSConstFunction(constants));
	}
}
