namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Adds the finished Request to the base completion arguments.
  /// </summary>
  public class RequestCompletedEventArgs : AsyncCompletedEventArgs
  {
    public Request Request { get;}
  }
}
