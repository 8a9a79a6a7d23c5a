namespace SELVEREN.Aspect.Desktop.ArcGIS
{
  using System;

  using ESRI.ArcGIS.Client;

  using SELVEREN.Aspect.Features;

  /// <summary>
  /// An ESRI.ArcGIS.Client.Graphic that represents some kind of feature from our part storage
  /// </summary>
  public class FeatureOwnedGraphic : Graphic
  {
    #region Constructors and Destructors

    /// <summary>
    /// Each instance gets a new TempId, so two graphics for the same feature can still be told
    /// apart.
    /// </summary>
    public FeatureOwnedGraphic(SpatialFeature spatialFeature)
    {
      if (spatialFeature == null)
      {
        throw new ArgumentNullException("spatialFeature");
      }

      SpatialFeature = spatialFeature;
      TempId = Guid.NewGuid();
    }
    #endregion

    #region Public Properties

    /// <summary>
    /// Gets the associated spatial feature
    /// </summary>
    public SpatialFeature SpatialFeature { get; private set; }

    public Guid TempId { get; private set; }
    #endregion
  }
}
