using System.Collections.Generic;
using System;
using ESRI.ArcGIS.Mobile.Geometries.Graphs;


namespace ESRI.ArcGIS.Mobile.Geometries.Algorithms
{
	/// <summary>
	/// Utility methods for locating Coordinates in <see cref="Geometry"/>s.
	/// </summary>
	internal class CoordinateLocator
	{
		#region Constructor

		/// <summary>
		/// Creates a new CoordinateLocator instance.
		/// </summary>
		private CoordinateLocator()
		{

		}

		#endregion

		#region Methods
		/// <summary>
		/// Computes the <see cref="TopologyLocation"/> of the given <c>point</c> relative to the
		/// <c>otherGeometry</c> object.
		/// </summary>
		/// <param name="coordinate">
		/// A  coordinate to which <paramref name="otherGeometry"/> is compared for topology testing
		/// </param>
		/// <param name="otherGeometry">
		/// A geometry object to be compared with <paramref name="coordinate"/>
		/// </param>
		/// <returns>
		/// </returns>
		public static TopologyLocation RelateToGeometry(Coordinate coordinate, IGeometry otherGeometry)
		{
			// An empty geometry has no interior or boundary, so any coordinate lies outside it.
			if (otherGeometry.IsEmpty)
			{
				return TopologyLocation.Exterior;
			}

			Boolean topologyIsUndefined = false;
			Int32 numberOfBoundaries = 0;
			IList<CoordinateCollection> otherGeometryPaths = otherGeometry.Parts;
			switch (otherGeometry.GeometryType)
			{
				case GeometryType.Polyline:
					for (int i = 0, iCount = otherGeometryPaths.Count; i < iCount; i++)
					{
						TopologyLocation coordinateLocation = RelateToLineString(coordinate, otherGeometryPaths[i]);
						switch (coordinateLocation)
						{
							case TopologyLocation.Interior:
								// A point inside any path of a polyline counts as interior.
								topologyIsUndefined = true;
								break;
							case TopologyLocation.Boundary:
								numberOfBoundaries++;
								break;
							default:
								break;
						}
					}
					break;
				case GeometryType.Polygon:

				case GeometryType.Envelope:
					// Holes and rings the point is outside are taken away from the count; a result
					// of exactly 1 puts the point in the interior.
					int numberOfValidRings = otherGeometryPaths.Count;
					for (int i = 0, iCount = otherGeometryPaths.Count; i < iCount; i++)
					{
						if (otherGeometryPaths[i].IsAHole)
						{
							--numberOfValidRings;
						}
						TopologyLocation coordinateLocation = RelateToRing(coordinate, otherGeometryPaths[i]);
						switch (coordinateLocation)
						{
							case TopologyLocation.Boundary:
								numberOfBoundaries++;
								break;
							case TopologyLocation.Exterior:
								--numberOfValidRings;
								break;
							default:
								break;
						}
					}
					topologyIsUndefined = (numberOfValidRings == 1);
					break;
				default:
					break;

			}

			// The boundary rule is decided by GeometryGraph from how many parts count the point as
			// boundary.
			if (GeometryGraph.IsInBoundary(numberOfBoundaries))
			{
				return TopologyLocation.Boundary;
			}
			else
			{
				if (numberOfBoundaries > 0 || topologyIsUndefined)
				{
					return TopologyLocation.Interior;
				}
				else
				{
					return TopologyLocation.Exterior;
				}
			}
		}

		/// <summary>
		/// Computes the <see cref="TopologyLocation"/> of the given coordinate relative to the
		/// <paramref name="coordinates"/> object.
		/// </summary>
		/// <param name="coordinate">
		/// A coordinate
		/// </param>
		/// <param name="coordinates">
		/// Coordinates collection to be related with the given coordinate
		/// </param>
		/// <returns>
		/// </returns>
		/// <remarks>
		/// <para>This member is called by <see cref="RelateToGeometry"/> with a
		/// CoordinateCollection (as path of a polyline). The end points are the boundary.</para>
		/// </remarks>
		private static TopologyLocation RelateToLineString(Coordinate coordinate, CoordinateCollection coordinates)
		{
			// The ends of an open path are its boundary, so they are checked before the general
			// on-line test. A closed path has no boundary.
			if (!coordinates[0].EquivalentTo(coordinates[coordinates.LastIndex]) &&
				(coordinate.EquivalentTo(coordinates[0]) ||
				coordinate.EquivalentTo(coordinates[coordinates.LastIndex])))
			{
				return TopologyLocation.Boundary;
			}

			if (AlgorithmLibrary.IsCoordinateOnLineString(coordinate, coordinates))
			{
				return TopologyLocation.Interior;
			}

			return TopologyLocation.Exterior;
		}
		
		/// <summary>
		/// Computes the <see cref="TopologyLocation"/> of the given coordinate relative to the
		/// <paramref name="coordinates"/> object.
		/// </summary>
		/// <param name="coordinate">
		/// A coordinate
		/// </param>
		/// <param name="coordinates">
		/// Coordinates collection to be related with the given coordinate
		/// </param>
		/// <returns>
		/// </returns>
		/// <remarks>
		/// <para>This member is called by <see cref="RelateToGeometry"/> with a
		/// CoordinateCollection (as ring of a polygon). Vertices and edges are the boundary.</para>
		/// </remarks>
		private static TopologyLocation RelateToRing(Coordinate coordinate, CoordinateCollection coordinates)
		{

			if (AlgorithmLibrary.IsCoordinateOnVertex(coordinate, coordinates))
			{
				return TopologyLocation.Boundary;
			}

			if (AlgorithmLibrary.IsCoordinateOnLineString(coordinate, coordinates))
			{
				return TopologyLocation.Boundary;
			}

			if (AlgorithmLibrary.IsCoordinateInRing(coordinate, coordinates))
			{
				// Inside a shell is interior, but inside a hole is outside the polygon, and the
				// reverse holds outside the ring.
				return (coordinates.IsAShell) ? (TopologyLocation.Interior) :(TopologyLocation.Exterior);
			}

			return (coordinates.IsAShell) ? (TopologyLocation.Exterior) : (TopologyLocation.Interior);
		}

		#endregion
	}
}
