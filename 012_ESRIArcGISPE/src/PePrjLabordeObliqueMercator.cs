/*
 * Laborde oblique Mercator projection on a sphere or ellipsoid, in three static functions.
 * constants packs precomputed values into a PeConstants; forward and inverse take that dconst
 * array or build it themselves when given null. Forward first maps latitude onto a sphere. It then
 * rotates each point into an oblique frame by the angle whose cosine and sine sit in slots 3 and
 * 4, and applies the complex cubic w + c·w³. Inverse undoes the cubic by Newton iteration and then
 * reverses the rotation and the latitude mapping. Both functions overwrite coord in place and
 * return the number of points processed.
 */
using System;
 
namespace ESRI.ArcGIS.PE
{
	internal class PePrjLabordeObliqueMercator
	{
		/* Forward projector for Laborde oblique mercator */
		static internal int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants prjc = null;
			double unit;
			double lam,sphphi,lamc,x,y,chi,s,f1,f2,f3;
			double[] z2 = new double[18];
			
			unit = sph[0];
			sphphi = sph[1];
			lamc = parm[10];

			// With no precomputed constants passed in, they are built here for this call alone.
			if (dconst == null) 
			{
				prjc = constants(sph,parm);
				dconst = prjc.getDvals();
			}
			// The layout is set by constants: exponent, latitude constant, scale, rotation cosine
			// and sine, then four cubic coefficients.
			double a1 = dconst[0];
			double kcos = dconst[1];
			double k1 = dconst[2];
			double cosg = dconst[3];
			double sing = dconst[4];
			double l1 = dconst[5];
			double l2 = dconst[6];
			double l3 = dconst[7];
			double l4 = dconst[8];

			// This is constant and needs to not be called in each loop iteration.
			if (!PeMacros.PE_SPHERE(sphphi)) 
			{
				// On the ellipsoid, slots 9 onward hold the 18 conformal-latitude constants that
				// phi_to_chi_wconst needs.
				System.Array.Copy(dconst,9,z2,0,dconst.Length-9);
			}
			int i;
			int nc = 0;
			for (i=0; i < n_in; i++)
			{
				// The longitude from the origin meridian parm[10] is wrapped by delta and then
				// scaled by the exponent a1.
				lam = PeMath.delta(coord[i,0]-lamc);
				chi = coord[i,1];
				s = a1*lam;
				double cosl = Math.Cos(s);
				double sinl = Math.Sin(s);
				//	Compute ssc.
				if (PeMacros.PE_SPHERE(sphphi)) 
				{
					f2 = chi;
				} 
				else 
				{
					f2 = PeMath3.phi_to_chi_wconst(sphphi,chi,z2);
				}
				// At a pole the cosine is set to 0 and the sine to ±1 directly, because the ratio
				// (1+f1)/(1−f1) would be infinite there.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(f2),1.5707963267948966))
				{
					f3 = PeMacros.PE_SGN(1.5707963267948966,f2);
					f1 = 0;
					chi = PeMacros.PE_SGN(1.0,f2);
				}
				else
				{
					f1 = Math.Sin(f2);
					// On the sphere the latitude passes through unchanged. Otherwise it maps to
					// the sphere latitude; the constants are chosen so that parm[11] maps to
					// asin(sinp1).
					f3 = PeMacros.PE_SPHERE(sphphi) ? f2 : 2.0 * Math.Atan(kcos * Math.Pow((1.0 + f1)/(1.0 - f1),a1/2.0)) - 1.5707963267948966;
					f1 = Math.Cos(f3);
					chi = Math.Sin(f3);
				}
				/* compute t, and tp */
				f2 = f1 * cosl;
				f1 *= sinl;
				double t2 = f2 * cosg + chi * sing;
				double t4 = f1;
				double tp1 = f2 * -sing + chi * cosg;
				s = PeMath2.zabs(t2,tp1);
				// A point lying on the oblique axis has no defined angle, so it gets lam 0 and an
				// infinite isometric coordinate.
				if (PeMacros.PE_ZERO(s))
				{
					lam = 0.0;
					s = t4 >= 0.0 ? double.PositiveInfinity : double.NegativeInfinity;
				}
				else
				{
					lam = Math.Atan2(tp1,t2);
					// s = atanh(t4) is the isometric coordinate along the oblique frame.
					s = 0.5 *  Math.Log((1.0 + t4)/(1.0 - t4));
				}
				double lam2 = lam*lam;
				double lam3 = lam2*lam;
				double s2 = s*s;
				double s3 = s2*s;
				double s2lam = s2*lam;
				double sl2 = s*lam2;
				// Because l2 = 3·l4 and l3 = 3·l1, these two lines equal (y + i·x)/k1 = w + c·w³,
				// where w = lam + i·s and c = l1 + i·l4. For example, azimuth 0 makes every
				// coefficient zero, so x = k1·s and y = k1·lam.
				x = k1 * (s + l4*lam3 + l3*sl2 - l2*s2lam - l1*s3);
				y = k1 * (lam + l1*lam3 - l2*sl2 - l3*s2lam + l4*s3);
				coord[i,0] = x;
				coord[i,1] = y;
				// Every point is counted, so nc ends equal to n_in.
				nc++;
			} 
			 return nc;
		}

