using System;
using System.IO;
using ESRI.ArcGIS.Mobile.Geometries;
using Rectangle = System.Drawing.Rectangle;
using Size = System.Drawing.Size;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Defines the object for performing synchronization operations to a <see cref="RasterLayer"/> using
  /// the enumerated values of <see cref="RasterLayer.Renderer"/> scales.
  /// </summary>
  [Obsolete]
  public class RasterLayerSyncAgent: SyncAgent, ILayerSyncAgent
  {
    /// <summary>
    /// Create a new RasterLayerSyncAgent.
    /// </summary>
    /// <param name="mapDocumentConnection">The editable connection to use for synchronization</param>
    public RasterLayerSyncAgent(MapDocumentConnection mapDocumentConnection)
      : base(mapDocumentConnection)
    {
    }

    /// <summary>
    /// Create a new RasterLayerSyncAgent.
    /// </summary>
    /// <param name="rasterLayer">The layer to download</param>
    public RasterLayerSyncAgent(RasterLayer rasterLayer)
      : base(rasterLayer.MobileCache)
    {
      RasterLayer = rasterLayer;
    }

    /// <summary>
    /// Create a new RasterLayerSyncAgent using the geodatabase of the current connection for edits.
    /// </summary>
    /// <param name="rasterLayer">The layer to download</param>
    /// <param name="connection">The editable connection to use for synchronization</param>
    public RasterLayerSyncAgent(RasterLayer rasterLayer, MapDocumentConnection connection)
      : this(rasterLayer)
    {
      MapDocumentConnection = connection;
    }

    private RasterLayer _rasterLayer;
    /// <summary>
    /// Gets or sets the layer to download.
    /// </summary>
    public RasterLayer RasterLayer
    {
      get { return _rasterLayer; }
      set
      {
        // The layer can only change while no synchronization is running.
        if (State != SyncState.Ready)
        {
          throw new InvalidOperationException();
        }
        _rasterLayer = value;
      }
    }

    #region ILayerSyncAgent Members

    /// <summary>
    /// Gets or sets the layer to download.
    /// </summary>
    public MobileCacheLayer Layer
    {
      get { return RasterLayer; }
      // A layer that is not a RasterLayer becomes null, which makes IsValid false.
      set { RasterLayer = value as RasterLayer; }
    }


    bool ILayerSyncAgent.ForceRefresh
    {
      // This explicit interface flag maps to the internal ForceRefresh that Download reads.
      get { return ForceRefresh;  }
      set  { ForceRefresh = value; }
    }

    #endregion

    /// <summary>
    /// Gets a value indicating whether the agent has a valid configuration (<see cref="SyncAgent.MapDocumentConnection"/> and 
    /// <see cref="RasterLayer"/>) in order to perform rendering. 
    /// </summary>
    /// <value><c>true</c> if the agent can perform an synchronization.</value>
    public override bool IsValid
    {
      get
      {
        return base.IsValid && RasterLayer != null;
      }
    }

    #region synchronize

    private bool forceRefresh = false;
    
    internal bool ForceRefresh
    {
      get { return forceRefresh; }
      set { forceRefresh = value; }
    }

    private double lowerScale;

    /// <summary>
    /// Gets or sets the smallest scale in which the raster layer will be drawn.
    /// </summary>
    public double LowerScale
    {
      get { return lowerScale; }
      set { lowerScale = value; }
    }

    private double upperScale;

    /// <summary>
    /// Gets or sets the largest scale in which the raster layer will be drawn.
    /// </summary>
    public double UpperScale
    {
      get { return upperScale; }
      set { upperScale = value; }
    }

    private Envelope extent;

    /// <summary>
    /// Gets or sets the extent to download.
    /// If null, the full extent of the layer will be downloaded.
    /// </summary>
    public Envelope Extent
    {
      get { return extent; }
      set { extent = value; }
    }

    private int _rasterQuality = 35;
    /// <summary>
    /// Gets or sets the quality of downloaded tiles.
    /// </summary>
    /// <value>The raster quality.</value>
    public int RasterQuality
    {
      get { return _rasterQuality; }
      set 
      {
        if (value < 1 || value > 100) {
          throw new ArgumentOutOfRangeException("value"); }
        _rasterQuality = value; 
      }
    }

    /// <summary>
    /// Handles the StateChanged event.
    /// </summary>
    protected override void OnStateChanged()
    {
      // Ready marks the end of a sync and any other state marks the start, so the layer's events
      // pair with the state changes.
      if (State == SyncState.Ready)
      {
        RasterLayer.OnDataSynchronizationFinished();
      }
      else
      {
        RasterLayer.OnDataSynchronizationStarted();
      }

      base.OnStateChanged();
    }

    /// <summary>
    /// Performs the synchronization.
    /// </summary>
    /// <returns>A RasterLayerSyncResults.</returns>
    public override SyncResults Synchronize()
    {
      bool started = false;
      if (!IsValid)
      {
        throw new InvalidOperationException();
      }

      RasterLayerSyncResults results = new RasterLayerSyncResults();

      try
      {
        if (MapDocumentConnection == null || !MapDocumentConnection.IsValid)
        {
          throw new InvalidOperationException("RemoteConnection not defined or invalid.");
        }

        // A second Synchronize during a running sync throws, and that exception is returned in
        // results.
        if (State == SyncState.Synchronizing)
        {
          throw new InvalidOperationException("Already Synchronizing.");
        }

        State = SyncState.Synchronizing;
  
        started = true;
        Download(Extent, LowerScale, UpperScale, results);
      }
      catch (Exception ex)
      {
        results.Exception = ex;
      }
      finally
      {
        // The finally block sets the state back to Ready only when this call started the sync.
        results.StopSession(Canceled);
        if (started)
        {
          State = SyncState.Ready;
        }
      }

      return results;
    }

    #endregion

    #region ILayerSyncAgent Members

    SyncResults ILayerSyncAgent.DownloadExtent(Envelope extent, double minScale, double maxScale)
    {
      bool started = false;
      if (!IsValid)
      {
        throw new InvalidOperationException();
      }

      RasterLayerSyncResults results = new RasterLayerSyncResults();

      try
      {
        if (MapDocumentConnection == null || !MapDocumentConnection.IsValid)
        {
          throw new InvalidOperationException("RemoteConnection not defined or invalid.");
        }

        // Unlike Synchronize, a download requested during a running sync returns empty results
        // without an exception.
        if (State == SyncState.Synchronizing)
        {
          return results;
        }

        State = SyncState.Synchronizing;

        started = true;
        Download(extent, minScale, maxScale, results);
      }
      catch (Exception ex)
      {
        results.Exception = ex;
      }
      finally
      {
        results.StopSession(Canceled);
        if (started)
        {
          State = SyncState.Ready;
        }
      }

      return results;
    }

    #endregion

    #region Download Small Scale

    /// <summary>
    /// Downloads passes from the smallest raster size up to the largest, doubling width and height
    /// each pass; a null extent means the layer's full extent.
    /// </summary>
    private void Download(Envelope extent, double minScale, double maxScale, RasterLayerSyncResults results)
    {
      if (extent == null)
      {
        extent = RasterLayer.GetExtent();
      }

      int[] minSize = RasterLayer.ComputeRasterMinSize(extent, minScale);
      int[] maxSize = RasterLayer.ComputeRasterMaxSize(extent, maxScale);
      using (MemoryStream stream = new MemoryStream())
      {
        while (!Canceled)
        {
          // Each pass builds a tile grid for the current pixel size, so later passes cover the
          // same extent with more, finer tiles.
          using (RasterTileInfo tileInfo = new RasterTileInfo(RasterLayer, extent, minSize[0], minSize[1]))
          {
            int tilesAlongX = tileInfo.XCount, tilesAlongY = tileInfo.YCount;
            Rectangle totalRange = new Rectangle(0, 0, tilesAlongX, tilesAlongY);

            Rectangle currentRange = new Rectangle(0, 0, tilesAlongX, tilesAlongY);

            // Shrinks the range to the central one or two columns so the download starts near the
            // middle and spirals outward.
            while (currentRange.Width > 2)
            {  // shrink to range for downloads (exclude tiles that go beyond total range)
              currentRange.Inflate(-1, 0);
            }

            while (currentRange.Height > 2)
            {
              currentRange.Inflate(0, -1);
            }

            // excludeRange holds the ring already fetched; after inflating both by one each loop,
            // only the new outer ring is downloaded.
            Rectangle excludeRange = new Rectangle(currentRange.Left, currentRange.Top, currentRange.Width, currentRange.Height);
            excludeRange.Inflate(-1, -1);

            // The ring keeps growing until it covers the whole grid in both directions; cells
            // outside totalRange are skipped by the Contains check.
            while (currentRange.Width <= tilesAlongX || currentRange.Height <= tilesAlongY)
            {
              if (Canceled)
              {
                break;
              }

              for (int y = currentRange.Top; y < currentRange.Bottom && !Canceled; y++)
              {
                if (Canceled)
                {
                  break;
                }

                for (int x = currentRange.Left; x < currentRange.Right && !Canceled; x++)
                {
                  if (totalRange.Contains(x, y) && !excludeRange.Contains(x, y))
                  {
                    // ForceRefresh makes every tile download again even when it is already cached.
                    if (ForceRefresh || !RasterLayer.IsTileCached(tileInfo, x, y))
                    {
                      if (Canceled)
                      {
                        break;
                      }

                      Download(stream, tileInfo, x, y, results);
                    }
                  }
                }
              }

              currentRange.Inflate(1, 1);
              excludeRange.Inflate(1, 1);
            }
          }

          // Stops once both dimensions have reached the maximum size, or when canceled.
          if (Canceled || minSize[0] >= maxSize[0] && minSize[1] >= maxSize[1]) // ending the loop
          {
            break;
          }
          else
          { // preparing the next iteration
            minSize[0] <<= 1; // double it
            minSize[1] <<= 1;

            // Clamps to the maximum so the last pass fetches exactly that size. For example, a
            // minimum of 300 and a maximum of 1000 gives passes of 300, 600 and then 1000 rather
            // than 1200.
            if (minSize[0] >= maxSize[0] || minSize[1] >= maxSize[1])
            { // we'll get at least the max size with this last iteration
              minSize[0] = maxSize[0];
              minSize[1] = maxSize[1];
            }
          }
        }
      }
    }

    private void Download(MemoryStream stream, RasterTileInfo tileInfo, int x, int y, RasterLayerSyncResults results)
    {
      Envelope tileExtent = new Envelope();
      Size tileSize = Size.Empty;
      // A tile with no valid extent is skipped.
      if (!tileInfo.QueryExtent(x, y, tileExtent, ref tileSize))
      {
        return;
      }

      // Tiles that fall wholly outside the layer's extent are never requested.
      if (!tileExtent.Intersects(RasterLayer.GetExtent())) {
        return;
      }

      PrepareTileRequestBuffer(stream, tileExtent, ref tileSize);

      // The stream is reused for every tile, so its length is only the size of this request.
      results.DataSizeSent += Convert.ToInt32(stream.Length);

      RequestResponse response = MapDocumentConnection.Execute(stream);

      results.DataSizeReceived += response.DataSize;
      
      // The response has already been counted, but a canceled run does not store it.
      if (Canceled) {
        return; 
      }

      // The tile is indexed by the translated x and y and the grid level, not by the loop's local
      // grid indices.
      Transactions.RasterServerDataTransaction transaction = new Transactions.RasterServerDataTransaction(RasterLayer, tileExtent, response, ForceRefresh, tileInfo.TranslateX(x), tileInfo.TranslateY(y), tileInfo.Level);
      Exception ex = transaction.Execute();
      // Only tiles stored without error count as downloaded; a failed transaction is not reported
      // in results.
      if (ex == null)
      {
        results.NumberOfTilesDownloaded += 1;
      }
    }

    /// <summary>
    /// Writes the raster tile request for the given extent and tile size into the stream.
    /// </summary>
    private void PrepareTileRequestBuffer(System.IO.Stream stream, Envelope tileExtent, ref Size tileSize)
    {
      // Resets the shared stream so leftover bytes from the previous request are not sent.
      stream.Seek(0, SeekOrigin.Begin);
      stream.SetLength(0);

      ServerBinaryWriter writer = new ServerBinaryWriter(stream, this.CacheVersion);

      // The field order must follow the server's GetRasterTiles request layout: cache header,
      // layer id, extent, width, height, quality, then a trailing zero byte.
      this.MobileCache.WriteRequestHeader(ServerRequestCode.GetRasterTiles, writer);

      this.RasterLayer.WriteRequestHeader(writer);
      tileExtent.WriteBinary(writer);
      writer.Write(tileSize.Width);
      writer.Write(tileSize.Height);
      // Fits in a byte because the RasterQuality setter limits it to 1 to 100.
      writer.Write(Convert.ToByte(this.RasterQuality));
      writer.Write((byte)0);
    }

    #endregion
  }
}
