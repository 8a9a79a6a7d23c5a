/*
 * Gnomonic projection of a sphere of radius sph[0] about the centre longitude parm[10] and centre
 * latitude parm[11]. constants caches the cosine and sine of the centre latitude. forward and
 * inverse use the dconst the caller supplies, or build it themselves when dconst is null,
 * returning 0 if that fails. Points the projection cannot show get NaN coordinates and are left
 * out of the returned count, so the count can be below n_in.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	internal class PePrjGnomonic
	{
		internal static PeProjListEntry vector = new PeProjListEntry(43047, "ESRI", "10.1.0", "Gnomonic", new PeProjectionFunction(PePrjGnomonic.forward), new PeProjectionFunction(PePrjGnomonic.inverse), new PePCSConstFunction(PePrjGnomonic.constants));

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants cst = null;
			double a, r_lon_c, r_lat_c;
			a = sph[0];
			r_lon_c = parm[10];
			r_lat_c = parm[11];
			if (dconst == null)
			{
				cst = constants(sph, parm);
				if (cst == null)
				{
					return (0);
				}
				dconst = cst.getDvals();
				iconst = cst.getIvals();
			}
			double cosP = dconst[0];
			double sinP = dconst[1];

			double lat, lon, cosPc, sinPc, k, x, y, cosLat;
			int i;
			int count = 0;

			for (i = 0; i < n_in; i++)
			{
				lon = PeMath.delta(coord[i, 0] - r_lon_c);
				lat = coord[i, 1];
				cosLat = Math.Cos(lat);
				sinPc = Math.Sin(lat);
				cosPc = cosLat * Math.Cos(lon);
				// k is the cosine of the angular distance from the centre, and only points with k
				// clearly positive are projected. Example: with the centre on the equator, a point
				// at longitude offset 45° has k ≈ 0.7071, which gives x = a and y = 0.
				k = sinP * sinPc + cosP * cosPc;
				if (!PeMacros.PE_ZERO(k) && k > 0)
				{
					x = a / k;
					coord[i, 0] = x * cosLat * Math.Sin(lon);
					coord[i, 1] = x * (cosP * sinPc - sinP * cosPc);
					count++;
				}
				else
				{
					coord[i, 0] = double.NaN;
					coord[i, 1] = double.NaN;
				}
			}

			return (count);
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants cst = null;
			double a, r_lon_c, r_lat_c;
			a = sph[0];
			r_lon_c = parm[10];
			r_lat_c = parm[11];
			if (dconst == null)
			{
				cst = constants(sph, parm);
				if (cst == null)
				{
					return (0);
				}
				dconst = cst.getDvals();
				iconst = cst.getIvals();
			}
			double lam, phi;
			double cosP = dconst[0];
			double sinP = dconst[1];
			double x, y, rho, c, cosc, q, snc;
			int i;
			int count = 0;
			for (i = 0; i < n_in; i++)
			{
				x = coord[i, 0];
				y = coord[i, 1];
				rho = Math.Sqrt(x * x + y * y);
				// A point at the origin maps back to the centre latitude with a zero longitude
				// offset, which avoids dividing by rho below.
				if (PeMacros.PE_ZERO(rho))
				{
					lam = 0.0;
					phi = r_lat_c;
					count++;
				}
				else
				{
					// c is the angular distance of the point from the centre; only a positive
					// cosine of c gives a usable point.
					c = Math.Atan(rho / a);
					cosc = Math.Cos(c);
					if (cosc > 0)
					{
						snc = Math.Sin(c);
						phi = Math.Asin(cosc * sinP + y * snc * cosP / rho);
						lam = Math.Atan2(x * snc, rho * cosP * cosc - y * sinP * snc);
						count++;
					}
					else
					{
						lam = double.NaN;
						phi = double.NaN;
					}
				}
				coord[i, 0] = PeMath.delta(lam + r_lon_c);
				coord[i, 1] = phi;
			}
			return (count);
		}

		internal static PeConstants constants(double[] sph, double[] parm)
		{
			PeConstants cst = new PeConstants();
			double r_lat_c;
			double cosP, sinP;
			// ivals records the lengths of ivals and dvals themselves. dvals[0] and dvals[1] hold
			// the cosine and sine that forward and inverse read back as dconst[0] and dconst[1].
			int ilen = 2, dlen = 2;
			cst.ivals = new int[ilen];
			cst.dvals = new double[dlen];
			cst.ivals[0] = ilen;
			cst.ivals[1] = dlen;
			r_lat_c = parm[11];
			cosP = Math.Cos(r_lat_c);
			sinP = Math.Sin(r_lat_c);
			cst.dvals[0] = cosP;
			cst.dvals[1] = sinP;
			return (cst);
		}
	}
}
