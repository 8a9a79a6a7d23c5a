using System;
using System.Runtime.CompilerServices;
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Vertical transformation that adds an offset plus north and east slope terms to heights.
	/// </summary>
	internal class PeVtmVerticalOffsetandSlope
	{
		internal static PeVTMethListEntry vector = new PeVTMethListEntry(129657, "ESRI", "10.1.0", "Vertical_Offset_and_Slope", new PeVTMethodFunction(PeVtmVerticalOffsetandSlope.forward), new PeVTMethodFunction(PeVtmVerticalOffsetandSlope.inverse), null, new PeVTDefaultsFunction(PeVtmVerticalOffsetandSlope.defaults));
		/// <summary>
		/// Coordinates are scaled by unit_factor into radians. The terms are offset parm[0], north
		/// slope parm[13] scaled by the meridian term at origin latitude parm[6], and east slope
		/// parm[14] scaled by the term at parm[6] times the cosine of the second coordinate. Only
		/// direction 0 or 1 changes heights, and the return value counts the points that changed.
		/// </summary>
		private static int transform(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int transform_direction, int n, double[,] coord, double[] h)
		{
			double a = sph[0];
			double b = sph[1];
			double offset = parm[0];
			double northSlope = parm[13];
			double eastSlope = parm[14];
			double lat0 = parm[6];
			double lon0 = parm[2];
			double northFactor = PeMath.m(a, b, lat0);
			double eastFactor = PeMath.m(a, b, lat0);
			int changed = 0;
			for (int i = 0; i < n; i++)
			{
				double lon = coord[i, 0] * unit_factor;
				double lat = coord[i, 1] * unit_factor;
				// The difference from the origin is passed through PeMath.delta before it is used.
				double dLon = PeMath.delta(lon - lon0);
				double dLat = PeMath.delta(lat - lat0);
				switch (transform_direction)
				{
				case 0:
					h[i] = (h[i] * axis1_direction + northSlope * northFactor * dLat + eastSlope * eastFactor * dLon * System.Math.Cos(lat)) * axis2_direction + offset;
					changed++;
					break;
				case 1:
					// Removes the offset and second axis sign first, then the slope terms and first axis
					// sign, which makes this the inverse of direction 0 when both axis directions are ±1.
					h[i] = ((h[i] - offset) * axis2_direction - northSlope * northFactor * dLat - eastSlope * eastFactor * dLon * System.Math.Cos(lat)) * axis1_direction;
					changed++;
					break;
				}
			}
			return changed;
		}
		internal static int forward(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int n, double[,] coord, double[] h)
		{
			return PeVtmVerticalOffsetandSlope.transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 0, n, coord, h);
		}
		internal static int inverse(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int n, double[,] coord, double[] h)
		{
			return PeVtmVerticalOffsetandSlope.transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 1, n, coord, h);
		}
		/// <summary>
		/// Fills only slots 0, 2, 6, 13 and 14, the same indexes transform reads. The parms array
		/// must have at least 15 entries.
		/// </summary>
		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(100060);
			parms[2] = PeParmList.getParameter(100062);
			parms[6] = PeParmList.getParameter(100061);
			parms[13] = PeParmList.getParameter(100063);
			parms[14] = PeParmList.getParameter(100064);
			return 1;
		}
	}
}
