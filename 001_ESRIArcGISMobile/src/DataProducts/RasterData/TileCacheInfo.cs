using System;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  /// <summary>
  /// The runtime package information for a <see cref="TilePackage"/>.
  /// </summary>
  /// <remarks>
  /// This type is a snapshot of the <see cref="TilePackage"/>
  /// properties when it was created. If the tile package is refreshed, these values
  /// are not updated automatically. To access the updated <see cref="TilePackage.Properties"/>,
  /// the appliation needs to close and reopen the package.
  /// </remarks>
  public class TileCacheInfo
  {
    /// <summary>
    /// Backing fields for Description and SpatialReferenceCode, which store whatever is assigned
    /// without checks.
    /// </summary>
    private string serviceDescription;
    private SpatialReferenceCode spatialReference;
    
    /// <summary>
    /// Initializes a new instance of the <see cref="TileCacheInfo"/> class.
    /// </summary>
    public TileCacheInfo()
    {
      // This is the local time this object was built, not a value read from the package. It is the
      // only property set here; the others keep their type defaults until assigned.
      CreateDate = DateTime.Now;
    }

    /// <summary>
    /// Gets the create date of tile package.
    /// </summary>
    public DateTime CreateDate { get; private set; }

    /// <summary>
    /// Gets or sets the tile package description.
    /// </summary>
    public string Description { get { return serviceDescription; } set { serviceDescription = value; } }


    /// <summary>
    /// Gets or sets the tile package well known id.
    /// </summary>
    public SpatialReferenceCode SpatialReferenceCode { get { return spatialReference; } set { spatialReference = value; } }

    /// <summary>
    /// Gets or sets the name of the map the tile package is based on.
    /// </summary>
    public string MapName { get; set; }

    /// <summary>
    /// Gets or sets whether the cache is a single fued map cache or not.
    /// </summary>
    public bool SingleFusedMapCache { get; set; }

    /// <summary>
    /// Gets or sets the <see cref="Envelope"/> that was set by the package creator to
    /// serve as the desired initial extent of the map.
    /// </summary>
    /// <remarks>This property represents the way that the content publisher wants
    /// the map to be presented to the consumers when it is first drawn.</remarks>
    public Envelope InitialExtent { get; set; }

    /// <summary>
    /// Gets or sets the maximum extent within which the tiles can exist.
    /// </summary>
    /// <remarks>The full extent represents the maximum extent of the map.</remarks> 
    public Envelope FullExtent { get; set; }

    /// <summary>
    /// Gets or sets the <see cref="TileInfo"/> from the server.
    /// </summary>
    public TileInfo TileInfo { get; set; }

    /// <summary>
    /// Gets or sets the distance units for the map.
    /// </summary>
    public string Units { get; set; }

    /// <summary>
    /// Gets or sets the REST url.
    /// </summary>
    public string RestUrl { get; set; }

  }
}
