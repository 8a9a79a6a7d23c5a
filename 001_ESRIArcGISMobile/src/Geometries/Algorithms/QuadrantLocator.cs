/*
 * Classifies the direction from one point to another into quadrants 0 to 3, counted
 * counterclockwise from +X,+Y. A zero vector is rejected.
 */
using System;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Geometries.Algorithms
{
	internal static class QuadrantLocator
	{
		public static int ComputeQuadrantLocation(double dx, double dy)
		{
			if (dx == 0 && dy == 0)
			{
				throw new ArgumentException(
					String.Format(Properties.Resources.ArgumentException_CannotComputeQuadrant, dx, dy));
			}

			// Zero components count as positive, so (0, -1) gives 3 and (-1, 0) gives 1.
			if (dx >= 0)
			{
				if (dy >= 0)
					return 0;
				else
					return 3;
			}
			else
			{
				if (dy >= 0)
					return 1;
				else
					return 2;
			}
		}

		public static int ComputeQuadrantLocation(Coordinate c0, Coordinate c1)
		{
			double dx = c1.X - c0.X;
			double dy = c1.Y - c0.Y;
			return ComputeQuadrantLocation(dx, dy);
		}
	}
}
