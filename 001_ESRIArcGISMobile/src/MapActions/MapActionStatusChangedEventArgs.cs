using System;

namespace ESRI.ArcGIS.Mobile.MapActions
{
  /// <summary>
  /// Provides event data for a map action status change.
  /// </summary>
  public class MapActionStatusChangedEventArgs : System.EventArgs
  {
    /// <summary>
    /// The status id is stored exactly as passed and never changes after construction.
    /// </summary>
    private int m_statusId;
    public MapActionStatusChangedEventArgs(int statusId)
    {
      m_statusId = statusId;
    }

    public int StatusId
    {
      get
      {
        return this.m_statusId;
      }
    }
  }
}
