/*
 * Shifts and rotates the output of the two-point oblique Mercator. forward runs
 * PePrjHotineTwoPoint.forward and then rotates each projected pair. inverse undoes the rotation
 * first and then runs PePrjHotineTwoPoint.inverse. Both read one constants array from
 * PePrjHotineTwoPoint.constants, building it when dconst is null. vector registers the three
 * functions.
 */
namespace ESRI.ArcGIS.PE
{
	//----------------------------------------------------------------------
	// Hotine_Oblique_Mercator_Two_Point_Center
	//----------------------------------------------------------------------

	internal class PePrjHotineObliqueMercatorTwoPointCenter
	{
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants c = null;
			if (dconst == null)
			{
				c = constants(sph, parm);
				if (c == null)
				{
					return 0;
				}
				dconst = c.getDvals();
				iconst = c.getIvals();
			}

			double fa, x0, y0;
			double tmp;
			// Indices 5 and 6 hold the sine and cosine terms of the rotation, and index 7 holds
			// the offset taken from coord[k, 1]; all three are set in
			// PePrjHotineTwoPoint.constants.
			double lc = dconst[5];
			double sr = dconst[6];
			double cr = dconst[7];
			int k;

			// dconst is non-null here, so the two-point forward reuses it rather than recomputing;
			// the rotation below then runs over all n_in points.
			int no_of_points = PePrjHotineTwoPoint.forward(sph, parm, n_in, coord, iconst, dconst);
			for (k = 0; k < n_in; k++)
			{
				y0 = coord[k, 0];
				x0 = coord[k, 1];
				// Subtract the offset from the second coordinate, then rotate the pair; inverse
				// applies the transposed rotation and adds the offset back.
				x0 = x0 - cr;
				tmp = y0 * sr + x0 * lc;
				fa = x0 * sr - y0 * lc;
				coord[k, 0] = tmp;
				coord[k, 1] = fa;
			}

			return no_of_points;
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants c = null;
			if (dconst == null)
			{
				c = constants(sph, parm);
				if (c == null)
				{
					return 0;
				}
				dconst = c.getDvals();
				iconst = c.getIvals();
			}

			double fa, x0, y0;
			double tmp;
			double lc = dconst[5];
			double sr = dconst[6];
			double cr = dconst[7];
			int k;

			for (k = 0; k < n_in; k++)
			{
				y0 = coord[k, 0];
				x0 = coord[k, 1];
				// This is the transpose of forward's rotation, applied before the two-point
				// inverse because forward rotated after projecting.
				tmp = y0 * sr - x0 * lc;
				fa = x0 * sr + y0 * lc;
				fa = fa + cr;
				coord[k, 0] = tmp;
				coord[k, 1] = fa;
			}

			int no_of_points = PePrjHotineTwoPoint.inverse(sph, parm, n_in, coord, iconst, dconst);
			return no_of_points;
		}

		internal static PeConstants constants(double[] sph, double[] parm)
		{
			return PePrjHotineTwoPoint.constants(sph, parm);
		}

		/// <summary>
		/// Registers the projection under code 43035 with forward, inverse and constants as its
		/// functions.
		/// </summary>
		internal static PeProjListEntry vector = new PeProjListEntry(43035, "ESRI",
	"10.1.0",
		"Hotine_Oblique_Mercator_Two_Point_Center", new PeProjectionFunction(PePrjHotineObliqueMercatorTwoPointCenter.forward), new PeProjectionFunction(PePrjHotineObliqueMercatorTwoPointCenter.inverse),
	new PePCSConstFunction(PePrjHotineObliqueMercatorTwoPointCenter.constants));


	}

}
