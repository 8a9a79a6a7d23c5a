using System.Xml;
using System.Xml.Schema;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.Gps
{
  /// <summary>
  /// Quality rules that GPS positions must meet.
  /// </summary>
  public class GpsQualityFilter
  {
    public GpsQualityFilter() { }
    /// <summary>
    /// AllowOverride lets the user accept a position that fails the rules.
    /// </summary>
    public bool AllowOverride { set { } }
    /// <summary>
    /// A higher MaximumPdop accepts positions of poorer geometry.
    /// </summary>
    public double MaximumPdop { set { } }
    public GpsFixStatus FixStatus { set { } }
    /// <summary>
    /// Raised when a rule changes.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged { add { } remove { } }
    /// <summary>
    /// XML read and write must stay symmetric.
    /// </summary>
    public void ReadXml(XmlReader reader) { }
    public void WriteXml(XmlWriter writer) { }
  }
}
