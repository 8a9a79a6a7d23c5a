/*
 * Converts arrays of points in place between longitude/latitude in radians and Orthographic
 * projected x/y. The sphere has radius sph[0] and is centred on longitude parm[10] and latitude
 * parm[11]. forward and inverse either take precomputed constants or build them with constants(),
 * which stores the cosine and sine of the origin latitude. Each returns how many points it
 * converted and writes NaN for points it cannot place. vector registers the three functions
 * together as one projection entry.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PePrjOrthographic
	{
		internal static int forward(double[] sph, double[] parm, int n_in,
			double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants constParams = null;

			double a = sph[0];
			double lonc = parm[10];

			// Without caller-supplied constants they are computed for this call, and a null result
			// returns zero converted points.
			if (dconst == null)
			{
				constParams = constants(sph, parm);
				if (constParams == null)
				{
					return 0;
				}
				else
				{
					dconst = constParams.getDvals();
					iconst = constParams.getIvals();
				}
			}
			// sinphi0 receives cos(lat0) and cosphi0 receives sin(lat0), from the layout
			// constants() writes, and the formulas below use them that way.
			double sinphi0 = dconst[0];
			double cosphi0 = dconst[1];

			double x;
			double y;
			double sinphi;
			double cosphi;
			double coslam;
			double lam;
			double xval;
			double yval;

			int nout = 0;
			for (int i = 0; i < n_in; i++)
			{
				lam = PeMath.delta(coord[i, 0] - lonc);
				y = coord[i, 1];

				cosphi = System.Math.Cos(y);
				sinphi = System.Math.Sin(y);
				coslam = System.Math.Cos(lam);

				// x is the cosine of the angular distance from the centre, and a negative value
				// means the far hemisphere. Example: lat0 = 0, lam = 90°, lat 0 gives x = 0, which
				// is kept, so xval = a.
				x = cosphi0 * sinphi + sinphi0 * cosphi * coslam;
				if (x >= 0.0)
				{
					xval = a * cosphi * System.Math.Sin(lam);
					yval = a * (sinphi0 * sinphi - cosphi0 * cosphi * coslam);
					nout++;
				}
				else
				{
					xval = double.NaN;
					yval = double.NaN;
				}

				coord[i, 0] = xval;
				coord[i, 1] = yval;
			}
			return (nout);
		}
		internal static int inverse(double[] sph, double[] parm, int n_in,
			double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants constParams = null;
			double a = sph[0];
			double lonc = parm[10];
			double lat0 = parm[11];


			if (dconst == null)
			{
				constParams = constants(sph, parm);
				if (constParams == null)
				{
					return 0;
				}
				else
				{
					dconst = constParams.getDvals();
					iconst = constParams.getIvals();
				}
			}

			double xval;
			double yval;

			double sinphi0 = dconst[1];
			double cosphi0 = dconst[0];
			double x, y;
			double rh, c;
			double sinc, cosc, longitude, latitude;
			int nout = 0;

			for (int i = 0; i < n_in; i++)
			{
				x = coord[i, 0];
				y = coord[i, 1];

				rh = System.Math.Sqrt(x*x+y*y);
				// At the centre rh is near zero, where dividing by rh fails, so the point maps
				// straight to (lonc, lat0).
				if (PeMacros.PE_ZERO(rh))
				{
					longitude = 0.0;
					latitude = lat0;
					nout++;
				}
				else if (rh <= a)
				{
					// c is the angular distance from the centre. The rh <= a test keeps rh/a
					// within asin's domain, and points beyond the disc get NaN.
					c = System.Math.Asin(rh / a);
					cosc = System.Math.Cos(c);
					sinc = System.Math.Sin(c);

					// For an origin at either pole a simpler atan2 form is used, with y scaled by
					// PE_SGN(1.0, -lat0).
					longitude = PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), PeDefs.PE_PI2)
						? System.Math.Atan2(x, y * PeMacros.PE_SGN(1.0, (-lat0)))
			            : System.Math.Atan2(x * sinc, rh * cosphi0 * cosc - y * sinphi0 * sinc);
			        latitude = System.Math.Asin(cosc * sinphi0 + y * sinc * cosphi0 / rh);
					nout++;
				}
				else
				{
					longitude = double.NaN;
					latitude = double.NaN;
				}

				// Adding lonc undoes the central-meridian shift that forward subtracts.
				coord[i, 0] = PeMath.delta(longitude + lonc);
				coord[i, 1] = latitude;
			}
			return nout;
		}
		internal static PeConstants constants(double[] sph, double[] parm)
		{
			PeConstants constp = new PeConstants();

			double lat0 = parm[11];

			// ivals records the two array lengths, and dvals holds cos(lat0) then sin(lat0).
			int nivals = 2;
			int ndvals = 2;
			constp.ivals = new int[nivals];
			constp.dvals = new double[ndvals];

			constp.ivals[0] = nivals;
			constp.ivals[1] = ndvals;

			double cosphi0 = System.Math.Cos(lat0);
			double sinphi0 = System.Math.Sin(lat0);

			constp.dvals[0] = cosphi0;
			constp.dvals[1] = sinphi0;

			return (constp);
		}
		/// <summary>
		/// Registers the projection under code 43041 with its forward, inverse and constants
		/// functions.
		/// </summary>
		internal static PeProjListEntry vector = new PeProjListEntry(43041,
			"ESRI",
			"10.1.0",
			"Orthographic",
			new PeProjectionFunction(forward),
			new PeProjectionFunction(inverse),
			new PePCSConstFunction(constants)
		);
	}
}
