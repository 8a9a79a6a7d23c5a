using System.Xml;
using System.Xml.Schema;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// A value type, so a copy is made on every assignment and a default instance exists without any
  /// constructor.
  /// </summary>
  public struct GlobalId
  {
    /// <summary>
    /// The string constructor takes base64 text, not the hyphenated GUID form.
    /// </summary>
    public GlobalId(string base64Value) { }
    public GlobalId(byte[] bytes) { }
    /// <summary>
    /// The node address is passed as a byte array here; the longer overload below takes the same
    /// six node bytes one at a time.
    /// </summary>
    public GlobalId(int timeLow, short timeMid, short timeHiVersion, byte[] nodeAddress)
    { }

    /// <summary>
    /// Field layout follows the RFC 4122 UUID parts: time fields, clock sequence, then six node
    /// bytes.
    /// </summary>
    public GlobalId(int timeLow, short timeMid, short timeHiVersion, byte clockSeqHiRes, byte clockSeqLow,
      byte node1, byte node2, byte node3, byte node4, byte node5, byte node6) { }
    /// <summary>
    /// XML read and write are paired and should stay symmetric so a written value reads back
    /// unchanged.
    /// </summary>
    public void ReadXml(XmlReader reader) { }
    public void WriteXml(XmlWriter writer) { }
  }
}
