using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile
{
#pragma warning disable 618 // disable obsolesce warning
    /// <summary>
    /// Represents an interface od Layer (obsolete).
    /// </summary>
    [Obsolete("Use Maplayer class instead")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public interface ISpatialData : IBoundable
    {
        /// <summary>
        /// Gets the spatial reference of the current layer.
        /// </summary>
        SpatialReference SpatialReference { get; }

        /// <summary>
        /// Gets an envelope representing the initial view of the current layer.
        /// </summary>
        /// <returns>An envelope object representing the maximum extent of the current layer.</returns>
        Envelope GetInitialExtent();
    }

    /// <summary>
    /// Carries the same members as ISpatialData plus GetMaximumExtent, but does not derive from it.
    /// Implementing one does not implement the other.
    /// </summary>
    internal interface ISpatialData2 : IBoundable
    {
        SpatialReference SpatialReference { get; }
        Envelope GetInitialExtent();
        Envelope GetMaximumExtent();
    }
#pragma warning restore 618 // restore  
}
