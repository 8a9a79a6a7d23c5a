using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace SELVEREN.Aspect.ArcGIS
{
    /// <summary>
    /// Extends the geometry classes to include special behaviors.
    /// </summary>
    public static class GeometryExtensions
    {
        /// <summary>
        /// Treats coordinates as equal when EquivalentTo says so, for use with Distinct.
        /// </summary>
        private class DistinctCoordinateComparer : IEqualityComparer<Coordinate>
        {
            #region IEqualityComparer<Coordinate> Members

            public bool Equals(Coordinate x, Coordinate y)
            {
                return x.EquivalentTo(y);
            }

            public int GetHashCode(Coordinate obj)
            {
                // Hashes only X and Y, so coordinates that are equivalent must have equal X and Y
                // or Distinct may miss them.
                return obj.X.GetHashCode() ^ obj.Y.GetHashCode();
            }
            #endregion
        }

        /// <summary>
        /// Stateless, so one shared instance serves every call.
        /// </summary>
        private static readonly DistinctCoordinateComparer _coordinateComparer = new DistinctCoordinateComparer();

        /// <summary>
        /// Measurements use this spatial reference and its unit, whatever the geometry's own
        /// reference.
        /// </summary>
        private static readonly SpatialReference SpatialRef = SpatialReference.Create(102100);

        private static readonly SpatialReference SpatialRef2 = SpatialReference.Create(102009);

        private static readonly SpatialReference Wgs84Ref = SpatialReference.CreateWgs84SpatialReference();

        private static readonly Unit Wgs84Unit = Wgs84Ref.Unit;

        // Apparent differences between calculation methods.
        private const double SPATIAL_REFERENCE_AREA_COMPENSATION = 0.7749982215405395;

        private const double SPATIAL_REFERENCE_LENGTH_COMPENSATION = 1.058787515;

        // Apparent differences between measurements.
        private const double SPATIAL_REFERENCE_PERIMETER_COMPENSATION = 0.8144668589390037;

        /// <summary>
        /// Gets the area.
        /// </summary>
        /// <param name="polygon">The polygon.</param>
        /// <param name="toUnit">To unit.</param>
        /// <returns></returns>
        public static double GetArea(this Polygon polygon, MeasureUnit toUnit)
        {
            // The geodesic result is in SpatialRef's unit and is then converted to square feet or
            // square metres.
            return GetArea(SpatialRef.GeodesicArea(polygon), SpatialRef.Unit, toUnit);
        }

        /// <summary>
        /// Gets the length.
        /// </summary>
        /// <param name="polyline">The polyline.</param>
        /// <param name="toUnit">To unit.</param>
        /// <returns></returns>
        public static double GetLength(this Polyline polyline, MeasureUnit toUnit)
        {
            return GetLength(SpatialRef.GeodesicLength(polyline), SpatialRef.Unit, toUnit);
        }

        /// <summary>
        /// Gets the perimeter.
        /// </summary>
        /// <param name="polygon">The polygon.</param>
        /// <param name="toUnit">To unit.</param>
        /// <returns></returns>
        public static double GetPerimeter(this Polygon polygon, MeasureUnit toUnit)
        {
            return GetPerimeter(SpatialRef.GeodesicPerimeter(polygon), SpatialRef.Unit, toUnit);
        }

        /// <summary>
        /// Determines whether this instance has part with duplicates.
        /// </summary>
        /// <param name="polyline">The polyline.</param>
        /// <returns>
        ///   <c>true</c> if the specified polyline has part with duplicates; otherwise, <c>false</c>.
        /// </returns>
        /// <exception cref="T:System.ArgumentNullException">
        ///   <paramref>
        ///     <name>polyline</name>
        ///   </paramref> is null.</exception>
        public static bool HasPartWithDuplicates(this Polyline polyline)
        {
            return
                (from part in polyline.Parts
                 select new
                 {
                     part,
                     distinctItems = part.Distinct(_coordinateComparer)
                 }).Where(a => a.distinctItems.Count() != a.part.Count).Select(a=>a.part).Any();

        }

        /// <summary>
        /// Determines whether [has shorted part].
        /// </summary>
        /// <param name="polyline">The polyline.</param>
        /// <returns>
        ///   <c>true</c> if [has shorted part] [the specified polyline]; otherwise, <c>false</c>.
        /// </returns>
        public static bool HasShortedPart(this Polyline polyline)
        {
            // A polyline part needs at least two points to form a segment.
            return polyline.Parts.Any(r => r.Count < 2);
        }

        /// <summary>
        /// Determines whether [has shorted part] [the specified polygon].
        /// </summary>
        /// <param name="polygon">The polygon.</param>
        /// <returns>
        ///   <c>true</c> if [has shorted part] [the specified polygon]; otherwise, <c>false</c>.
        /// </returns>
        public static bool HasShortedPart(this Polygon polygon)
        {
            // A closed ring needs at least four points, three corners plus the repeated first
            // point; a triangle stored as 3 points counts as short.
            return polygon.Parts.Any(r => r.Count < 4);
        }

        /// <summary>
        /// Determines whether [has open ring] [the specified polygon].
        /// </summary>
        /// <param name="polygon">The polygon.</param>
        /// <returns>
        ///   <c>true</c> if [has open ring] [the specified polygon]; otherwise, <c>false</c>.
        /// </returns>
        public static bool HasOpenRing(this Polygon polygon)
        {
            // A ring is open when its first and last points differ; a part with no points would
            // fail on r[0].
            return polygon.Parts.Any(r => !r[0].EquivalentTo(r[r.Count - 1]));
        }
        /// <summary>
        /// Any unit other than Feet or Meters throws ArgumentOutOfRangeException.
        /// </summary>
        private static double GetArea(this Polygon polygon, Unit unit, MeasureUnit toUnit)
        {
            switch (toUnit)
            {
                case MeasureUnit.Feet:
                    return Unit.FromSquareUnitToSquareUnit(polygon.Area, unit, Unit.Foot);
                case MeasureUnit.Meters:
                    return Unit.FromSquareUnitToSquareUnit(polygon.Area, unit, Unit.Meter);
                default:
                    throw new ArgumentOutOfRangeException("toUnit");
            }
        }

        private static double GetLength(this Polyline polygon, Unit unit, MeasureUnit toUnit)
        {
            switch (toUnit)
            {
                case MeasureUnit.Feet:
                    return Unit.FromUnitToUnit(polygon.Length, unit, Unit.Foot);
                case MeasureUnit.Meters:
                    return Unit.FromUnitToUnit(polygon.Length, unit, Unit.Meter);
                default:
                    throw new ArgumentOutOfRangeException("toUnit");
            }
        }

        private static double GetPerimeter(this Polygon polygon, Unit unit, MeasureUnit toUnit)
        {
            switch (toUnit)
            {
                case MeasureUnit.Feet:
                    return Unit.FromUnitToUnit(polygon.Perimeter, unit, Unit.Foot);
                case MeasureUnit.Meters:
                    return Unit.FromUnitToUnit(polygon.Perimeter, unit, Unit.Meter);
                default:
                    throw new ArgumentOutOfRangeException("toUnit");
            }
        }

        /// <summary>
        /// Area is converted as a square unit, so a factor of k between units becomes k squared,
        /// for example 1 m² is about 10.76 ft².
        /// </summary>
        private static double GetArea(double area, Unit unit, MeasureUnit toUnit)
        {
            switch (toUnit)
            {
                case MeasureUnit.Feet:
                    return Unit.FromSquareUnitToSquareUnit(area, unit, Unit.Foot);
                case MeasureUnit.Meters:
                    return Unit.FromSquareUnitToSquareUnit(area, unit, Unit.Meter);
                default:
                    throw new ArgumentOutOfRangeException("toUnit");
            }
        }

        /// <summary>
        /// Length is converted linearly, so 1 m becomes about 3.28 ft.
        /// </summary>
        private static double GetLength(double length, Unit unit, MeasureUnit toUnit)
        {
            switch (toUnit)
            {
                case MeasureUnit.Feet:
                    return Unit.FromUnitToUnit(length, unit, Unit.Foot);
                case MeasureUnit.Meters:
                    return Unit.FromUnitToUnit(length, unit, Unit.Meter);
                default:
                    throw new ArgumentOutOfRangeException("toUnit");
            }
        }

        /// <summary>
        /// Perimeter is converted linearly, the same way as length.
        /// </summary>
        private static double GetPerimeter(double perimiter, Unit unit, MeasureUnit toUnit)
        {
            switch (toUnit)
            {
                case MeasureUnit.Feet:
                    return Unit.FromUnitToUnit(perimiter, unit, Unit.Foot);
                case MeasureUnit.Meters:
                    return Unit.FromUnitToUnit(perimiter, unit, Unit.Meter);
                default:
                    throw new ArgumentOutOfRangeException("toUnit");
            }
        }
    }
}
