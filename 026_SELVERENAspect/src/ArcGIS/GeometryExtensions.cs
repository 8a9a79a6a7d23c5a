using System;
using System.Collections.Generic;
using System.Linq;
using SpatialRef = ESRI.ArcGIS.Mobile.SpatialReferences.SpatialReference;
using Unit = ESRI.ArcGIS.Mobile.SpatialReferences.Unit;
using Coordinate = ESRI.ArcGIS.Mobile.Geometries.Coordinate;
using CoordinateCollection = ESRI.ArcGIS.Mobile.Geometries.CoordinateCollection;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.Windows.Forms;

namespace SELVEREN.Aspect.ArcGIS
{
	/// <summary>
	/// Extension methods that work with geometry attributes defined in Aspect's Catalogs.
	/// </summary>
	public static class GeometryExtensions
	{
		/// <summary>
		/// Treats coordinates as equal by EquivalentTo so Distinct can find repeated vertices in a
		/// part.
		/// </summary>
		private sealed class DistinctCoordinateComparer : IEqualityComparer<Coordinate>
		{
			public bool Equals( Coordinate x, Coordinate y )
			{
				return x.EquivalentTo( y );
			}

			public int GetHashCode( Coordinate obj )
			{
				// Coordinates that are EquivalentTo each other must give the same hash or Distinct
				// will not compare them; this holds only if equivalent points share exact X and Y
				// values.
				return obj.X.GetHashCode( ) ^ obj.Y.GetHashCode();
			}
		}

		private readonly static SpatialRef SpatialRef = SpatialRef.Create( 102100 );
		private readonly static SpatialRef SpatialRef2 = SpatialRef.Create( 102009 );
		/// <summary>
		/// These factors scale the measured result after projection; changing the projection or the
		/// conversion path changes the numbers they were matched to.
		/// </summary>
		private const double SPATIAL_REFERENCE_AREA_COMPENSATION = SPATIAL_REFERENCE_LENGTH_COMPENSATION * SPATIAL_REFERENCE_LENGTH_COMPENSATION;
		private const double SPATIAL_REFERENCE_LENGTH_COMPENSATION = 1.058787515;
		private const double SPATIAL_REFERENCE_PERIMETER_COMPENSATION = SPATIAL_REFERENCE_LENGTH_COMPENSATION;
		private readonly static DistinctCoordinateComparer _coordinateComparer = new DistinctCoordinateComparer( );
		/// <summary>
		/// Returns the area of the specified polygon.
		/// </summary>
		/// <param name="polygon">The polygon.</param>
		/// <param name="toUnit">Enumeration for Feet or Meters.</param>
		public static double GetArea( this Polygon polygon, MeasureUnit toUnit )
		{
			// Same path as GetLength: the parts are converted to the second spatial reference first.
			var csConverter = new SpatialReferenceConverter( SpatialRef, SpatialRef2 );
			var clonedPolygon = new Polygon( polygon.Parts.Select( part => csConverter.FromSpatialReference1ToSpatialReference2( part ) ).ToList( ) );
			// The area is taken in the square unit of the second spatial reference, converted to
			// square feet or meters, then multiplied by the area factor (the length factor squared).
			return GetArea( clonedPolygon, SpatialRef2.Unit, toUnit ) * SPATIAL_REFERENCE_AREA_COMPENSATION;
		}

		/// <summary>
		/// Returns the length of the specified polyline.
		/// </summary>
		/// <param name="polyline">The polyline.</param>
		/// <param name="toUnit">Enumeration for Feet or Meters.</param>
		public static double GetLength( this Polyline polyline, MeasureUnit toUnit )
		{
			// Converts between the two spatial references created above before measuring, as area
			// and perimeter do.
			var csConverter = new SpatialReferenceConverter( SpatialRef, SpatialRef2 );
			// Every part is converted and measured, so each part of a multipart polyline adds to
			// the length.
			var newPartCollection = polyline.Parts.Select( part => csConverter.FromSpatialReference1ToSpatialReference2( part ) ).ToList( );
			var clonedPolyline = new Polyline( newPartCollection);
			// Length is taken in the unit of the second spatial reference, converted to feet or
			// meters, then multiplied by the length factor.
			return GetLength( clonedPolyline, SpatialRef2.Unit, toUnit ) * SPATIAL_REFERENCE_LENGTH_COMPENSATION;
		}

		/// <summary>
		/// Returns the perimeter of the specified polygon.
		/// </summary>
		/// <param name="polygon">The polygon.</param>
		/// <param name="toUnit">Enumeration for Feet or Meters.</param>
		public static double GetPerimeter( this Polygon polygon, MeasureUnit toUnit )
		{
			// Same path as GetLength: converted copy, unit conversion, then the perimeter factor.
			var csConverter = new SpatialReferenceConverter( SpatialRef, SpatialRef2 );
			var clonedPolygon = new Polygon( polygon.Parts.Select( part => csConverter.FromSpatialReference1ToSpatialReference2( part ) ).ToList( ) );
			return GetPerimeter( clonedPolygon, SpatialRef2.Unit, toUnit ) * SPATIAL_REFERENCE_PERIMETER_COMPENSATION;
		}

