using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Represents a layer from an <see cref="MobileCache"/>  connection.
  /// </summary>
  [Obsolete]
  public class RasterLayer: MobileServiceLayer
  {
    #region Constructors

    internal RasterLayer(MobileCache mobileCache, IntPtr nativeHandle)
      : base(mobileCache, nativeHandle)
    {
    }

    #endregion

    #region Events

    /// <summary>
    /// Occurs when a single tile is pruned from the cache.
    /// </summary>
    /// <remarks>Used for visual feedback during the pruning operation.</remarks>
    internal event EventHandler<RasterTileInfo> DeletedTile;

    #endregion

    #region Drawing

    internal bool IsTileCached(RasterTileInfo tileInfo, int x, int y)
    {
      // A closed cache reports every tile as not cached, so a sync would try to fetch them all.
      if (!this.MobileCache.IsOpen)
      {
        return false;
      }
      Point xy = new Point(x, y);
      return NativeMethods.RasterLayer_IsTileCached(this.NativeHandle, tileInfo.NativeHandle, ref xy);
    }

    // returns possible tile size at the small scale 
    internal int[] ComputeRasterMinSize(Geometries.Envelope requestExtent, double lowerScale)
    {
      int[] size = new int[2];

      double minScale = Renderers[0].MinScale;
      // A lowerScale of 0 falls back to the renderer's MinScale. When that is also 0, the full
      // layer fits one tile on its longer side. For example, with 256-pixel tiles and a 2000 by
      // 1000 extent, the layer becomes 256 by 128 pixels.
      if (lowerScale == 0)
      { // override min scale of renderer
        if (minScale == 0)
        {
          int tilePixelSize = NativeMethods.RasterTileInfo_GetTilePixelSize();
          Envelope extent = GetExtent();
          double rasterWidth, rasterHeight;
          if (extent.Width > extent.Height)
          {
            rasterWidth = tilePixelSize;
            rasterHeight = Math.Floor(extent.Height * tilePixelSize / extent.Width);
          }
          else
          {
            rasterWidth = Math.Floor(extent.Width * tilePixelSize / extent.Height);
            rasterHeight = tilePixelSize;
          }

          size[0] = Convert.ToInt32(Math.Ceiling(requestExtent.Width * rasterWidth / extent.Width));
          size[1] = Convert.ToInt32(Math.Ceiling(requestExtent.Height * rasterHeight / extent.Height));

          return size;
        }
        lowerScale = minScale;
      }

      Unit mapUnit = this.MobileCache.SpatialReference.Unit;
      // Ground size in inches divided by the scale gives the size on screen. For example, 1000
      // inches at a scale of 100 and 96 dpi gives 10 inches and 960 pixels.
      double inchesWidth = Unit.FromUnitToUnit(requestExtent.XMax - requestExtent.XMin, mapUnit, Unit.Inch) / lowerScale;
      double inchesHeight = Unit.FromUnitToUnit(requestExtent.YMax - requestExtent.YMin, mapUnit, Unit.Inch) / lowerScale;

      int dpi = NativeMethods.GetDPI();

      size[0] = Convert.ToInt32(inchesWidth * dpi + 0.5); // 0.5 for rounding
      size[1] = Convert.ToInt32(inchesHeight * dpi + 0.5);
      return size;
    }

    // returns the size of the map (or at least, of the raster layer) at the upper scale
    internal int[] ComputeRasterMaxSize(Geometries.Envelope requestExtent, double upperScale)
    {
      int[] size = new int[2];

      double maxScale = Renderers[0].MaxScale;

      // An upperScale of 0 falls back to the renderer's MaxScale. When that is also 0, the
      // raster's native pixel size is used, in proportion to the request extent.
      if (upperScale == 0)
      { // override max scale of renderer
        if (maxScale == 0)
        {
          // request full size
          Size nativeSize = new Size();

          NativeMethods.RasterLayer_QueryNativeSize(this.NativeHandle, ref nativeSize);

          Envelope extent = GetExtent();

          size[0] = Convert.ToInt32(Math.Ceiling(requestExtent.Width * nativeSize.Width / extent.Width));
          size[1] = Convert.ToInt32(Math.Ceiling(requestExtent.Height * nativeSize.Height / extent.Height));

          return size;
        }
        upperScale = maxScale;
      }

      Unit mapUnit = this.MobileCache.SpatialReference.Unit;
      double inchesWidth = Unit.FromUnitToUnit(requestExtent.XMax - requestExtent.XMin, mapUnit, Unit.Inch) / upperScale;
      double inchesHeight = Unit.FromUnitToUnit(requestExtent.YMax - requestExtent.YMin, mapUnit, Unit.Inch) / upperScale;

      int dpi = NativeMethods.GetDPI();

      size[0] = Convert.ToInt32(inchesWidth * dpi + 0.5); // 0.5 for rounding
      size[1] = Convert.ToInt32(inchesHeight * dpi + 0.5);
      return size;
    }

    internal void InvokeDeletedTile(RasterTileInfo rasterTileInfo)
    {
      if (DeletedTile != null)
      {
        DeletedTile(this, rasterTileInfo);
      }
    }

    #endregion

    /// <summary>
    /// Deletes the cached raster tiles with <see cref="RasterTileInfo.Level"/> between <paramref name="minScale"/> and <paramref name="maxScale"/>, in the given <paramref name="extent"/>.
    /// Only raster tiles are deleted, afterwards the required parts of the layer should be redrawn.
    /// </summary>
    /// <param name="extent">The area where raster tiles will be deleted, if this is <c>null</c> the full extent of the layer will be used. </param>
    /// <param name="minScale">Raster Scale from where the raster tiles will be deleted, if it is 0 great scales will be removed.</param>
    /// <param name="maxScale">Raster Scale until were the raster tiles will be deleted, if it is 0 smaller scales will be removed.</param>
    /// <returns>Exception if error; otherwise, null.</returns>
    /// <remarks>This can result in deleting cached layers, and refreshing all the remaining layers in the region covered by <paramref name="extent"/>.</remarks>
    public Exception RemoveRasterTiles(Envelope extent, double minScale, double maxScale)
    {
      if (extent == null)
      {
        extent = GetExtent(); // use full extent of the layer
      }

      Transactions.RemoveRasterTilesTransaction tx = new Transactions.RemoveRasterTilesTransaction(this, extent, minScale, maxScale);
      return tx.Execute();      
    }

    /// <summary>
    /// Removes cached raster tiles in the given extent.
    /// Only raster tiles are deleted, afterwards the required parts of the layer should be redrawn.
    /// </summary>
    /// <param name="extent">The <see cref="Envelope"/> enclosing the data to remove.</param>
    /// <returns>Exception if error; otherwise, null.</returns>
    /// <remarks>This can result in deleting cached layers, and refreshing all the remaining layers in the region covered by <paramref name="extent"/>.</remarks>
    public override Exception RemoveData(Envelope extent)
    {
      // Scales of 0 and 0 remove the raster tiles at every scale.
      return RemoveRasterTiles(extent, 0, 0);      
    }

    #region ILayer Members

    Renderer renderer;

    /// <summary>
    /// Gets the rendition of the layer.
    /// </summary>
    /// <value>This layer's rendition as a <see cref="ESRI.ArcGIS.Mobile.Renderer"/>, or null if the layer has no rendition.</value>
    public override Renderer Renderer
    {
      get
      {
        if (renderer == null)
        {
          double minScale = 0, maxScale = 0;
          
          // The scale range is read once from the native layer and kept in the cached renderer.
          NativeMethods.Layer_QueryScaleRange(NativeHandle, ref minScale, ref maxScale);

          renderer = new RasterRenderer(this, minScale, maxScale);
        }

        return renderer;
      }
    }

    #endregion
    
  }
}