		/* Inverse projector for Laborde oblique mercator */
		static internal int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants prjc = null;
			double unit,lam,sphphi,lamc,x,y,chi,z,phi,s,f1,f2,f3,sinp;
			double[] z2 = new double[18];
			PeDComplex tb = new PeDComplex();
			PeDComplex ab = new PeDComplex();
			PeDComplex a2 = new PeDComplex();
			PeDComplex ap = new PeDComplex();
			PeDComplex zp = new PeDComplex();
			PeDComplex twozz = new PeDComplex();
			PeDComplex zz = new PeDComplex();


			unit = sph[0];
			sphphi = sph[1];
			lamc = parm[10];

			if (dconst == null) 
			{
				prjc = constants(sph,parm);
				dconst = prjc.getDvals();
			}
			double b1 = dconst[0];
			double kcos = dconst[1];
			double k1 = dconst[2];
			double cosg = dconst[3];
			double sing = dconst[4];
			z = dconst[5];
			double zz1 = dconst[6];
			double z2i = dconst[7];
			double z3 = dconst[8];
            
			if (!PeMacros.PE_SPHERE(sphphi)) 
			{
				System.Array.Copy(dconst,9,z2,0,dconst.Length-9);
			}
			int i;
			int nc = 0;
			for (i=0;i < n_in; i++)
			{
				// The real part takes y and the imaginary part takes x, so that tb = (y + i·x)/k1,
				// the same form forward produces.
				tb.real = (coord[i,1])/k1;
				tb.imag = (coord[i,0])/k1;
				ab.real = z;
				ab.imag = z3;
				ap = PeMath2.dcomp_add(tb,PeMath2.dcomp_mult(ab,PeMath2.dcomp_mult(tb,PeMath2.dcomp_mult(tb,tb))));
				a2 = PeMath2.dcomp_div(tb,ap);
				// This is a Newton iteration solving a + c·a³ = tb, where each step sets a = (tb +
				// 2c·a³)/(1 + 3c·a²). It stops only when the real part of the residual passes
				// PE_ZERO, and it has no step limit.
				while (true)
				{
					zp = PeMath2.dcomp_sub(tb,PeMath2.dcomp_add(a2,PeMath2.dcomp_mult(ab,PeMath2.dcomp_mult(a2,PeMath2.dcomp_mult(a2,a2)))));
					if (PeMacros.PE_ZERO(zp.real)) break;
					twozz = PeMath2.dcomp_mult(a2,a2);
					zz = PeMath2.dcomp_mult(twozz,a2);
					ap = PeMath2.dcomp_mult(ab,zz);
					ap.real *= 2.0;
					ap.imag *= 2.0;
					ap = PeMath2.dcomp_add(tb,ap);
					twozz = PeMath2.dcomp_mult(ab,twozz);
					twozz.real = twozz.real * 3.0;
					twozz.imag = twozz.imag * 3.0;
					twozz.real = twozz.real + 1.0;
					a2 = PeMath2.dcomp_div(ap,twozz);
				}
				phi = a2.real;
				// From the imaginary part s, these steps give 1 − 2/(e^{2s}+1) = tanh(s), which
				// undoes forward's atanh.
				lam = Math.Exp(a2.imag);
				lam = lam*lam+1.0;
				s = 1.0-2.0/(lam);
				zz1 = Math.Sqrt(1.0-s*s);
				z2i = Math.Sin(phi);
				chi = Math.Cos(phi);
				f1 = zz1*chi;
				f2 = s;
				f3 = zz1*z2i;
				// This rotates back by the same cosg and sing, the transpose of forward's
				// rotation.
				chi = f1*cosg - f3*sing;
				f3 = f1*sing + f3*cosg;
				phi = PeMath2.zabs(chi,f2);
				// On the oblique axis the longitude is undefined, so it becomes 0 and the latitude
				// goes to ±π/2.
				if (PeMacros.PE_ZERO(phi)) 
				{
					lam = 0.0;
					sinp = f3 >= 0.0 ? 1.0 : -1.0;
				} 
				else 
				{
					lam = Math.Atan2(f2,chi);
					sinp = f3;
				}
				// Dividing by b1 reverses forward's scaling of the longitude by a1.
				x = PeMath.delta(lam / b1 + lamc);
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(sinp),1.0))
				{
					y = PeMacros.PE_SGN(1.5707963267948966,sinp);
				}
				else
				{
					// This inverts forward's latitude formula. On the sphere, kcos = 1 and b1 = 1
					// give lam = 2/(1−sinp), so asin(1 − 2/lam) = asin(sinp).
					lam = 1.0 + Math.Pow((1.0 + sinp)/((1.0-sinp)*kcos*kcos),1.0/b1);
					chi = Math.Asin(1.0 - 2.0/lam);
					y = PeMath3.chi_to_phi_wconst(sphphi,chi,z2);
				}
				coord[i,0] = x;
				coord[i,1] = y;
				nc++;
			}
			return nc;
		}

		/* Compute constants for Laborde oblique mercator */
		static internal PeConstants constants(double[] sph, double[] parm) 
		{
			double unit;
			double sphphi;
			double lat1;
			double alfa;
			double sinp1;
			double[] z2;
			double f1;
			double f2;
			double f3;
			double chi1;
			double sinc;
			double azimuth;
			double chi;
			double sl;
			double cl;
			PeConstants ret;
			int iv,dv;

			unit = sph[0];
			sphphi = sph[1];
			azimuth = parm[7];
			alfa = parm[5];
			lat1 = parm[11];
			ret = new PeConstants();

			//	integer variables
			iv = 2;
			//	Double variables
			if (PeMacros.PE_SPHERE(sphphi)) 
			{
				// On the sphere only slots 0–8 are used. The ellipsoid adds 18 conformal
				// constants, for 27 in all.
				dv = 9;
			} 
			else 
			{
				dv = 27;
			}
			ret.ivals = new int[iv];
			ret.dvals = new double[dv];
			ret.ivals[0] = iv;
			ret.ivals[1] = dv;
			if (PeMacros.PE_SPHERE(sphphi)) 
			{
				// On the sphere the exponent and latitude constant are 1, and the rotation comes
				// straight from parm[11].
				f1 = 1.0;
				f2 = unit*alfa;
				chi1 = 1.0;
				sinc = Math.Cos(lat1);
				sinp1 = Math.Sin(lat1);
			} 
			else 
			{
				// When the latitude parm[11] is at a pole, slots 9–26 stay zero.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat1),1.5707963267948966)) 
				{
					f1 = 1.0;
					f2 = unit*alfa / Math.Sqrt(1.0 - sphphi);
					chi1 = 1.0;
					sinc = 0.0;
					sinp1 = PeMacros.PE_SGN(1.0,lat1);
				} 
				else 
				{
					z2 = new double[18];
					PeMath3.chi_conformal_constants(sphphi,z2,0);
					System.Array.Copy(z2,0,ret.dvals,9,z2.Length);
					double coslat = Math.Cos(lat1);
					double sinlat = Math.Sin(lat1);
					// f2 is the scaled radius, f1 the exponent and sinp1 the sine of the sphere
					// latitude. chi1 is solved so that forward sends parm[11] exactly to
					// asin(sinp1).
					f2 = unit*alfa * Math.Sqrt(1.0 - sphphi)/(1.0-sphphi*sinlat*sinlat);
					f1 = Math.Sqrt(1.0 + sphphi*coslat*coslat*coslat*coslat/(1.0-sphphi));
					sinp1 = Math.Sin(lat1)/f1;
					sinc = Math.Sqrt(1.0 - sinp1*sinp1);
					sl = Math.Sin(PeMath3.phi_to_chi_wconst(sphphi,lat1,z2));
					chi1 = Math.Sqrt((1.0+sinp1)/(1.0-sinp1) * Math.Pow((1.0-sl)/(1.0+sl),f1));
				}
			}
			// These lines turn the azimuth parm[7] into the cubic coefficients. For example, an
			// azimuth of π/2 (sin 1, cos 0) gives slots 5–8 of 1/6, 0, 0.5 and 0.
			f3 = Math.Sin(azimuth);
			cl = Math.Cos(azimuth);
			sl = f3*f3/6.0;
			f3 = f3*cl/6.0;
			chi = sl;
			cl = sl*3.0;
			sl = f3;

			ret.dvals[0] = f1;
			ret.dvals[1] = chi1;
			ret.dvals[2] = f2;
			ret.dvals[3] = sinc;
			ret.dvals[4] = sinp1;
			ret.dvals[5] = chi;
			ret.dvals[6] = f3*3.0;
			ret.dvals[7] = cl;
			ret.dvals[8] = sl;
			return ret;
		}

		/* Projection entry in coordinate system table */
		static internal PeProjListEntry vector = new PeProjListEntry(
			43063,
			"ESRI",
			"10.1.0",
			"Laborde_Oblique_Mercator",
			new PeProjectionFunction(forward),
			new PeProjectionFunction(inverse),
			new PePCSConstFunction(constants));
	}
}
