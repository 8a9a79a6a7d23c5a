namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  using ESRI.ArcGIS.Mobile.Geometries;  

  /// <summary>
  /// Represents the base layer of a map that displays a TPK file. TPK files are based 
  /// on the map tile caching technology supported by ArcGIS Server Map Catalog.
  /// </summary>
  public class TileCacheMapLayer : TileMapLayer
  {
    /// <summary>
    /// Initializes an instance of the TileCacheMapLayer with a file name, and the bounding envelope.
    /// </summary>
    /// <param name="cacheStoragePath">The fiel name with which to initialize the TileCacheMapLayer.</param>
    /// <param name="fullextent">The bounding envelope.</param>
    public TileCacheMapLayer(string cacheStoragePath, Envelope fullextent)
      : base(new TileCacheEngine(cacheStoragePath, fullextent))
    {
    }

    /// <summary>
    /// Initializes an instance of the TileCacheMapLayer with a file name.
    /// </summary>
    /// <param name="cacheStoragePath">The fiel name with which to initialize the TileCacheMapLayer</param>
    public TileCacheMapLayer(string cacheStoragePath)
      : base(new TileCacheEngine(cacheStoragePath))
    {
    }
  }
}
