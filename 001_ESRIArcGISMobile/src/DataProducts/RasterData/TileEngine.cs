using System;
using System.Collections.Generic;

using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  internal abstract class TileEngine
  {
    internal delegate void RequestErrorDelegate(TileMapLayerErrorEventArgs e);

    internal delegate void DataChangedDelegate(Envelope extent);

    internal delegate void OpenedDelegate();

    internal delegate void ClosedDelegate();

    private SpatialReference _spatialReference;

    ///<summary>
    /// Initializes a TileEngine given the cache store path
    ///</summary>
    public TileEngine(string cacheStoragePath)
    {
      if(String.IsNullOrEmpty(cacheStoragePath))
      {
        throw new ArgumentNullException("cacheStoragePath");
      }
      CacheStoragePath = cacheStoragePath;
    }

    /// <summary>
    /// Gets the cache storage path for the tile service.
    /// </summary>
    public string CacheStoragePath { get; private set; }

    /// <summary>
    /// Gets the information about tile cache and its individual tiles
    /// </summary>
    public TileCacheInfo TileCacheInfo { get; internal set; }

    /// <summary>
    /// Gets if the tile service is open
    /// </summary>
    public bool IsOpen { get; protected set; }

    /// <summary>
    /// Gets the spatial reference of the map.
    /// </summary>
    public virtual SpatialReference SpatialReference
    {
      get
      {
        if (_spatialReference == null && this.TileCacheInfo != null)
        {
          if (this.TileCacheInfo.SpatialReferenceCode.FactoryCode > 0)
          {
            _spatialReference = SpatialReference.Create(this.TileCacheInfo.SpatialReferenceCode.FactoryCode);
            this.TileCacheInfo.SpatialReferenceCode.CoordinateSystemString = _spatialReference.CoordinateSystemString;
          }
          else if (!string.IsNullOrEmpty(this.TileCacheInfo.SpatialReferenceCode.CoordinateSystemString))
          {
            _spatialReference = SpatialReference.Create(this.TileCacheInfo.SpatialReferenceCode.CoordinateSystemString);
            this.TileCacheInfo.SpatialReferenceCode.FactoryCode = _spatialReference.FactoryCode;
          }
        }
        return _spatialReference;
      }
    }

    /// <summary>
    /// Gets the full extent of the map.
    /// </summary>
    public virtual Envelope FullExtent 
    {
      get
      {
        if (this.TileCacheInfo == null)
        {
          return null;
        }
        return this.TileCacheInfo.FullExtent;
      }
    }

    /// <summary>
    /// Gets the initial extent of the map.
    /// </summary>
    public virtual Envelope InitialExtent 
    {
      get
      {
        if (this.TileCacheInfo == null)
        {
          return null;
        }
        return this.TileCacheInfo.InitialExtent;
      }
    }

    /// <summary>
    /// A callback function that occurs on any exception
    /// </summary>
    protected internal RequestErrorDelegate TileRequestErrorCallBack { get; set; }

    /// <summary>
    /// A callback function for notifications on, whether the service is opened
    /// </summary>
    protected internal OpenedDelegate OpenedCallBack { get; set; }

    /// <summary>
    /// A callback function for notifications on, whether the service is closed
    /// </summary>
    protected internal ClosedDelegate ClosedCallBack { get; set; }

    /// <summary>
    /// A callback function for notifications on, whether the data is changed
    /// </summary>
    protected internal DataChangedDelegate DataChangedCallBack { get; set; }

    /// <summary>
    /// Invokes if any of the data values have changed
    /// </summary>
    protected void OnTileDataChanged(Envelope extent)
    {
      if (DataChangedCallBack != null)
      {
        DataChangedCallBack(extent);
      }
    }

    /// <summary>
    /// Returns the closest LOD for the resolution
    /// </summary>
    protected virtual LevelOfDetail FindLevelOfDetail(double resolution)
    {
      // Search for the nearest coarser level, meaning the smallest resolution above the target,
      // and the nearest finer level, meaning the largest resolution below it. An exact match is
      // returned immediately.
      double minResolution = double.MaxValue;
      double maxResolution = 0;
      IList<LevelOfDetail> lods = TileCacheInfo.TileInfo.Lods;
      int count = lods.Count;

      int maxResolutionIndex = -1;
      int minResolutionIndex = -1;

      for (int i = 0; i < count; i++)
      {
        if (lods[i].Resolution == resolution)
        {
          return lods[i];
        }
        else if (lods[i].Resolution > resolution)
        {
          if (lods[i].Resolution < minResolution)
          {
            minResolution = lods[i].Resolution;
            minResolutionIndex = i;
          }
        }
        else
        {
          if (lods[i].Resolution > maxResolution)
          {
            maxResolution = lods[i].Resolution;
            maxResolutionIndex = i;
          }
        }
      }

      if (minResolutionIndex != -1)
      {
        // The coarser level wins when there is no finer level, or when the target lies closer to
        // the coarser one. For example, a target of 7 between levels 10 and 5 gives 7 - 5 = 2,
        // which is less than 2.5, so the level with resolution 5 is chosen.
        if (maxResolutionIndex == -1 || ((resolution - maxResolution) > 0.5 * (minResolution - maxResolution)))
        {
          maxResolutionIndex = minResolutionIndex;
        }
      }

      // An empty Lods list leaves both indexes at -1 and the lookup throws, so the null check in
      // the caller is never reached.
      return lods[maxResolutionIndex];
    }

    internal MapTiles GetMapTiles(MapSurface mapSurface)
    {
      return GetMapTiles(mapSurface.Map.Extent, mapSurface.Map.RotatedExtent,
        mapSurface.ClientRectangle.Width, mapSurface.ClientRectangle.Height);
    }

    /// <summary>
    /// The tiles that cover a view: the map's extent, its rotated extent and the size in pixels of
    /// the surface drawn on.
    /// </summary>
    internal virtual MapTiles GetMapTiles(Envelope oriExtent, Envelope extent, double clientWidth, double clientHeight)
    {
      double oriWidth = oriExtent.Width;
      double oriHeight = oriExtent.Height;

      double res = 0d;

      // The resolution in map units per pixel is taken along the longer side of the client area,
      // using the unrotated extent.
      if (clientHeight < clientWidth)
        res = oriWidth / clientWidth;
      else
        res = oriHeight / clientHeight;

      LevelOfDetail lod = FindLevelOfDetail(res);
      if (lod == null)
        return new MapTiles(new List<TileIndex>(), 0, 0, 0, 0, 0);

      double resolution = lod.Resolution;
      double actTileWidth = TileCacheInfo.TileInfo.Cols * resolution;
      double actTileHeight = TileCacheInfo.TileInfo.Rows * resolution;
      // Columns count rightward from the origin X, while rows count downward from the origin Y,
      // which is why the row uses Origin.Y - YMax.
      int startCol = Convert.ToInt32(Math.Floor((extent.XMin - TileCacheInfo.TileInfo.Origin.X) / actTileWidth));
      int startRow = Convert.ToInt32(Math.Floor((TileCacheInfo.TileInfo.Origin.Y - extent.YMax) / actTileHeight));
      double ca = startCol * actTileWidth + TileCacheInfo.TileInfo.Origin.X;
      double cb = extent.XMax - ca;
      // The column count is measured from the left edge of the starting tile, not from XMin, so a
      // partially covered last tile is still included.
      int numCol = Convert.ToInt32(Math.Ceiling(cb / actTileWidth));

      double cd = TileCacheInfo.TileInfo.Origin.Y - startRow * actTileHeight;
      double ce = cd - extent.YMin;
      int numRow = Convert.ToInt32(Math.Ceiling(ce / actTileHeight));
      int _maxTileDownloadRequest = 10;
      // The request is rejected only when both dimensions exceed 10 tiles. A view of 11 by 10
      // tiles is still requested.
      if (numCol > _maxTileDownloadRequest &&
          numRow > _maxTileDownloadRequest)
      {
        RaiseException(ExceptionType.Request, new Exception("Too many tiles to draw"));
        return new MapTiles(new List<TileIndex>(), 0, 0, 0, 0, 0);
      }

      int maxCol = startCol + numCol - 1;
      int maxRow = startRow + numRow - 1;
      List<TileIndex> indexes = new List<TileIndex>();
      for (int i = startCol; i <= maxCol; i++)
      {
        for (int j = startRow; j <= maxRow; j++)
        {
          double cg = i * actTileWidth + TileCacheInfo.TileInfo.Origin.X;
          // Each tile's envelope spans from column i to i+1 in x, and from row j+1 down to row j
          // in y, measured from the origin.
          double ch = TileCacheInfo.TileInfo.Origin.Y - (j + 1) * actTileHeight;

          double ci = (i + 1) * actTileWidth + TileCacheInfo.TileInfo.Origin.X;
          double cj = TileCacheInfo.TileInfo.Origin.Y - j * actTileHeight;

          TileIndex index = new TileIndex(lod.Level, i, j, new Envelope(cg, ch, ci, cj));

          indexes.Add(index);
        }
      }

      return new MapTiles(indexes, lod.Level, startCol, startRow, numCol, numRow);
    }


    /// <summary>
    /// Determines whether the service initialization is in progress
    /// </summary>
    protected internal bool IsServiceOpening { get; set; }

    /// <summary>
    /// Sets up the tile cache info
    /// </summary>
    protected virtual void Initialize(TileCacheInfo tileCacheInfo)
    {
      TileCacheInfo = tileCacheInfo;
    }

    /// <summary>
    /// Called to raise exception of type Open, Request
    /// </summary>
    protected void RaiseException(ExceptionType type, Exception ex)
    {
      if (TileRequestErrorCallBack != null)
      {
        TileRequestErrorCallBack(new TileMapLayerErrorEventArgs(type, ex));
      }
    }

    /// <summary>
    /// Called to raise exception for tile service request.
    /// </summary>
    protected void RaiseException(TileIndex tileIndex, Exception ex)
    {
      if (TileRequestErrorCallBack != null)
      {
        TileRequestErrorCallBack(new TileMapLayerErrorEventArgs(ex, tileIndex));
      }
    }

    /// <summary>
    /// Opens the service.
    /// </summary>
    public virtual void Open()
    {
      IsOpen = true;
      if (OpenedCallBack != null)
      {
        OpenedCallBack();
      }
    }

    /// <summary>
    /// Closes the service.
    /// </summary>
    public virtual void Close()
    {
      IsOpen = false;
      if (ClosedCallBack != null)
      {
        ClosedCallBack();
      }
    }
  }
}
