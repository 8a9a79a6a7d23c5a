namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// A value type, so IsEmpty is how callers tell an unset size apart.
  /// </summary>
  public struct TextSize
  {
    public bool IsEmpty { get;}
  }
}
