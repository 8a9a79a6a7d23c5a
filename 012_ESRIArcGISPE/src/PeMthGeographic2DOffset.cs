/*
 * Forward and inverse share one loop, shift, which adds or subtracts the two offsets for every
 * point. defaults names the two parameters in the slots that loop reads.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Geographic 2D offsets: adds the longitude offset (parm[10]) and latitude offset (parm[11]),
	/// both already in radians, and subtracts them for the inverse.
	/// </summary>
	internal class PeMthGeographic2DOffset
	{
		internal static PeMethListEntry vector = new PeMethListEntry(PeMethodDefs.PE_MTH_GEOGRAPHIC_2D_OFFSET, "EPSG", "7.8.4",
			"Geographic_2D_Offset", new PeMethodFunction(forward), new PeMethodFunction(inverse), null,
			new PeGTDefaultsFunction(defaults));

		private static int shift(double[] parm, int n, double[,] coord, double sign)
		{
			for (int i = 0; i < n; i++)
			{
				// Longitude is wrapped back into [-π, π] by PeMath.delta, e.g. 3.1 + 0.1 = 3.2
				// becomes 3.2 - 2π ≈ -3.083; latitude is shifted as is.
				coord[i, 0] = PeMath.delta(coord[i, 0] + sign * parm[PeDefs.PE_PARM_DLON]);
				coord[i, 1] += sign * parm[PeDefs.PE_PARM_DLAT];
			}
			// All n points are converted, so the count given back is n.
			return n;
		}

		internal static int forward(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, int n, double[,] coord, double[] h)
		{
			return shift(parm, n, coord, 1.0);
		}

		internal static int inverse(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, int n, double[,] coord, double[] h)
		{
			return shift(parm, n, coord, -1.0);
		}

		internal static int defaults(PeParameter[] parms)
		{
			parms[PeDefs.PE_PARM_DLON] = PeParmList.getParameter(PeParameterDefs.PE_PAR_LONGITUDE_OFFSET);
			parms[PeDefs.PE_PARM_DLAT] = PeParmList.getParameter(PeParameterDefs.PE_PAR_LATITUDE_OFFSET);
			return 2;
		}
	}
}