		/// <summary>
		/// Returns true if the polyline has a part with duplicate points.
		/// </summary>
		/// <param name="polyline">The polyline.</param>
		public static bool HasPartWithDuplicates( this Polyline polyline )
		{
			// Pairs each part with its distinct coordinates so the counts can be compared below.
			var parts = from part in polyline.Parts
						select new
						{
							part,
							distinctItems = part.Distinct( _coordinateComparer )
						};

			// A part has duplicates when its distinct count is lower; four points with one
			// repeated gives three distinct, so this returns true.
			return (from part in parts
					where part.distinctItems.Count( ) != part.part.Count
					select part.part).Any( );
		}

		/// <summary>
		/// Returns true if the polyline has a part with less than 2 points.
		/// </summary>
		/// <param name="polyline">The polyline.</param>
		public static bool HasShortedPart( this Polyline polyline )
		{
			// A polyline part needs at least two points to form a segment; empty parts also count
			// as short.
			return polyline.Parts.Any( r => r.Count < 2 );
		}

		/// <summary>
		/// Returns true if the polygon has a ring with less than 4 points.
		/// </summary>
		/// <param name="polygon">The polygon.</param>
		public static bool HasShortedPart( this Polygon polygon )
		{
			// A closed ring needs three distinct corners plus a closing point equal to the first,
			// so at least four points.
			return polygon.Parts.Any( r => r.Count < 4 );
		}

		/// <summary>
		/// Returns true if the polygon has a ring that does not have the same fist and last point.
		/// </summary>
		/// <param name="polygon">The polygon.</param>
		public static bool HasOpenRing( this Polygon polygon )
		{
			// Reads the first and last point of each ring, so an empty ring throws here; check
			// HasShortedPart first.
			return polygon.Parts.Any( r => !r[ 0 ].EquivalentTo( r[ r.Count - 1 ] ) );
		}

		#region Private Methods

		/// <summary>
		/// Returns the area of the specified polygon. Obviates the need to know the units beforehand.
		/// </summary>
		private static double GetArea( this Polygon polygon, Unit unit, MeasureUnit toUnit )
		{
			// Only Feet and Meters are handled; any other value throws.
			switch( toUnit )
			{
				case MeasureUnit.Feet:
					// Area uses the square-unit conversion because converting with the linear
					// factor would give a wrong result.
					return Unit.FromSquareUnitToSquareUnit( polygon.Area, unit, Unit.Foot );
				case MeasureUnit.Meters:
					return Unit.FromSquareUnitToSquareUnit( polygon.Area, unit, Unit.Meter );
				default:
					throw new ArgumentOutOfRangeException( "toUnit" );
			}
		}

		/// <summary>
		/// Returns the length of the specified polyline. Obviates the need to know the units beforehand.
		/// </summary>
		private static double GetLength( this Polyline polygon, Unit unit, MeasureUnit toUnit )
		{
			switch( toUnit )
			{
				case MeasureUnit.Feet:
					return Unit.FromUnitToUnit( polygon.Length, unit, Unit.Foot );
				case MeasureUnit.Meters:
					return Unit.FromUnitToUnit( polygon.Length, unit, Unit.Meter );
				default:
					throw new ArgumentOutOfRangeException( "toUnit" );
			}
		}

		/// <summary>
		/// Returns the perimeter of the specified polygon. Obviates the need to know the units beforehand.
		/// </summary>
		private static double GetPerimeter( this Polygon polygon, Unit unit, MeasureUnit toUnit )
		{
			switch( toUnit )
			{
				case MeasureUnit.Feet:
					return Unit.FromUnitToUnit( polygon.Perimeter, unit, Unit.Foot );
				case MeasureUnit.Meters:
					return Unit.FromUnitToUnit( polygon.Perimeter, unit, Unit.Meter );
				default:
					throw new ArgumentOutOfRangeException( "toUnit" );
			}
		}

		/// <summary>
		/// Converts the provided area from the provided unit to the requested unit.
		/// </summary>
		private static double GetArea( double area, Unit unit, MeasureUnit toUnit )
		{
			switch( toUnit )
			{
				case MeasureUnit.Feet:
					return Unit.FromSquareUnitToSquareUnit( area, unit, Unit.Foot );
				case MeasureUnit.Meters:
					return Unit.FromSquareUnitToSquareUnit( area, unit, Unit.Meter );
				default:
					throw new ArgumentOutOfRangeException( "toUnit" );
			}
		}

		/// <summary>
		/// Converts the provided length from the provided unit to the requested unit.
		/// </summary>
		private static double GetLength( double length, Unit unit, MeasureUnit toUnit )
		{
			switch( toUnit )
			{
				case MeasureUnit.Feet:
					return Unit.FromUnitToUnit( length, unit, Unit.Foot );
				case MeasureUnit.Meters:
					return Unit.FromUnitToUnit( length, unit, Unit.Meter );
				default:
					throw new ArgumentOutOfRangeException( "toUnit" );
			}
		}

		/// <summary>
		/// Converts the provided perimeter from the provided unit to the requested unit.
		/// </summary>
		private static double GetPerimeter( double perimiter, Unit unit, MeasureUnit toUnit )
		{
			switch( toUnit )
			{
				case MeasureUnit.Feet:
					return Unit.FromUnitToUnit( perimiter, unit, Unit.Foot );
				case MeasureUnit.Meters:
					return Unit.FromUnitToUnit( perimiter, unit, Unit.Meter );
				default:
					throw new ArgumentOutOfRangeException( "toUnit" );
			}
		}

		#endregion Private Methods
	}
}
