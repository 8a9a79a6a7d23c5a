using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Raised when features of one layer change; NewFids holds ids that were replaced.
  /// </summary>
  public class FeaturesChangedEventArgs : EventArgs
  {
    public FeatureLayer FeatureLayer { get;}
    public FeaturesChangedType FeaturesChangedType { get;}
    public IList<int> Fids { get;}
    /// <summary>
    /// NewFids is a separate list from Fids, so a change can report both the old and the new ids.
    /// </summary>
    public IList<int> NewFids { get;}
  }
}
