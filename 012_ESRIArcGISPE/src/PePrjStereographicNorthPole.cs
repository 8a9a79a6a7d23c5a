using System;
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Stereographic projection centred on the north pole. parm[2] is the origin longitude and
	/// parm[3] is used as the latitude in the scale constant.
	/// </summary>
	internal class PePrjStereographicNorthPole
	{

		/// <summary>Performs the forward transformation from geographic space to 
		/// projected space.  
		/// </summary>
		/// <param name="sph">Ellipsoid.  Input.
		/// </param>
		/// <param name="parm">Parameter array.  Input.
		/// </param>
		/// <param name="n">Number of value pairs.  Input.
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
		internal static int forward(double[] sph, double[] parm, int n, 
			double[,] coord, int[] iconst, double[] dconst)
		{
			//-----------------------------------------------------------------
			// Stereographic North Pole forward
			//-----------------------------------------------------------------
			PeConstants pc = null;
			double a;		// Ellipsoid semimajor axis
			double es;		// Ellipsoid First Eccentricity Squared
			double k0 = 0;	// Latitude of origin
			double lam0;	// Origin longitude
			int i;			// Index
			double phi;		// Latitude
			double lp;		// Longitude w.r.t. lam0
			double k = 0;	// Radius constant
			double tp = 0;	// Conformal latitude
			double x;		// Projected X coordinate
			double y;		// Projected Y coordinate
			double rho;
			double kp = 0;
			double[] cchi = null;    // array from double[ mConstsize - 2 ]

			a = sph[0];
			es = sph[1];
			lam0 = parm[2];
			k0 = parm[3];

			// When no constants are supplied they are computed here; a failed computation returns
			// 0 pairs transformed with coord untouched.
			if (dconst == null)
			{
				pc = constants (sph, parm);
				if (pc == null)
					return 0;
				dconst = pc.getDvals ();
				iconst = pc.getIvals ();
			}

			if (PeMacros.PE_SPHERE(es))
			{
				k = dconst[0];
			}
			else
			{
				k = dconst[0];
				kp = dconst[1];
				// Constants after the first two are the conformal latitude series, copied out so
				// they can be passed on their own.
				cchi = new double[dconst.Length - 2];
				System.Array.Copy (dconst, 2, cchi, 0, dconst.Length - 2);
			}

			int count = 0;
			for (i = 0; i < n; i++)
			{
				phi = coord[i, 1];
				// Longitude is taken relative to the origin and normalised by delta before the
				// sine and cosine.
				lp = PeMath.delta(coord[i, 0] - lam0);
				if (PeMacros.PE_SPHERE(es))
				{
					// For a sphere rho = k*tan(pi/4 - phi/2); at phi = pi/2 rho is 0, so the pole
					// maps to the origin.
					rho = k*System.Math.Tan(System.Math.PI/4-phi*0.5);
					x   = rho*System.Math.Sin(lp);
					// Negative cosine puts the origin meridian below the pole along the negative y
					// axis.
					y   = -rho*System.Math.Cos(lp);
				}
				else
				{
					tp = PeMath3.phi_to_chi_wconst(es, phi, cchi);
					// The ellipsoid uses the conformal latitude in place of phi, divided by kp
					// from the constants.
					rho = k*System.Math.Tan(System.Math.PI/4-tp*0.5)/kp;
					x   = rho*System.Math.Sin(lp);
					y   = -rho*System.Math.Cos(lp);
				}

				coord[i, 0] = x;
				coord[i, 1] = y;
				count++;
			}

			return count;
		}  // forward

		/// <summary>Performs the inverse transformation from projected space to 
		/// geographic space.  
		/// </summary>
		/// <param name="sph">An array containing semimajor axis and eccentricity squared.</param>
		/// <param name="parm">An array containing projection parameters</param>
		/// <param name="n">Number of value pairs.  Input.</param>
		/// <param name="coord">Coordinate value pairs.  </param>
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
		internal static int inverse(double[] sph, double[] parm, int n,
			double[,] coord, int[] iconst, double[] dconst)
		{
			//-----------------------------------------------------------------
			// Stereographic North Pole inverse
			//-----------------------------------------------------------------
			PeConstants pc = null;
			double a;		// Ellipsoid semimajor axis
			double es;		// Ellipsoid First Eccentricity Squared
			double k0 = 0;	// Latitude of origin
			double lam0;	// Origin longitude
			int i;			// Index
			double lam;		// Longitude
			double phi;		// Latitude
			double k = 0;	// Radius constant
			double t = 0;	// Projection parameter
			double tp = 0;	// Conformal latitude
			double x;		// Projected X coordinate
			double y;		// Projected Y coordinate
			double ll;
			double rho;
			double kp = 0;
			double[] cchi = null;    // array from double[ mConstsize - 2 ]

			a = sph[0];
			es = sph[1];
			lam0 = parm[2];
			k0 = parm[3];
			

			if (dconst == null)
			{
				pc = constants(sph, parm);
				if (pc == null)
					return (0);
				dconst = pc.getDvals ();
				iconst = pc.getIvals ();
			}
			if (PeMacros.PE_SPHERE(es))
			{
				k = dconst[0];
			}
			else
			{
				k = dconst[0];
				kp = dconst[1];
				cchi = new double[dconst.Length - 2];
				System.Array.Copy (dconst, 2, cchi, 0, dconst.Length - 2);
			}

			int count = 0;
			for ( i = 0; i < n; i++ )
			{
				x = coord[i, 0];
				y = coord[i, 1];
				ll =  PeMath2.zabs(x, y);
				// A point at the origin is the pole; its longitude is undefined, so it is set to 0
				// before lam0 is added.
				if ( PeMacros.PE_EQ(ll, 0))
				{
					phi = System.Math.PI / 2;
					lam = 0.0;
				}
				else if ( PeMacros.PE_SPHERE(es) )
				{
					rho = 2.0 * System.Math.Atan(ll/k );
					phi = System.Math.Cos(rho);
					phi = System.Math.Asin(phi);
					// atan2(x, -y) reverses the forward x = rho sin, y = -rho cos.
					lam = System.Math.Atan2(x, -y);
				}
				else
				{
					// Reverses the forward formula: tan(pi/4 - chi/2) = ll*kp/k, so chi = pi/2 -
					// 2*atan(t).
					t = ll/k * kp;
					tp = System.Math.PI / 2 -2.0*System.Math.Atan(t);
					phi = PeMath3.chi_to_phi_wconst ( es, tp, cchi );
					lam = System.Math.Atan2(x, -y);
				}

				coord[i, 1] = phi;
				// Latitude is written first here; both slots are overwritten in place, so a failed
				// call leaves nothing half-done only if it throws before this line.
				coord[i, 0] = PeMath.delta(lam + lam0);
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
			//-----------------------------------------------------------------
			// constants
			//-----------------------------------------------------------------
			PeConstants pc = new PeConstants();

			double a;		// Spheroid semimajor axis
			double es;		// First Eccentricity Squared
			double k0;		// Latitude of origin
			double ct;		// intermediate value
			double kp;		// intermediate value
			double x;		// intermediate value
			double mn;		// intermediate value
			double sp;		// intermediate value
			double[] cchi = null;  // constant arrays for conformal latitude
			double R;

			a = sph[0];
			es = sph[1];
			k0 = parm[3];
			int iCount = 2;
			// Sphere stores only R; ellipsoid stores R, kp and 18 conformal series terms, 20
			// doubles in all.
			int dCount = PeMacros.PE_SPHERE (es) ? 1 : 20;
			pc.ivals = new int[iCount];
			pc.dvals = new double[dCount];
			// ivals records the array sizes: 2 ints and dCount doubles.
			pc.ivals[0] = iCount;
			pc.ivals[1] = dCount;
			x = PeMacros.PE_ABS((System.Math.PI / 2 - k0));
			// ct = (1 + cos|pi/2 - k0|)/2; for k0 = pi/2 ct is 1, so R = 2a.
			ct = 0.5*(1 + System.Math.Cos(x));
			if (PeMacros.PE_SPHERE(es))
			{
				R = 2*a*ct;
				pc.dvals[0] = R;
			}
			else
			{
				x = System.Math.Sqrt (es);
				// kp = sqrt((1+e)^(1+e) * (1-e)^(1-e)) with e = sqrt(es).
				kp = System.Math.Sqrt(System.Math.Pow((1.0+x), (1.0+x))*System.Math.Pow((1.0-x), (1.0-x)));
				sp = System.Math.Sin(k0);
				mn = System.Math.Pow((1.0-x*sp)/(1.0+x*sp), x);
				ct = 0.5*(1.0+sp)*kp*System.Math.Sqrt( (mn/(1.0-(es*sp*sp))) );
				R = 2.0*a*ct;
				pc.dvals[0] = R;
				pc.dvals[1] = kp;

				// The series array is sized dvals.Length - 2 = 18 so it fills slots 2 to 19
				// exactly.
				cchi = new double[pc.dvals.Length - 2];
				PeMath3.chi_conformal_constants(es, cchi, 0);
				System.Array.Copy (cchi, 0, pc.dvals, 2, cchi.Length);
			}
			return (pc);
		}  // constants 

		internal static PeProjListEntry vector = new PeProjListEntry(43050, 
			"ESRI", "10.1.0",
			"Stereographic_North_Pole", 
			new PeProjectionFunction(forward), 
			new PeProjectionFunction(inverse), 
			new PePCSConstFunction(constants));
	}  // class PePrjStereographicNorthPole  
}  // namespace PE
