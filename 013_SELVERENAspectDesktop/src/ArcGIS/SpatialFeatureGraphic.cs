/*
 * Wraps a spatial feature as a map graphic that the feature owns, and records the id of the layer
 * it belongs to; a null feature throws ArgumentNullException.
 */
using System;

using SELVEREN.Aspect.Features;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
  public class SpatialFeatureGraphic : FeatureOwnedGraphic
  {
    #region constructors and destructor

    public SpatialFeatureGraphic(SpatialFeature spatialFeature, string layerId)
      : base(spatialFeature)
    {
      if (spatialFeature == null)
      {
        throw new ArgumentNullException("spatialFeature");
      }

      this.LayerId = layerId;
    }

    #endregion

    #region properties

    public string LayerId { get; private set; }

    #endregion
  }
}
