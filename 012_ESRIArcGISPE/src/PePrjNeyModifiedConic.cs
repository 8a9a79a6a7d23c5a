using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Conic projection whose cone constant comes from phi0 and phiF. When both are the same pole,
	/// it hands off to the stereographic projection.
	/// </summary>
	internal class PePrjNeyModifiedConic
	{
		// sph: Sphere/spheroid parameters (use R=sph[0], e=sph[1])
		// parm: projection-dependent radians [0], meters [1], unitless parameters[2..]
		// n_in: number of points to be processed
		// coord: array (n_in x 2) of (x, y)'s (meters); will be updated with forward values
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int [] iconst, double[] dconst) 
		{
		    PeConstants c = null;
		    double R = sph[0];		// Radius of the earth (sphere) 
		    double e = sph[1];		/* Eccentricity of the earth */
		    double lam0 = parm[2];	// Longitude of natural origin 
		    double phi0 = parm[3];	// Latitude of natural origin 
		    double phiF = parm[4];	// Latitude of opposite pole 
		    double phi1 = parm[6];	// Latitude of origin 
		    double k0 = parm[5];		// Scale factor 
		    double n,k;
		    double lam,phi;		// Longitude, latitude respectively 
		    double x,y,q,r,f;		// Projected easting, northing 
		    double ctan;
		    int nout = 0;
		
		    double[] mydval = new double[16];
		    double[] chiConstants = new double[18];
		
		    // The 2SP variant - just use the Stereographic projection
		    if (PeMacros.PE_EQ(phi0,phiF) && PeMacros.PE_EQ(Math.Abs(phi0),Math.PI/2)) 
		    {
		        /* Load "dummy" parameters for use with stereographic */
		        mydval[0] = parm[0]; 
		        mydval[1] = parm[1]; 
		        mydval[2] = parm[2]; 
		        mydval[6] = parm[3]; 
		        mydval[5] = parm[5];
		
		        nout = PePrjStereographic.forward(sph, mydval, n_in, coord, iconst, dconst);
		
		        // When the origin latitude phi1 differs, the northing of (lam0, phi1) is
		        // subtracted so that point lands on y = 0.
		        if (!PeMacros.PE_EQ(phi0,phi1))
		        {
		            /* Remove false northing caused by true parallel */
		            double[,] foo = new double[1,2];
		            foo[0,0] = lam0;
		            foo[0,1] = phi1;
		            PePrjStereographic.forward(sph, mydval, 1, foo, iconst, dconst);
		
		            for( int c0=0;c0 < n_in;c0++)
		                coord[c0,1] -= foo[0,1];
		        }
		
		        return nout;
		    } 
		    else if (PeMacros.PE_EQ(phi0,-phiF)) {
		        return 0;
		    } 
		    else if (PeMacros.PE_EQ(Math.Abs(phi0),Math.PI/2) || PeMacros.PE_EQ(Math.Abs(phiF),Math.PI/2)) {
		        return 0;
		    }
		    /* End of Stereographic/2SP variant */
		
		    if (dconst == null) {
		        c = constants(sph, parm);
		        if (c==null)
		            return 0;
		
		        dconst = c.getDvals();
		        iconst = c.getIvals();
		    }
		
		    n	= dconst[0];
		    k	= dconst[1];
		    q	= dconst[2];
		
		    if (!PeMacros.PE_SPHERE(e))
		    {
		        Array.Copy(dconst, 3, chiConstants, 0, 18);
		    }
		
		    for (int i = 0; i < n_in; i++) {
		        phi = coord[i,1];
		        lam = PeMath.delta(coord[i,0] - lam0);
		
		        if (PeMacros.PE_SPHERE(e))
		        {
		            // Latitudes at or past a pole are pinned just inside it with the same sign, so
		            // Tan and Pow stay finite.
		            if (PeMacros.PE_EQ(Math.Abs(phi), Math.PI / 2) || Math.Abs(phi) > Math.PI / 2)
		                phi = PeMacros.PE_SGN(1.570796326794891, phi);
		            ctan = Math.Tan(Math.PI/4 - phi/2);
		            r = k*Math.Pow(ctan,n);
		            // Angle f carries the sign of n; inverse undoes this by dividing by the same
		            // sign.
		            f = PeMacros.PE_SGN(1,n)*lam;
		            x = r * PeMath2.sin(f);
		            y = q - r * PeMath2.cos(f);
		        }
		        else
		        {
		            if (PeMacros.PE_EQ(Math.Abs(phi), Math.PI / 2) || Math.Abs(phi) > Math.PI / 2)
		                phi = PeMacros.PE_SGN(1.570796326794891, phi);
		            ctan = Math.Tan(Math.PI/4 - PeMath3.phi_to_chi_wconst(e,phi,chiConstants)/2);
		            r = k*Math.Pow(ctan,n);
		            f = PeMacros.PE_SGN(1,n)*lam;
		            x = r * PeMath2.sin(f);
		            y = q - r * PeMath2.cos(f);
		        }
		        // The scale factor is applied last; inverse divides by k0 before anything else.
		        coord[i,0] = k0 * x;
		        coord[i,1] = k0 * y;
		        nout++;
		    }
		    return nout;
		}
		
		// sph: Sphere/spheroid parameters (use R=sph[0], e=sph[1])
		// parm: projection-dependent radians [0], meters [1], unitless parameters[2..]
		// n_in: number of points to be processed
		// coord: array (n_in x 2) of (x, y)'s (meters); will be updated with inverse values
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int [] iconst, double[] dconst) 
		{
		    PeConstants c = null;
		    double R = sph[0];		// Radius of the earth (sphere) 
		    double e = sph[1];		/* Eccentricity of the earth */
		    double lam0 = parm[2];	// Longitude of natural origin 
		    double phi0 = parm[3];	// Latitude of natural origin 
		    double phiF = parm[4];	// Latitude of opposite pole 
		    double phi1 = parm[6];	// Latitude of origin 
		    double k0 = parm[5];		// Scale factor 
		    double n,k;
		    double lam,phi;		// Longitude, latitude 
		    double x,y,q,r,f,ctan,_chi;		// Projected easting, northing, 
		    int nout = 0;
		
		    double[] mydval = new double[16];
		    double[] chiConstants = new double[18];
		
		    // The 2SP variant - just use the Stereographic projection
		    if (PeMacros.PE_EQ(phi0,phiF) && PeMacros.PE_EQ(Math.Abs(phi0),Math.PI/2)) 
		    {
		        /* Load "dummy" parameters for use with stereographic */
		        mydval[0] = parm[0]; 
		        mydval[1] = parm[1]; 
		        mydval[2] = parm[2]; 
		        mydval[6] = parm[3]; 
		        mydval[5] = parm[5];
		
		        // The northing shift must be added back before the stereographic inverse,
		        // mirroring the subtraction made after forward.
		        if (!PeMacros.PE_EQ(phi0,phi1))
		        {
		            /* Remove false northing caused by true parallel */
		            double[,] foo = new double[1,2];
		            foo[0,0] = lam0;
		            foo[0,1] = phi1;
		            PePrjStereographic.forward(sph, mydval, 1, foo, iconst, dconst);
		            
		            for( int c0=0;c0 < n_in;c0++)
		                coord[c0,1] += foo[0,1];
		        }
		
		        nout = PePrjStereographic.inverse(sph, mydval, n_in, coord, iconst, dconst);
		        return nout;
		    } 
		    else if (PeMacros.PE_EQ(phi0,-phiF)) {
		        return 0;
		    } else if (PeMacros.PE_EQ(Math.Abs(phi0),Math.PI/2) ||
		        PeMacros.PE_EQ(Math.Abs(phiF),Math.PI/2)) {
		        return 0;
		    }
		    /* End of Stereographic/2SP variant */
		
		    if (dconst == null) {
		        c = constants(sph, parm);
		        if (c==null)
		            return 0;
		        dconst = c.getDvals();
		        iconst = c.getIvals();
		    }
		
		    n	= dconst[0];
		    k	= dconst[1];
		    q	= dconst[2];
		    if (!PeMacros.PE_SPHERE(e))
		    {
		        Array.Copy(dconst, 3, chiConstants, 0, 18);
		    }
		
		    for (int i = 0; i < n_in; i++) {
		        x = coord[i,0] / k0;
		        y = coord[i,1] / k0;
		
		        if (PeMacros.PE_SPHERE(e))
		        {
		            y = q - y;
		            r = PeMath2.zabs(x,y);
		            // r takes the sign of n, and so does k through n in its denominator, which
		            // keeps r/k positive for Pow.
		            r = PeMacros.PE_SGN(r,n);
		            // For a negative n both Atan2 arguments are negated, so the angle matches the
		            // forward f.
		            f = n>0 ? Math.Atan2(x,y) : Math.Atan2(-x,-y);
		            ctan = Math.Pow(r/k, 1/n);
		            phi = Math.PI/2 - 2 * Math.Atan(ctan);
		            lam = f / PeMacros.PE_SGN(1,n);
		        }
		        else
		        {
		            y = q - y;
		            r = PeMath2.zabs(x,y);
		            r = PeMacros.PE_SGN(r,n);
		            f = n>0 ? Math.Atan2(x,y) : Math.Atan2(-x,-y);
		            ctan = Math.Pow(r/k, 1/n);
		            _chi = Math.PI/2 - 2 * Math.Atan(ctan);
		            phi = PeMath3.chi_to_phi_wconst(e,_chi,chiConstants);
		            lam = f / PeMacros.PE_SGN(1,n);
		        }
		        // With a zero central meridian, a longitude that overshoots ±π by less than 1e-15
		        // is snapped to exactly ±π.
		        if (lam0 == 0) {
		            double alam = Math.Abs(lam);
		            if (alam > Math.PI) {
		                lam = (alam = (alam - Math.PI)) < 1e-15 ? PeMacros.PE_SGN(Math.PI,lam) : lam;
		            }
		        }
		        coord[i,1] = phi;
		        coord[i,0] = PeMath.delta(lam + lam0);
		        nout++;
		    }
		    return nout;
		}
		
		// Calculates all the constants used by the projection
		// sph - number of sphere radius
		// parm - projection parameters, used to fill iconst and dconst
		// returns - pointer to array of double constants
		internal static PeConstants constants(double[] sph, double[] parm) 
		{
		    PeConstants ret = null;
		    double R = sph[0];		/* Radius of the earth (sphere) */
		    double e = sph[1];		/* Eccentricity of the earth */
		    double phi1 = parm[6];	/* Latitude of origin */
		    double phi0 = parm[3];	/* Latitude of natural origin */
		    double phiF = parm[4];	/* Latitude of opposite pole */
		
		    /* variables used for "extra" constant */
		    double extra_const, m, n, k, w1, w2, cosF, cos0, ctanF, ctan0, ctan1;
		    double[] chiConstants = new double[18];
		
		    /* Plug in stuff for stereographic here for 2-SP variant */
		    if (PeMacros.PE_EQ(phi0,phiF) && PeMacros.PE_EQ(Math.Abs(phi0),Math.PI/2)) {
		        double[] mydval = new double[16];
		        mydval[2] = parm[2];
		        mydval[6] = parm[3];
		        mydval[5] = parm[5];
		        return PePrjStereographic.constants(sph, mydval);
		    } else if (PeMacros.PE_EQ(phi0,-phiF)) {
		        return null;
		    } else if (PeMacros.PE_EQ(Math.Abs(phi0),Math.PI/2) ||
		        PeMacros.PE_EQ(Math.Abs(phiF),Math.PI/2)) {
		        return null;
		    }
		
		    ret = new PeConstants();
		    int nival = 2;
		    // The sphere needs n, R·k and m. An ellipsoid adds 18 conformal-latitude constants
		    // from index 3, for 21 values.
		    int ndval = (PeMacros.PE_SPHERE(e)) ? 3 : 21;
		
		    ret.ivals = new int[nival];
		    ret.dvals = new double[ndval];
		    if (ret.ivals == null || ret.dvals == null)
		        return null;
		
		    ret.ivals[0] = nival; 
		    ret.ivals[1] = ndval;
		
		    if (PeMacros.PE_SPHERE(e)) {
		        cosF = Math.Cos(phiF);
		        cos0 = Math.Cos(phi0);
		        // ctanF is built from phi1 and ctan1 from phiF. n depends only on phi0 and phiF,
		        // while m places the origin latitude phi1.
		        ctanF = Math.Tan(Math.PI/4 - phi1/2);
		        ctan0 = Math.Tan(Math.PI/4 - phi0/2);
		        ctan1 = Math.Tan(Math.PI/4 - phiF/2);
		
		        ctanF = ctanF < 0 ? Math.Abs(ctanF) : ctanF;
		
		        // Equal parallels make the log ratio 0/0, and sin(phi0) is its limit. Example:
		        // phi0 = phiF = π/4 gives n = 0.7071, ctan0 = tan(π/8) = 0.4142, k =
		        // 0.7071/(0.7071·0.4142^0.7071) ≈ 1.865.
		        if (PeMacros.PE_EQ(phi0,phiF))
		            n = Math.Sin(phi0);
		        else
		            n = (Math.Log(cos0)-Math.Log(cosF))/(Math.Log(ctan0)-Math.Log(ctan1));
		
		        k = cos0 / (n * Math.Pow(ctan0, n));
		        extra_const = R*k;
		        m = extra_const * Math.Pow(ctanF, n);
		    } else {
		        cosF = Math.Cos(phiF);
		        cos0 = Math.Cos(phi0);
		        PeMath3.chi_conformal_constants(e,chiConstants,0);
		        ctanF = Math.Tan(Math.PI/4 - PeMath3.phi_to_chi_wconst(e,phi1,chiConstants)/2);
		        ctan0 = Math.Tan(Math.PI/4 - PeMath3.phi_to_chi_wconst(e,phi0,chiConstants)/2);
		        ctan1 = Math.Tan(Math.PI/4 - PeMath3.phi_to_chi_wconst(e,phiF,chiConstants)/2);
		
		        ctanF = ctanF < 0 ? Math.Abs(ctanF) : ctanF;
		        
		        // On the ellipsoid, cos is divided by w and latitude is replaced by conformal
		        // latitude before the same formulas are applied.
		        w1 = cosF/ PeMath.w(e,phiF);
		        w2 = cos0/ PeMath.w(e,phi0);
		
		        if (PeMacros.PE_EQ(phi0,phiF))
		            n = Math.Sin(phi0);
		        else
		            n = (Math.Log(w2)-Math.Log(w1))/(Math.Log(ctan0)-Math.Log(ctan1));
		
		        k = w2 / (n * Math.Pow(ctan0, n));
		        extra_const = R*k;
		        m = extra_const * Math.Pow(ctanF, n);
		    }
		
		    ret.dvals[0] = n;
		    ret.dvals[1] = extra_const;
		    ret.dvals[2] = m;
		
		    if (!PeMacros.PE_SPHERE(e))
		        Array.Copy(chiConstants, 0, ret.dvals, 3, 18);
		
		    return ret;
		}
		
		internal static PeProjListEntry vector = new PeProjListEntry(43062, "ESRI", "10.1.0", "Ney_Modified_Conic", forward, inverse, constants);
	}
}
