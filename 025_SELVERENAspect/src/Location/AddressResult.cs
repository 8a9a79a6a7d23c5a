using System;
using ESRI.ArcGIS.Client.Geometry;

namespace SELVEREN.Aspect.Location
{
    /// <summary>
    /// Stores an address result.
    /// </summary>
    public class AddressResult
    {
        /// <summary>
        /// Initializes a new instance of the AddressResult class.
        /// </summary>
        /// <param name="address">The full address.</param>
        /// <param name="location">The location of the address.</param>
        public AddressResult( String address, MapPoint location )
            : this( address, location, location.Extent )
        { }

        /// <summary>
        /// Gets the location of the address.
        /// </summary>
        public Geometry Geometry { get; private set; }

        /// <summary>
        /// Initializes a new instance of the AddressResult class.
        /// </summary>
        /// <param name="address">The full address.</param>
        /// <param name="location">The location of the address.</param>
        /// <param name="viewport">An extent that gets a better view of the address.</param>
        public AddressResult( String address, MapPoint location, Geometry viewport )
        {
            // The two-argument constructor passes location.Extent as the viewport, so a null
            // location throws there.
            Address = address;
            Geometry = location;
            // ViewPort may be null when passed explicitly; it stays settable after construction,
            // unlike Address and Geometry.
            ViewPort = viewport;
        }

        /// <summary>
        /// Gets or sets an extent that gets a better view of the search result.
        /// </summary>
        public Geometry ViewPort { get; set; }

        /// <summary>
        /// Gets or sets additional subname text.
        /// </summary>
        public String SubName { get; set; }

        /// <summary>
        /// Gets a string representing the full address.
        /// </summary>
        public String Address { get; private set; }
    }
}
