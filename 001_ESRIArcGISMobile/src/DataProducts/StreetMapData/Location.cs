using System;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
    /// <summary>
    /// Represents a location with a display label
    /// </summary>
    public class Location
    {
        /// <summary>
        /// Assumes LabelAndLocation, so both the label and the coordinate are read from the handle.
        /// </summary>
        internal Location(IntPtr sdcLocationHandle)
            : this(sdcLocationHandle, LocationType.LabelAndLocation)
        { }

        /// <summary>
        /// This constructor takes ownership of the handle and releases it, so the caller must not
        /// use or release it afterward.
        /// </summary>
        internal Location(IntPtr sdcLocationHandle, LocationType locationType)
        {
            Label = NativeMethods.SdcLocation.GetLabel(sdcLocationHandle);
            LocationType = locationType;
            // For any other location type the coordinate is never read and stays null.
            if (locationType == LocationType.LabelAndLocation)
            {
                Coordinate = NativeMethods.SdcLocation.GetCoordinate(sdcLocationHandle);
            }
            // Release runs last, after every value has been read from the handle. It is skipped if
            // a read throws.
            NativeMethods.SdcLocation.Release(sdcLocationHandle);
        }

        /// <summary>
        /// Gets the display label
        /// </summary>
        public string Label { get; private set; }
        /// <summary>
        /// Gets the point coordinates of the location. If this instance is a Location with <see cref="LocationType"/> equal 
        /// MatchedLocation (<see cref="StreetMap.FindMatches"/>) then this property will return null.
        /// </summary>
        public Coordinate Coordinate { get; private set; }
        /// <summary>
        /// Gets the LocationType of this instance
        /// </summary>
        public LocationType LocationType { get; private set; }

        /// <summary>
        /// Returns a string that represents this instance.
        /// </summary>
        /// <returns>A string that represents this instance.</returns>
        public override string ToString()
        {
            // When there is no coordinate, only the label is returned.
            if (Coordinate == null) return Label;
            return string.Format("{0} X:{1} Y:{2}", Label, Coordinate.X, Coordinate.Y);
        }
    }
}
