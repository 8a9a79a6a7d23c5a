using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Represents a layer from a <see cref="MobileService"/> connection.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never), Obsolete]
  public abstract class MobileServiceLayer: MobileCacheLayer  
  {
    #region Constructors

    internal MobileServiceLayer(MobileCache mobileCache, IntPtr layerHandle)
      : base(mobileCache, layerHandle)
    {         
    }

    #endregion


    /// <summary>
    /// Gets the MobileService that owns this layer.
    /// </summary>
    public MobileService MobileService
    {
      // Null when the data source is not a MobileService.
      get { return this.DataSource as MobileService; }
    }

    #region ILayer Members

    /// <summary>
    /// Creates a <see cref="ESRI.ArcGIS.Mobile.MapLayer"/> that encapsulates this layer and all of 
    /// its renditions.
    /// </summary>
    /// <remarks>Used for serialization and map rendering.</remarks>
    /// <returns></returns>
    public override MapLayer MakeMapLayer()
    {
      // Each call returns a new map layer object.
      return new MobileServiceMapLayer(this);
    }

    #endregion
  }
}
