/*
 * Gives one entry point to four kinds of lines on an ellipsoid: geodesic, loxodrome, great
 * elliptic and normal section. Each kind has distance, coordinate and densify wrappers, and
 * geodesics also have meridian and equator intersections. Results come back through PeDouble
 * holders. The geodetic_* methods choose the implementation by linetype, with unknown values
 * treated as geodesic. geodetic_densify_segment builds a segment's points from one distance call
 * and repeated coordinate calls. PeInteger is a small mutable int holder.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	public class PeLineType
	{
		//=====================================================================
		//                  G E O D E S I C
		//=====================================================================
		public static void geodesic_distance(double a, double e2, double lam1, double phi1, double lam2, double phi2,
			PeDouble distance, PeDouble az12, PeDouble az21)
		{
			// Outputs are written into the PeDouble holders, not returned.
			PeLineTypeGeodesic.distance(a, e2, lam1, phi1, lam2, phi2, distance, az12, az21);
		}

		//---------------------------------------------------------------------
		public static void geodesic_coordinate(double a, double e2, double lam1, double phi1, double distance, double az12,
			PeDouble lam2, PeDouble phi2)
		{
			PeLineTypeGeodesic.coordinate(a, e2, lam1, phi1, distance, az12, lam2, phi2);
		}

		//---------------------------------------------------------------------
		public static int geodesic_densify_segment(double a, double e2, double lam1, double phi1, double lam2, double phi2,
			double[,] coord, double interval, int numpts)
		{
			return PeLineTypeGeodesic.densify_segment(a, e2, lam1, phi1, lam2, phi2, coord, interval, numpts);
		}

		//---------------------------------------------------------------------
		public static void geodesic_longitude_intersect(double a, double e2, double lam1, double phi1, double az1, double lamx,
			PeDouble phix, PeDouble dist1x, PeDouble az1x, PeDouble azx1)
		{
			// Finds where a line leaving (lam1, phi1) on azimuth az1 meets longitude lamx.
			PeLineTypeGeodesic.longitude_intersect(a, e2, lam1, phi1, az1, lamx, phix, dist1x, az1x, azx1);
		}

		//---------------------------------------------------------------------
		public static void geodesic_equator_intersect(double a, double e2, double lam1, double phi1, double az1,
			PeDouble lamx, PeDouble dist1x, PeDouble az1x, PeDouble azx1)
		{
			PeLineTypeGeodesic.equator_intersect(a, e2, lam1, phi1, az1, lamx, dist1x, az1x, azx1);
		}

		//=====================================================================
		//                  L O X O D R O M E
		//=====================================================================
		public static void loxodrome_distance(double a, double e2, double lam1, double phi1, double lam2, double phi2,
			PeDouble distance, PeDouble az12, PeDouble az21)
		{
			PeLineTypeLoxodrome.distance(a, e2, lam1, phi1, lam2, phi2, distance, az12, az21);
		}

		//---------------------------------------------------------------------
		public static void loxodrome_coordinate(double a, double e2, double lam1, double phi1, double distance, double az12,
			PeDouble lam2, PeDouble phi2)
		{
			PeLineTypeLoxodrome.coordinate(a, e2, lam1, phi1, distance, az12, lam2, phi2);
		}

		//---------------------------------------------------------------------
		public static int loxodrome_densify_segment(double a, double e2, double lam1, double phi1, double lam2, double phi2,
			double[,] coord, double interval, int numpts)
		{
			return PeLineTypeLoxodrome.densify_segment(a, e2, lam1, phi1, lam2, phi2, coord, interval, numpts);
		}

		//=====================================================================
		//                  G R E A T   E L L I P T I C
		//=====================================================================
		public static void great_elliptic_distance(double a, double e2, double lam1, double phi1, double lam2, double phi2,
			PeDouble distance, PeDouble az12, PeDouble az21)
		{
			PeLineTypeGreatElliptic.distance(a, e2, lam1, phi1, lam2, phi2, distance, az12, az21);
		}

		//---------------------------------------------------------------------
		public static void great_elliptic_coordinate(double a, double e2, double lam1, double phi1, double distance,
			double az12, PeDouble lam2, PeDouble phi2)
		{
			PeLineTypeGreatElliptic.coordinate(a, e2, lam1, phi1, distance, az12, lam2, phi2);
		}

		//---------------------------------------------------------------------
		public static int great_elliptic_densify_segment(double a, double e2, double lam1, double phi1, double lam2, double phi2,
			double[,] coord, double interval, int numpts)
		{
			return PeLineTypeGreatElliptic.densify_segment(a, e2, lam1, phi1, lam2, phi2, coord, interval, numpts);
		}

		//=====================================================================
		//                  N O R M A L   S E C T I O N
		//=====================================================================
		public static void normal_section_distance(double a, double e2, double lam1, double phi1, double lam2, double phi2,
			PeDouble distance, PeDouble az12, PeDouble az21)
		{
			PeLineTypeNormalSection.distance(a, e2, lam1, phi1, lam2, phi2, distance, az12, az21);
		}

		//---------------------------------------------------------------------
		public static void normal_section_coordinate(double a, double e2, double lam1, double phi1, double distance,
			double az12, PeDouble lam2, PeDouble phi2)
		{
			PeLineTypeNormalSection.coordinate(a, e2, lam1, phi1, distance, az12, lam2, phi2);
		}

		//---------------------------------------------------------------------
		public static int normal_section_densify_segment(double a, double e2, double lam1, double phi1, double lam2,
			double phi2, double[,] coord, double interval, int numpts)
		{
			return PeLineTypeNormalSection.densify_segment(a, e2, lam1, phi1, lam2, phi2, coord, interval, numpts);
		}

		//=====================================================================
		//                    L I N E T Y P E  R O U T I N E S
		//=====================================================================
		public static void geodetic_distance(double a,
		double e2,
		double lam1,
		double phi1,
		double lam2,
		double phi2,
		PeDouble distance,
		PeDouble az12,
		PeDouble az21,
		int linetype)
		{
			// The default label shares the geodesic branch, so any unlisted linetype measures a
			// geodesic.
			switch (linetype)
			{
				case PeDefs.PE_LINETYPE_GEODESIC:
				default:
					PeLineType.geodesic_distance(a, e2, lam1, phi1, lam2, phi2, distance, az12, az21);
					break;
				case PeDefs.PE_LINETYPE_GREAT_ELLIPTIC:
					PeLineType.great_elliptic_distance(a, e2, lam1, phi1, lam2, phi2, distance, az12, az21);
					break;
				case PeDefs.PE_LINETYPE_NORMAL_SECTION:
					PeLineType.normal_section_distance(a, e2, lam1, phi1, lam2, phi2, distance, az12, az21);
					break;
				case PeDefs.PE_LINETYPE_LOXODROME:
					PeLineType.loxodrome_distance(a, e2, lam1, phi1, lam2, phi2, distance, az12, az21);
					break;
			}
		}

		//---------------------------------------------------------------------
		public static void geodetic_coordinate(double a,
		double e2,
		double lam1,
		double phi1,
		double distance,
		double az12,
		PeDouble lam2,
		PeDouble phi2,
		int linetype)
		{
			switch (linetype)
			{
				// As in geodetic_distance, unknown linetypes fall back to geodesic.
				case PeDefs.PE_LINETYPE_GEODESIC:
				default:
					PeLineType.geodesic_coordinate(a, e2, lam1, phi1, distance, az12, lam2, phi2);
					break;
				case PeDefs.PE_LINETYPE_GREAT_ELLIPTIC:
					PeLineType.great_elliptic_coordinate(a, e2, lam1, phi1, distance, az12, lam2, phi2);
					break;
				case PeDefs.PE_LINETYPE_NORMAL_SECTION:
					PeLineType.normal_section_coordinate(a, e2, lam1, phi1, distance, az12, lam2, phi2);
					break;
				case PeDefs.PE_LINETYPE_LOXODROME:
					PeLineType.loxodrome_coordinate(a, e2, lam1, phi1, distance, az12, lam2, phi2);
					break;
			}
		}

		//---------------------------------------------------------------------
		public static int geodetic_densify_segment(double a,
		double e2,
		double lam1,
		double phi1,
		double lam2,
		double phi2,
		double[,] coord,
		double interval,
		int numpts,
		int linetype)
		{
			PeDouble distance = new PeDouble();
			PeDouble az12 = new PeDouble();
			PeDouble lam = new PeDouble();
			PeDouble phi = new PeDouble();
			int ret = 1;
			double delta_int;
			int totalPts, intervalPts, UTotalPts;

			// Longitudes are normalized first, and these normalized values are the ones written as
			// endpoints.
			lam1 = PeMath.delta(lam1);
			lam2 = PeMath.delta(lam2);
			// Only the distance and the forward azimuth az12 are used below.
			PeLineType.geodetic_distance(a, e2, lam1, phi1, lam2, phi2, distance, az12, null, linetype);
			// A zero-length segment, or a request for fewer than two points, writes nothing and
			// returns 0.
			if (PeMacros.PE_ZERO(distance.val) || numpts < 2)
			{
				ret = 0;
				return ret;
			}

			if (interval > 0.0)
			{
				// Interval mode: points at 0, interval, 2*interval, and so on, plus the endpoint.
				// For example, distance 1000 and interval 300 give 4.33, floor 4, bumped to 5
				// points: 0, 300, 600, 900, 1000. Distance 900 gives exactly 4 points.
				delta_int = distance.val / interval + 1.0;
				intervalPts = (int) (System.Math.Floor(delta_int) + .5);
				if ((delta_int - (double) intervalPts) > 0.0)
					intervalPts++;

				// If the points will not fit in numpts, the negative count is returned and coord
				// is left untouched, so the caller learns the size it needs.
				UTotalPts = (intervalPts > numpts) ? (int) (intervalPts*(-1)) : intervalPts;
				// Index of the endpoint.
				totalPts = intervalPts - 1;
				delta_int = interval;
			}
			else
			{
				// Count mode: numpts evenly spaced points. For example, numpts 5 and distance 1000
				// give a step of 250 at indices 0 to 4.
				intervalPts = UTotalPts = numpts;
				totalPts = numpts - 1;
				delta_int = distance.val/totalPts;
			}

			if (UTotalPts > 0)
			{
				coord[0, 0] = lam1;
				coord[0, 1] = phi1;

				// Each intermediate point is measured from the start along the starting azimuth,
				// so errors do not build up from step to step.
				for (int j = 1; j < totalPts; j++)
				{
					// The distance holder is reused for the current step length.
					distance.val = delta_int*j;
					PeLineType.geodetic_coordinate(a, e2, lam1, phi1, distance.val, az12.val, lam, phi, linetype);
					coord[j, 0] = lam.val;
					coord[j, 1] = phi.val;
				}
				// The endpoint is written from the inputs, not computed, so it matches lam2/phi2
				// exactly. In interval mode the last step may be shorter than interval.
				coord[totalPts, 0] = lam2;
				coord[totalPts, 1] = phi2;
			}
			// This is the number of points written, or the negated count needed when coord was too
			// small.
			return UTotalPts;
		}
	}

	/// <summary>
	/// Mutable int holder for passing a value out by reference; it starts at 0 unless given a
	/// value.
	/// </summary>
	public class PeInteger
	{
		public int val;

		public PeInteger()
		{
			val = 0;
		}

		public PeInteger(int ival)
		{
			val = ival;
		}
	}
}
