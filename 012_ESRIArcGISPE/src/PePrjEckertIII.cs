using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Projection: Eckert III

	/// </summary>
	internal class PePrjEckertIII
	{
 
		/// <summary>
		/// This normalising constant makes the frame 4a/ECKIII tall on each side, about 0.845a, and
		/// a full 2·hFactor·2π wide at the equator.
		/// </summary>
		private const double ECKIII = 4.736662856426298;   /* = sqrt(PI*(4+PI)) */
		/// <summary Projection forward method />		
		/// <param name="sph"> set of spheroidal parameters associated with the ellipsoid </param>
		/// <param name="parm"> set of projection parameters specific to this transformation </param>
		/// <param name="n_in"> count of points to transform </param>
		/// <param name="coord"> arrays of input x/y or lon/lat </param>
		/// <param name="iconst"> array containing ivals stored as a part of PeConstants </param>
		/// <param name="dconst"> array containing dvals stored as a part of PeConstants </param>
		/// <returns> count of points transformed</returns>
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double a;
			double lon0;
			double lat, lon;
			double x, y;
			double hFactor, fFactor, frac;

			int n_out;
			int i;
			a = sph[0];
			// This projection reads its central meridian from parm[2], not parm[10]. It also uses
			// only the sphere radius and does no false easting.
			lon0 = parm[2];

			hFactor = a * 2.0 / ECKIII;
			fFactor = a * 4.0 / ECKIII;
			n_out = 0;
			for (i=0; i<n_in; i++)
			{
				lat = coord[i,1];
				lon = PeMath.delta(coord[i,0]-lon0);
				// frac goes from -1 to 1 over the latitude range. For example, lat = π/4 gives
				// frac = 0.5 and a width factor of 1 + √0.75 ≈ 1.866.
				frac = 2.0 * lat / System.Math.PI;
				x = lon * hFactor * (1.0 + System.Math.Sqrt(1.0 - frac * frac));
				y = lat * fFactor;

				coord[i,0] = x;
				coord[i,1] = y;

				n_out++;
			}
			return n_out;
		}

		/// <summary Projection inverse method />
		/// <param name="sph"> set of spheroidal parameters associated with the ellipsoid </param>
		/// <param name="parm"> set of projection parameters specific to this transformation </param>
		/// <param name="n_in"> count of points to transform </param>
		/// <param name="coord"> arrays of input x/y or lon/lat </param>
		/// <param name="iconst"> array containing ivals stored as a part of PeConstants </param>
		/// <param name="dconst"> array containing dvals stored as a part of PeConstants </param>
		/// <returns> count of points transformed</returns>
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double a;
			double lon0;
			double lat, lon;
			double x, y;
			double hFactor, fFactor, frac;

			int n_out;
			int i;
			a = sph[0];
			lon0 = parm[2];

			hFactor = a * 2.0 / ECKIII;
			fFactor = a * 4.0 / ECKIII;
			n_out = 0;
			for (i=0; i<n_in; i++)
			{
				x = coord[i,0];
				y = coord[i,1];
				// If y is past the pole line, |frac| > 1 and the square root gives NaN, yet the
				// point is still counted.
				lat = y / fFactor;
				frac = 2.0 * lat / System.Math.PI;
				lon = x / hFactor / (1.0 + System.Math.Sqrt(1.0 - frac * frac));
				coord[i,1] = lat;
				coord[i,0] = PeMath.delta(lon+lon0);
				n_out++;
			}
			return n_out;
		}

		internal static PeProjListEntry vector = new PeProjListEntry(
			43013, "ESRI", "10.1.0", "Eckert_III",
			new PeProjectionFunction(PePrjEckertIII.forward),
			new PeProjectionFunction(PePrjEckertIII.inverse),
			null);
	}

}
