using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;

namespace ESRI.ArcGIS.Mobile.Sketch
{
  /// <summary>
  /// This object enables you to control the following aspects of the SnappingEngine: the style of the tips, 
  /// the tolerance value and units used, and other settings. 
  /// </summary>
  public class SnappingEnvironment : SnappingEngine
  {
    /// <summary>
    /// Two digits give the format "F2", so a length of 12.345 shows as 12.35.
    /// </summary>
    const int DefaultSignificantDigits = 2;

    private IMap _map;
    private int _significantDigits;
    private string _lengthTextFormat;

    internal SnappingEnvironment(IMap map)
    {
      // A null map is rejected here, since the tolerance conversions call into it.
      if (map == null)
        throw new ArgumentNullException("map");

      _map = map;
      ShowSegmentLength = false;
      ShowToleranceRadius = true;
      // The field starts at 0, so assigning 2 gets past the equality check and builds the format
      // string.
      SignificantDigits = DefaultSignificantDigits;
    }

    ///<summary>
    /// This is the snap tolerance in client units.
    ///</summary>
    internal short ToleranceInClientUnits
    {
      get
      {
        // Pixel tolerances are already client units; anything else is converted through the map
        // first.
        if (ToleranceUnits == SnapToleranceUnits.Pixel)
          return Convert.ToInt16(Tolerance);

        return Convert.ToInt16(_map.ToClient(Tolerance));
      }
    }

    ///<summary>
    /// This is the snap tolerance in map units.
    ///</summary>
    internal double ToleranceInMapUnits
    {
      get
      {
        // -1 signals that the map is not ready to convert units yet.
        if (_map == null || !((IIMap)_map).IsInitialized)
          return -1;

        if (ToleranceUnits != SnapToleranceUnits.Pixel) return Tolerance;
        // Pixel tolerance is rounded to whole pixels before it is turned into map units.
        return _map.ToMap(Convert.ToInt32(Tolerance));
      }
    }

    /// <summary>
    /// Determines if snapping tips are displayed.
    /// </summary>
    /// <value> <c>true</c> if [show snap tips]; otherwise, <c>false</c>.</value>
    [DefaultValue(false)]
    public bool ShowTips
    {
      get;
      set;
    }

    /// <summary>
    /// Determines if the tolerance radius is displayed for snapping.
    /// </summary>
    /// <value><c>true</c> if [show tolerance radius]; otherwise, <c>false</c>.</value>
    [DefaultValue(true)]
    public bool ShowToleranceRadius
    {
      get;
      set;
    }

    /// <summary>
    /// Determines if the length of the segment is shown as a tip.
    /// </summary>
    /// <value><c>true</c> if [show segment length]; otherwise, <c>false</c>.</value>
    [SuppressMessage("Microsoft.Design", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "long")]
    [DefaultValue(false)]
    public bool ShowSegmentLength
    {
      get;
      set;
    }

    /// <summary>
    /// Gets or sets the significant digits.
    /// </summary>
    /// <value>The significant digits.</value>
    [DefaultValue(DefaultSignificantDigits)]
    public int SignificantDigits
    {
      get { return _significantDigits; }
      set
      {
        // Assigning the same value again leaves the cached format string as it is.
        if (_significantDigits == value)
          return;
        _significantDigits = value;
        // The format is cached here so SegmentLengthFormat does not build a string on every read.
        _lengthTextFormat = "F" + _significantDigits.ToString();
      }
    }

    /// <summary>
    /// Gets the format to be used when rendering segment lengths
    /// </summary>
    public string SegmentLengthFormat
    {
      get
      {
        return _lengthTextFormat;
      }
    }
  }
}
