using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Equidistant conic on a sphere or ellipsoid. Parallels of opposite sign (Le Caillou) switch
	/// to a form where x is proportional to longitude.
	/// </summary>
	internal class PePrjEquidistantConic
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
		    // Here phiF is parm[3] and phi0 is parm[4]; constants() reads the same slots as phi0
		    // and phi2.
		    double phiF = parm[3];	// Latitude of opposite pole 
		    double phi0 = parm[4];	// Latitude of natural origin 
		    double phi1 = parm[6];	// Latitude of origin 	
		    double n = 0,k = 0,q = 0,r;		// Variables used for Le Caillou and standard formulations 
		    double lam,phi;		// Longitude, latitude respectively 
		    double x,y,f,m = 0,lso,sp = 0;		// Projected easting, northing 
		    double[] chiConstants = null;
		
		    if (PeMacros.PE_EQ(phiF,-phi0)) // Le Caillou 
		    {	
		        if (dconst == null) {
		            c = constants(sph, parm);
		            if (c==null)
		                return 0;
		            dconst = c.getDvals();
		            iconst = c.getIvals();
		        }
		        // Le Caillou layout: [0] = R·cos(phi0), divided by w on the ellipsoid. An
		        // ellipsoid adds [1] meridian distance of phi1, [2] rectifying radius, then 18
		        // rectifying constants.
		        k  = dconst[0];    
		        if (!PeMacros.PE_SPHERE(e))
		        {
		            m = dconst[1];
		            sp = dconst[2];
		            chiConstants = new double[dconst.Length - 3];
		            Array.Copy(dconst,3,chiConstants,0,dconst.Length-3);
		        }
		    }
		    else
		    {
		        if (dconst == null) {
		            c = constants(sph, parm);
		            if (c==null)
		                return 0;
		            dconst = c.getDvals();
		            iconst = c.getIvals();
		        }
		        // Standard layout: [0] cone constant, [1] cq0, [2] y1, the radius at phi1. An
		        // ellipsoid adds [3] rectifying radius, then 18 rectifying constants from index 4.
		        n = dconst[0];    
		        k = dconst[1];    
		        q = dconst[2];   
		        if (!PeMacros.PE_SPHERE(e))
		        {
		            sp = dconst[3];
		            chiConstants = new double[dconst.Length - 4];
		            Array.Copy(dconst,4,chiConstants,0,dconst.Length-4);
		        }
		    }
		        
		    int nout = 0;
		
		    if (PeMacros.PE_EQ(phiF,-phi0))
		    {
		        for (int i = 0; i < n_in; i++) {
		            phi = coord[i,1];
		            lam = PeMath.delta(coord[i,0] - lam0);
		            x = k * lam;
		            if (PeMacros.PE_SPHERE(e))
		            {
		                y = R * (phi - phi1);
		            }
		            else
		            {
		                lso  = PeMath3.phi_to_mu_wconst(e,phi,chiConstants);
		                // This is the meridian distance of phi minus that of phi1, so phi1 maps to
		                // y = 0.
		                y = sp * lso - m;
		            }
		            coord[i,0] = x;
		            coord[i,1] = y;
		            nout++;
		        }
		        return nout;
		    }
		    else 
		    {
		        for (int i = 0; i < n_in; i++) 
		        {
		            phi = coord[i,1];
		            lam = PeMath.delta(coord[i,0] - lam0);
		            if (PeMacros.PE_SPHERE(e))
		            {
		                // R·k is the radius of the equator's arc, so r shrinks by R per radian of
		                // latitude. At phi1, r equals q, so y = 0 on the central meridian.
		                r = R * (k - phi);
		            }
		            else
		            {
		                lso  = PeMath3.phi_to_mu_wconst(e,phi,chiConstants);
		                r = R * k - sp * lso;
		            }
		            f = n*lam;
		            x = r * Math.Sin(f);
		            y = q - r * Math.Cos(f);
		            coord[i,0] = x;
		            coord[i,1] = y;
		            nout++;
		        }
		        return nout;
		    }
		}
		
		// sph: Sphere/spheroid parameters (use R=sph[0], e=sph[1])
		// parm: projection-dependent radians [0], meters [1], unitless parameters[2..]
		// n_in: number of points to be processed
		// coord: array (n_in x 2) of (x, y)'s (meters); will be updated with inverse values
		internal static int inverse(double[] sph,double[] parm, int n_in, double[,] coord, int [] iconst, double[] dconst)
		{
		    PeConstants c = null;
		
		    double R = sph[0];		// Radius of the earth (sphere) 
		    double e = sph[1];		/* Eccentricity of the earth */
		    double lam0 = parm[2];	// Longitude of natural origin 
		    double phiF = parm[3];	// Latitude of opposite pole 
		    double phi0 = parm[4];	// Latitude of natural origin 
		    double phi1 = parm[6];	// Latitude of origin 	
		    double n = 0,k = 0,q = 0;		// Variables used for Le Caillou and standard formulations 
		    double lam,phi;		// Longitude, latitude 
		    double x,y,f,r,m = 0,s0,sp = 0;		// Projected easting, northing, radial distance from north pole 
		    double[] chiConstants = null;
		
		    if (PeMacros.PE_EQ(phiF,-phi0))		/* Le Caillou */
		    {	
		        if (dconst == null) {
		            c = constants(sph, parm);
		            if (c==null)
		                return 0;
		            dconst = c.getDvals();
		            iconst = c.getIvals();
		        }
		        k  = dconst[0];    
		        if (!PeMacros.PE_SPHERE(e))
		        {
		            m  = dconst[1];   
		            sp = dconst[2];   
		            chiConstants = new double[dconst.Length - 3];
		            Array.Copy(dconst,3,chiConstants,0,dconst.Length-3);
		        }
		    }
		    else
		    {
		        if (dconst == null) {
		            c = constants(sph, parm);
		            if (c==null)
		                return 0;
		            dconst = c.getDvals();
		            iconst = c.getIvals();
		        }
		        n = dconst[0];    
		        k = dconst[1];    
		        q = dconst[2];   
		        if (!PeMacros.PE_SPHERE(e))
		        {
		            sp = dconst[3];
		            chiConstants = new double[dconst.Length - 4];
		            Array.Copy(dconst,4,chiConstants,0,dconst.Length-4);
		        }
		    }
		        
		    int nout = 0;
		
		    if (PeMacros.PE_EQ(phiF,-phi0))
		    {
		        for (int i = 0; i < n_in; i++) {
		            x = coord[i,0];
		            y = coord[i,1];
		            lam = x/k;
		            if (PeMacros.PE_SPHERE(e))
		            {
		                phi = y/R + phi1;
		            }
		            else
		            {
		                s0  = y + m;
		                phi = PeMath3.mu_to_phi_wconst(e, s0/sp,chiConstants);
		            }
		            coord[i,1] = phi;
		            coord[i,0] = PeMath.delta(lam + lam0);
		            nout++;
		        }
		        return nout;
		    }
		    else 
		    {
		        for (int i = 0; i < n_in; i++) {
		            x = coord[i,0];
		            y = coord[i,1];
		            // r takes the sign of n. At the apex r = 0, and f is fixed at 0.
		            r = (n < 0) ? -(PeMath2.zabs(x,q-y)) : PeMath2.zabs(x,q-y);
		            f = PeMacros.PE_EQ(r, 0) ? 0 : (n < 0) ? Math.Atan2(-x,-q+y) : Math.Atan2(x,q-y);
		            lam = f/n;
		            if (PeMacros.PE_SPHERE(e))
		            {
		                phi = k - r/R;
		            }
		            else
		            {
		                // R·k - r recovers the meridian distance; dividing by the rectifying
		                // radius gives rectifying latitude.
		                s0  = R * k - r;
		                phi = PeMath3.mu_to_phi_wconst(e,s0/sp,chiConstants);
		            }
		            coord[i,1] = phi;
		            coord[i,0] = PeMath.delta(lam + lam0);
		            nout++;
		        }
		        return nout;
		    }
		}
		// Calculates all the constants used by the projection
		// sph - number of sphere radius
		// parm - projection parameters, used to fill iconst and dconst
		// returns - pointer to array of double constants
		internal static PeConstants constants(double[] sph, double[] parm) 
		{
		    PeConstants ret = new PeConstants();
		    double R = sph[0];		/* Radius of the earth (sphere) */
		    double e = sph[1];		/* Eccentricity of the earth */
		    double phi1 = parm[6];	/* Latitude of origin */
		    double phi0 = parm[3];	/* Latitude of natural origin */
		    double phi2 = parm[4];	/* Second standard parallel */
		
		    double n, s;			/* Variables used for Le Caillou and standard formulations */
		    double cq0, y1;
		    double rectR;			/* Rectifying radius */
		    double temp, lso0, lso2, cos0, cos2;
		    double[] muConstants;
		
		    int nival = 2, ndval;				/* Lengths of arrays to hold ivals and dvals */
		
		    // The sphere needs 1 or 3 values. An ellipsoid adds 18 rectifying constants after 3 or
		    // 4 leading values, giving 21 or 22.
		    if (PeMacros.PE_EQ(phi0,-phi2)) 
		        ndval = PeMacros.PE_SPHERE(e) ? 1 : 21;
		    else
		        ndval = PeMacros.PE_SPHERE(e) ? 3 : 22;
		
		    ret.ivals = new int[nival];
		    ret.dvals = new double[ndval];
		
		    ret.ivals[0] = nival; 
		    ret.ivals[1] = ndval;
		    if (PeMacros.PE_EQ(phi0,-phi2)) {
		        if (PeMacros.PE_SPHERE(e))
		        {
		            n = R*Math.Cos(phi0);
		        }
		        else
		        {
		            n = R*Math.Cos(phi0) / PeMath.w(e,phi0);
		            rectR = PeMath.rect_r(R,e);
		            muConstants = new double[ret.dvals.Length - 3];
		            PeMath3.mu_rectifying_constants(e,muConstants,0);
		            Array.Copy(muConstants,0,ret.dvals,3,muConstants.Length);
		            double cantmu1 = rectR * PeMath3.phi_to_mu_wconst(e,phi1,muConstants);
		            ret.dvals[1] = cantmu1;
		            ret.dvals[2] = rectR;
		        }
		
		        ret.dvals[0] = n;
		    } else {
		        if (PeMacros.PE_SPHERE(e)) 
		        {
		            // Equal parallels give 0/0, so sin(phi0) is used. Example: phi0 = 30°, phi2 =
		            // 60° gives s = (0.8660 - 0.5)/0.5236 = 0.6990 and cq0 = 0.8660/0.6990 +
		            // 0.5236 = 1.7625.
		            s = PeMacros.PE_EQ(phi0,phi2) ? Math.Sin(phi0) : (Math.Cos(phi0) - Math.Cos(phi2)) / (phi2-phi0);
		            cq0 = Math.Cos(phi0) / s + phi0;
		            y1 = R * (cq0 - phi1);
		        } else { /* Compute EQC projection ordinates */
		            rectR = PeMath.rect_r(R,e);
		            muConstants = new double[ret.dvals.Length - 4];
		            PeMath3.mu_rectifying_constants(e,muConstants,0);
		            Array.Copy(muConstants,0,ret.dvals,4,muConstants.Length);
		
		            temp = rectR * PeMath3.phi_to_mu_wconst(e, phi1, muConstants);
		            lso0 = rectR * PeMath3.phi_to_mu_wconst(e, phi0, muConstants);
		            lso2 = rectR * PeMath3.phi_to_mu_wconst(e, phi2, muConstants);
		
		            cos0 = Math.Cos(phi0) / PeMath.w(e,phi0);
		            cos2 = Math.Cos(phi2) / PeMath.w(e,phi2);
		            // Same formula, with meridian distances in place of R·phi and cos divided by
		            // w. The lso values are in metres, so R rescales them.
		            s = PeMacros.PE_EQ(lso0,lso2) ? Math.Sin(phi0) : R * (cos0 - cos2) / (lso2 - lso0);
		
		            cq0 = cos0 / s + lso0 / R;
		            y1 = R * cq0 - temp;
		            ret.dvals[3] = rectR;
		        }
		
		        ret.dvals[0] = s;
		        ret.dvals[1] = cq0;
		        ret.dvals[2] = y1;
		    }
		
		    return ret;	
		}
		
		internal static PeProjListEntry vector = new PeProjListEntry(43027, "ESRI", "10.1.0", "Equidistant_Conic", forward, inverse, constants);
	}
}
