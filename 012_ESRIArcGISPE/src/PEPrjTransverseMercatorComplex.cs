/*
 * Projects points with Transverse Mercator: closed formulas on a sphere, and a complex-valued
 * Newton iteration on an ellipsoid. constants packs the scale, tolerances, origin northing and
 * conformal-latitude series into dconst; forward and inverse unpack the same slots and rebuild
 * them when dconst is null. Both walk coord in place and write NaN for any ellipsoidal point whose
 * iteration does not settle. Each returns how many points succeeded. constants itself calls
 * forward to find the northing of a nonzero origin latitude.
 */
using System;

using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE
{
	class PePrjTransverseMercatorComplex
	{
		private const double HALF_PI = Math.PI / 2.0;
		private const double QUARTER_PI = Math.PI / 4.0;
		/// <summary>
		/// This is the Newton step cap per point in both directions; a point that does not settle
		/// within it becomes NaN.
		/// </summary>
		private const int MAX_ITERATIONS = 50;

		internal static PeProjListEntry vector = new PeProjListEntry(
		   43056,
		   "ESRI", "10.1.0", "Transverse_Mercator_Complex",
		   PePrjTransverseMercatorComplex.forward,
		   PePrjTransverseMercatorComplex.inverse,
		   PePrjTransverseMercatorComplex.constants);
		
		internal static int forward(double[] sph, double[] parm, int n_in,
						   double[,] coord, int[] iconst, double[] dconst)
		{
		   PeConstants c = null;
		   double   es, lam0, phi0;
		   double   ak0 = 0.0, hak0 = 0.0, ecomp = 0.0, ecc = 0.0;
		   double   tolrel = 0.0, tolabs = 0.0, y0 = 0.0;
		   double   phi, dlam, x, y, r;
		   double[] chiconst = null;
		   int      nd, count;
		   
		   es = sph[1];
		   lam0 = parm[2];
		   phi0 = parm[6];
		   
		   if (dconst == null)
		   {
		      if ((c=constants(sph, parm)) == null) return 0;
		      dconst = c.getDvals();
		      iconst = c.getIvals();
		   }
		   // Sphere slots: 0 holds a·k0 and 1 holds half of it. Ellipsoid slots: 0 a·k0, 1 1 − es,
		   // 2 √es, 4 and 5 the relative and absolute tolerances, 6 the origin northing y0, and 7
		   // onward the conformal series.
		   if (PeMacros.PE_SPHERE(es))
		   {
		      ak0  = dconst[0];
		      hak0 = dconst[1];
		   }
		   else
		   {
		      ak0    = dconst[0];
		      ecomp  = dconst[1];
		      ecc    = dconst[2];
		      tolrel = dconst[4];
		      tolabs = dconst[5];
		      y0     = dconst[6];
		      chiconst = new double[dconst.Length - 7];
		      Array.Copy(dconst, 7, chiconst, 0, dconst.Length - 7);
		   }
		   
		   count = 0;
		   for (nd=0; nd<n_in; nd++)
		   {
		      phi = coord[nd,1];
		      dlam = PeMath.delta(coord[nd,0] - lam0);
		      if (PeMacros.PE_SPHERE(es))
		      {
		         // A latitude at ±π/2 by PE_EQ is pulled just inside the pole so that Tan(phi)
		         // stays finite.
		         if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi), HALF_PI))
		            phi = PeMacros.PE_SGN(1.570796326794891, phi);
		         r = Math.Cos(phi) * Math.Sin(dlam);
		         // r is pulled just inside ±1 so that 1 − r stays nonzero and the Log stays
		         // finite. r = cos φ·sin Δλ reaches ±1 only on the equator, 90° from the central
		         // meridian.
		         if (PeMacros.PE_EQ(PeMacros.PE_ABS(r), 1.0))
		            r = PeMacros.PE_SGN(0.9999999999999964, r);
		         x = hak0 * Math.Log((1.0 + r) / (1.0 - r));
		         y = ak0 * (Math.Atan2(Math.Tan(phi), Math.Cos(dlam)) - phi0);
		         count++;
		      }
		      else
		      {
		         double chi, psi, tol;
		         PeDComplex w, u, sn, esn, at1, at2, res, cn, dn, deriv, next, step;
		         PeDComplex ell, cn2, dn2, corr, result;
		         PeDComplex one = new PeDComplex();
		         one.real = 1.0;
		         one.imag = 0.0;
		         if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi), HALF_PI))
		            phi = PeMacros.PE_SGN(1.570796326794891, phi);
		         // Latitude goes to conformal latitude chi, then to isometric latitude psi. The
		         // chi == 0 test makes psi exactly 0 instead of the rounding residue of
		         // Log(Tan(π/4)).
		         chi = PeMath3.phi_to_chi_wconst(es, phi, chiconst);
		         psi = (chi == 0.0) ? 0.0 : Math.Log(Math.Tan(QUARTER_PI + chi / 2.0));
		         w = new PeDComplex();
		         w.real = psi;
		         w.imag = dlam;
		         // w = psi + iΔλ is the target, and u starts at asin(tanh w). Newton steps drive
		         // res = atanh(sn) − ecc·atanh(ecc·sn) − w to zero, with sn = dcomp_sn(u, es) and
		         // derivative ecomp/(cn·dn).
		         u = PeMath2.dcomp_asin(PeMath2.dcomp_tanh(w));

		         int iter = MAX_ITERATIONS;
		         bool converged = false;
		         while (iter-- > 0)
		         {
		            sn = PeMath2.dcomp_sn(u, es);
		            esn = new PeDComplex();
		            esn.real = ecc * sn.real;
		            esn.imag = ecc * sn.imag;
		            at1 = PeMath2.dcomp_atanh(sn);
		            at2 = PeMath2.dcomp_atanh(esn);
		            at2.real *= ecc;
		            at2.imag *= ecc;
		            res = PeMath2.dcomp_sub(PeMath2.dcomp_sub(at1, at2), w);
		            cn = PeMath2.dcomp_sqrt(PeMath2.dcomp_mult(PeMath2.dcomp_sub(one, sn), PeMath2.dcomp_add(one, sn)));
		            dn = PeMath2.dcomp_sqrt(PeMath2.dcomp_mult(PeMath2.dcomp_sub(one, esn), PeMath2.dcomp_add(one, esn)));
		            at1.real = ecomp;
		            at1.imag = 0.0;
		            deriv = PeMath2.dcomp_div(at1, PeMath2.dcomp_mult(cn, dn));
		            next = PeMath2.dcomp_sub(u, PeMath2.dcomp_div(res, deriv));
		            tol = tolabs + tolrel * PeMath2.dcomp_abs(next);
		            step = PeMath2.dcomp_sub(next, u);
		            u = next;
		            // Stops once half the step size is below tolabs + tolrel·|next|, keeping the
		            // new u.
		            if (0.5 * PeMath2.dcomp_abs(step) < tol)
		            {
		               converged = true;
		               break;
		            }
		         }

		         if (converged)
		         {
		            // With u settled, ak0·(iellint2(u) − es·sn·√((1 − sn²)/(1 − es·sn²))) is
		            // formed. Its imaginary part gives x, and its real part, less y0, gives y.
		            sn = PeMath2.dcomp_sn(u, es);
		            ell = PeMath2.dcomp_iellint2(u, es);
		            esn = new PeDComplex();
		            esn.real = ecc * sn.real;
		            esn.imag = ecc * sn.imag;
		            cn2 = PeMath2.dcomp_mult(PeMath2.dcomp_sub(one, sn), PeMath2.dcomp_add(one, sn));
		            dn2 = PeMath2.dcomp_mult(PeMath2.dcomp_sub(one, esn), PeMath2.dcomp_add(one, esn));
		            corr = PeMath2.dcomp_mult(sn, PeMath2.dcomp_sqrt(PeMath2.dcomp_div(cn2, dn2)));
		            corr.real *= es;
		            corr.imag *= es;
		            result = PeMath2.dcomp_sub(ell, corr);
		            x = result.imag * ak0;
		            y = result.real * ak0 - y0;
		            count++;
		         }
		         else
		         {
		            // Failed points get NaN in both coordinates and are left out of the returned
		            // count.
		            x = Double.NaN;
		            y = Double.NaN;
		         }
		      }
		      coord[nd,0] = x;
		      coord[nd,1] = y;
		   }

		   return count;
		}

		/// <summary>
		/// Reverses forward. Sphere points use closed formulas. Ellipsoid points run Newton on u,
		/// starting from u = w, until iellint2(u) − es·sn·√((1 − sn²)/(1 − es·sn²)) equals w = ((y
		/// + y0) + ix)/ak0.
		/// </summary>
		internal static int inverse(double[] sph, double[] parm, int n_in,
						   double[,] coord, int[] iconst, double[] dconst)
		{
		   PeConstants c = null;
		   double   es, lam0, phi0;
		   double   ak0 = 0.0, ecomp = 0.0, ecc = 0.0;
		   double   tolrel = 0.0, tolabs = 0.0, y0 = 0.0;
		   double   x, y, lam, phi;
		   double[] chiconst = null;
		   int      nd, count;
		   
		   es = sph[1];
		   lam0 = parm[2];
		   phi0 = parm[6];
		   
		   if (dconst == null)
		   {
		      if ((c=constants(sph, parm)) == null) return 0;
		      dconst = c.getDvals();
		      iconst = c.getIvals();
		   }
		   if (PeMacros.PE_SPHERE(es))
		   {
		      ak0 = dconst[0];
		   }
		   else
		   {
		      ak0    = dconst[0];
		      ecomp  = dconst[1];
		      ecc    = dconst[2];
		      tolrel = dconst[4];
		      tolabs = dconst[5];
		      y0     = dconst[6];
		      chiconst = new double[dconst.Length - 7];
		      Array.Copy(dconst, 7, chiconst, 0, dconst.Length - 7);
		   }

		   count = 0;
		   for (nd=0; nd<n_in; nd++)
		   {
		      x = coord[nd,0];
		      y = coord[nd,1];
		      if (PeMacros.PE_SPHERE(es))
		      {
		         double ex, emx, d, s;
		         // ex and emx are e^(x/ak0) and e^(−x/ak0), so their half-sum and half-difference
		         // are the cosh and sinh of x/ak0. d adds back the phi0 that forward subtracted.
		         ex = Math.Exp(x / ak0);
		         emx = Math.Exp(-x / ak0);
		         d = y / ak0 + phi0;
		         s = 2.0 * Math.Sin(d) / (ex + emx);
		         // Rounding can push s just past ±1, where Asin would give NaN, so s is clamped to
		         // that range.
		         s = (PeMacros.PE_ABS(s) <= 1.0) ? s : ((s > 0.0) ? 1.0 : -1.0);
		         phi = Math.Asin(s);
		         lam = Math.Atan2(ex - emx, 2.0 * Math.Cos(d));
		         count++;
		      }
		      else
		      {
		         double tol, psi, chi;
		         PeDComplex w, u, sn, sn2, ell, csn, dsn, tmp, corr, res, deriv, next, step;
		         PeDComplex esn, at1, at2, result;
		         PeDComplex one = new PeDComplex(1.0, 0.0);
		         w = new PeDComplex();
		         w.real = (y + y0) / ak0;
		         w.imag = x / ak0;
		         u = w;

		         int iter = MAX_ITERATIONS;
		         bool converged = false;
		         while (iter-- > 0)
		         {
		            sn = PeMath2.dcomp_sn(u, es);
		            sn2 = PeMath2.dcomp_mult(sn, sn);
		            ell = PeMath2.dcomp_iellint2(u, es);
		            csn = PeMath2.dcomp_sub(one, sn2);
		            tmp = sn2;
		            tmp.real *= es;
		            tmp.imag *= es;
		            dsn = PeMath2.dcomp_sub(one, tmp);
		            corr = PeMath2.dcomp_mult(sn, PeMath2.dcomp_sqrt(PeMath2.dcomp_div(csn, dsn)));
		            corr.real *= es;
		            corr.imag *= es;
		            res = PeMath2.dcomp_sub(PeMath2.dcomp_sub(ell, corr), w);
		            tmp = PeMath2.dcomp_div(sn2, dsn);
		            tmp.real *= ecomp;
		            tmp.imag *= ecomp;
		            tmp = PeMath2.dcomp_sub(csn, tmp);
		            tmp.real *= es;
		            tmp.imag *= es;
		            deriv = PeMath2.dcomp_sub(dsn, tmp);
		            next = PeMath2.dcomp_sub(u, PeMath2.dcomp_div(res, deriv));
		            tol = tolabs + tolrel * PeMath2.dcomp_abs(next);
		            step = PeMath2.dcomp_sub(next, u);
		            u = next;
		            if (0.5 * PeMath2.dcomp_abs(step) < tol)
		            {
		               converged = true;
		               break;
		            }
		         }

		         if (converged)
		         {
		            sn = PeMath2.dcomp_sn(u, es);
		            esn = new PeDComplex();
		            esn.real = ecc * sn.real;
		            esn.imag = ecc * sn.imag;
		            at1 = PeMath2.dcomp_atanh(sn);
		            at2 = PeMath2.dcomp_atanh(esn);
		            at2.real *= ecc;
		            at2.imag *= ecc;
		            result = PeMath2.dcomp_sub(at1, at2);
		            // λ + iψ comes from atanh(sn) − ecc·atanh(ecc·sn). ψ becomes conformal
		            // latitude through 2·atan(e^ψ) − π/2, then geodetic latitude through the
		            // stored series.
		            lam = result.imag;
		            psi = result.real;
		            chi = 2.0 * Math.Atan(Math.Exp(psi)) - HALF_PI;
		            phi = PeMath3.chi_to_phi_wconst(es, chi, chiconst);
		            count++;
		         }
		         else
		         {
		            lam = Double.NaN;
		            phi = Double.NaN;
		         }
		      }
		      // lam0 is added back and the longitude wrapped by PeMath.delta, matching the
		      // subtraction forward made.
		      coord[nd,0] = PeMath.delta(lam + lam0);
		      coord[nd,1] = phi;
		   }
		   return count;
		}
		
		internal static PeConstants constants(double[] sph, double[] parm)
		{
		   PeConstants c = new PeConstants();
		   double   a  = sph[0];
		   double   es = sph[1];
		   double	k0 = parm[5];
		   double	phi0 = parm[6];
		   double	ak0, hak0;
		   double[] chiconst;
		   int      n_ivals = 2;
		   // n_dvals is 2 on a sphere and 25 otherwise, 18 of which hold the conformal series at
		   // dvals[7..24].
		   int      n_dvals = (PeMacros.PE_SPHERE(es)) ? 2 : 25;
		   
		   c.ivals = new int[n_ivals];
		   c.dvals = new double[n_dvals];
		   
		   c.ivals[0] = n_ivals;
		   c.ivals[1] = n_dvals;
		   
		   if (PeMacros.PE_SPHERE(es))
		   {
		      ak0 = a*k0;
		      hak0 = 0.5*ak0;
		      c.dvals[0] = ak0;
		      c.dvals[1] = hak0;
		   }
		   else
		   {
		      ak0 = a*k0;
		      double ecomp = 1.0 - es;
		      double ecc = Math.Sqrt(es);
		      double eps = 1.0;
		      double tolrel, tolabs, y0;
		      double sum = 2.0;
		      // Halves eps until 1 + eps rounds to 1. In IEEE doubles this ends at eps = 2^−53 ≈
		      // 1.1e−16, giving tolrel = 2^−52 ≈ 2.2e−16 and tolabs = √eps ≈ 1.05e−8.
		      while (sum > 1.0)
		      {
		         eps *= 0.5;
		         sum = 1.0 + eps;
		      }
		
		      tolrel = 2.0 * eps;
		      tolabs = Math.Sqrt(eps);
		      // For a nonzero origin latitude, y0 is the northing that forward gives for (lam0,
		      // phi0) with the same k0 and an origin latitude of 0. forward subtracts it and
		      // inverse adds it, so the origin lands at y = 0. Setting f[6] to 0 makes the nested
		      // constants call take the y0 = 0 branch, which ends the recursion.
		      if (!PeMacros.PE_ZERO(phi0))
		      {
		         double[] f = new double[16];
		         double[,] point = new double[1,2]; 
		         double lam0 = parm[2];
		         
		         point[0,0] = lam0;
		         point[0,1] = phi0;
		         f[2] = lam0;
		         f[6] = 0.0;
		         f[5] = k0;
		         PePrjTransverseMercatorComplex.forward(sph, f, 1, point, null, null);
		         y0 = point[0,1];
		      }
		      else
		         y0 = 0.0;

		      c.dvals[0] = ak0;
		      c.dvals[1] = ecomp;
		      c.dvals[2] = ecc;
		      c.dvals[3] = eps;
		      c.dvals[4] = tolrel;
		      c.dvals[5] = tolabs;
		      c.dvals[6] = y0;
		      chiconst = new double[c.dvals.Length - 7];
		      PeMath3.chi_conformal_constants(es, chiconst, 0);
		      Array.Copy(chiconst, 0, c.dvals, 7, chiconst.Length);
		   }
		   return c;
		}
	}
}
