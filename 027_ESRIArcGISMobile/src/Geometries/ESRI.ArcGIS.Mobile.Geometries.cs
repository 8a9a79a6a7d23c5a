using System;
using System.Collections;
using System.Collections.Generic;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Geometries
{
    /// <summary>
    /// Anything that can report a bounding envelope.
    /// </summary>
    public interface IBoundable
    {
        Envelope GetExtent();
    }

    #region IGeometry Interface

    /// <summary>
    /// Read and relation contract for geometries; Parts groups coordinates, one collection per
    /// part.
    /// </summary>
    public interface IGeometry
    {
        #region Properties

        GeometryType GeometryType { get; }
        GeometryDimension BoundaryDimension { get; }
        GeometryDimension Dimension { get; }

        /// <summary>
        /// A geometry with no coordinates reports true here; Clear returns a geometry to that
        /// state.
        /// </summary>
        bool IsEmpty { get; }
        bool IsGeometryCollection { get; } // is GeometryCollection

        IList<CoordinateCollection> Parts { get; }
        #endregion

        #region Methods

        // Return straight distance between the geometries.
        double Distance(IGeometry other);

        // Return the Esri shapefile bytes.
        byte[] ExportToEsriShape();

        // Convenience method to export to Esri shapefile bytes in WGS 84.
        byte[] ExportToWgs84EsriShape(SpatialReference sourceSpatialReference);

        // Return true if geometries have identical point sets.
        bool EquivalentTo(IGeometry other);

        // Return the set of geometric relations between this geometry and another.
        GeometricRelationship Relate(IGeometry other);
        // Return the specific geometric relationship between this geometry and another.
        bool Relate(IGeometry other, GeometricRelationshipType geometricRelationshipType);
        // Return true if this geometry intersects other.
        bool Intersects(IGeometry other);
        // Return true if this geometry does not intersect other.
        bool Disjoint(IGeometry other);
        // Return true if this geometry crosses other.
        bool Crosses(IGeometry other);
        // Return true if this geometry touches other.
        bool Touches(IGeometry other);
        // Return true if this geometry is within other.
        bool Within(IGeometry other);

        // Empty the geometry.
        void Clear();

        // Copy the geometry.
        IGeometry Clone();

        #endregion
    }

	#endregion

    #region IGeometryConstruction Interface
    /// <summary>
    /// Editing contract that builds geometry through a cursor made of a current part and a current
    /// coordinate.
    /// </summary>
    public interface IGeometryConstruction
    {
        #region Events

        // Fires when the geometry changes.
        event EventHandler<GeometryChangedEventArgs> GeometryChanged;

        // Fires when the current part changes.
        event EventHandler CurrentPartIndexChanged;

        // Fires when the current coordinate changes.
        event EventHandler CurrentCoordinateIndexChanged;

        #endregion

        #region Properties

        // Geometry coordinates grouped by part.
        IList<CoordinateCollection> Parts { get; }

        // Geometry is valid.
        bool IsValid { get; }

        // Zero-based index of the current part.
        int CurrentPartIndex { set; get; }

        // Zero-based index of the current coordinate.
        int CurrentCoordinateIndex { set; get; }

        // The current part.
        CoordinateCollection CurrentPart { get; }

        #endregion

        #region Methods

        /// <summary>
        /// Add and Insert methods place coordinates relative to the current position; the After
        /// variants insert after the current coordinate instead of before it.
        /// </summary>
        void AddCoordinate(Coordinate coordinate);
        void AddCoordinates(CoordinateCollection coordinates);
        void InsertCoordinate(Coordinate coordinate);
        void InsertCoordinates(CoordinateCollection coordinates);
        void InsertCoordinateAfter(Coordinate coordinate);
        void InsertCoordinatesAfter(CoordinateCollection coordinates);
        /// <summary>
        /// Removing or moving acts on the coordinate at CurrentCoordinateIndex within CurrentPart.
        /// </summary>
        void DeleteCurrentCoordinate();
        void MoveCurrentCoordinate(Coordinate coordinate);

        #endregion
    }

    #endregion
}
