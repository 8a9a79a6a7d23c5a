using System;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// Global Id class.
  /// </summary>
  public struct GlobalId : IFormattable, IComparable, IComparable<GlobalId>, IEquatable<GlobalId>, IXmlSerializable
  {
    /// <summary>
    /// Every operation delegates to this Guid, so ordering, equality and hashing follow
    /// System.Guid.
    /// </summary>
    private Guid _guidValue;

    /// <summary>
    /// Creates an empty or a random Global Id.
    /// </summary>
    /// <param name="blank">Whether the Global Id is empty (<c>true</c>) or random (<c>false</c>).</param>
    private GlobalId(bool blank)
    {
      if (blank)
      {
        _guidValue = Guid.Empty;
      }
      else
      {
        // Guid.NewGuid gives a random value; false is used only by NewGlobalId.
        _guidValue = Guid.NewGuid();
      }
    }

    /// <summary>
    /// Creates a new instance of a GUID using the specified GUID.
    /// </summary>
    /// <param name="g">The specified GUID.</param>
    public GlobalId(string g)
    {
      _guidValue = new Guid(g);
    }

    /// <summary>
    /// Creates a new instance of a GUID using the byte array.
    /// </summary>
    /// <param name="b">The value of the Global Id.</param>
    public GlobalId(byte[] b)
    {
      _guidValue = new Guid(b);
    }

    /// <summary>
    /// Creates a new instance of a GUID using the specified integer, two short integers and an array of eight bytes.
    /// </summary>
    public GlobalId(int a, short b, short c, byte[] d)
    {
      _guidValue = new Guid(a, b, c, d);
    }

    /// <summary>
    /// Creates a new instance of a GUID using the specified integer, two short integers and eight bytes.
    /// </summary>
    public GlobalId(int a, short b, short c, byte d, byte e, byte f, byte g, byte h, byte i, byte j, byte k)
    {
      _guidValue = new Guid(a, b, c, d, e, f, g, h, i, j, k);
    }
    
    /// <summary>
    /// Create a Global Id using the generator on the machine.
    /// </summary>
    public static GlobalId NewGlobalId()
    {
      return new GlobalId(false);
    }

    /// <summary>
    /// Represents an empty global id.
    /// </summary>
    public static readonly GlobalId Empty = new GlobalId(true);

    /// <summary>
    /// Returns a string representation of the value of this instance of the GUID class, according to the provided format specifier.
    /// </summary>
    public string ToString(string format)
    {
      return _guidValue.ToString(format);
    }

    /// <summary>
    /// Converts the value of this instance to an equivalent string representation using the specified standard format specifier and culture-specific format information.
    /// </summary>
    public string ToString(string format, IFormatProvider formatProvider)
    {
      return _guidValue.ToString(format, formatProvider);
    }

    /// <summary>
    /// Compares this instance to another System.Object and indicates whether the value of this instance is less than, equal to, or greater than the value of the specified object.
    /// </summary>
    public int CompareTo(object obj)
    {
      // Following the IComparable convention, any instance sorts after null. A non-GlobalId
      // argument throws InvalidCastException at the unboxing cast.
      if (obj == null)
      {
        return 1;
      }

      GlobalId otherInstance = (GlobalId)obj;

      return CompareTo(otherInstance);
    }

    /// <summary>
    /// Compares this instance to another Global Id instance and indicates whether the value of this instance is less than, equal to, or greater than the value of the specified instance.
    /// </summary>
    public int CompareTo(GlobalId other)
    {
      return _guidValue.CompareTo(other._guidValue);
    }

    /// <summary>
    /// Returns a value indicating whether the value of this instance and a specified Global Id object represent the same value.
    /// </summary>
    public bool Equals(GlobalId other)
    {
      return _guidValue.Equals(other._guidValue);
    }

    /// <summary>
    /// Returns a string representation of the value of this Global Id.
    /// </summary>
    public override string ToString()
    {
      return _guidValue.ToString();
    }

    /// <summary>
    /// Returns a value indicating whether the value of this instance is equal to the value of the specified System.Object instance.
    /// </summary>
    public override bool Equals(object obj)
    {
      // Unlike CompareTo(object), a different type returns false instead of throwing.
      if (obj == null || !(obj is GlobalId))
      {
        return false;
      }

      GlobalId otherInstance = (GlobalId)obj;

      return Equals(otherInstance);
    }

    /// <summary>
    /// Returns the hash code for this Global Id.
    /// </summary>
    public override int GetHashCode()
    {
      return _guidValue.GetHashCode();
    }

    /// <summary>
    /// Gets the underlying byte representation of the Global Id.
    /// </summary>
    public byte[] ToByteArray()
    {
      return _guidValue.ToByteArray();
    }

    /// <summary>
    /// Returns a value indicating whether the first specified Global Id object represents the same value as the Global Id.
    /// </summary>
    public static bool operator ==(GlobalId a, GlobalId b)
    {
      return a._guidValue == b._guidValue;
    }

    /// <summary>
    /// Returns a value indicating whether the first specified GUID object does not have the same value as the specified GUID.
    /// </summary>
    public static bool operator !=(GlobalId a, GlobalId b)
    {
      return !(a == b);
    }

    /// <summary>
    /// Returns a value indicating whether the first specified GUID object is less than the second specified GUID.
    /// </summary>
    public static bool operator <(GlobalId a, GlobalId b)
    {
      return a.CompareTo(b) < 0;
    }

    /// <summary>
    /// Returns a value indicating whether the first specified GUID object is greater than the second specified GUID.
    /// </summary>
    public static bool operator >(GlobalId a, GlobalId b)
    {
      return a.CompareTo(b) > 0;
    }

    #region IXmlSerializable Members

    /// <summary>
    /// This method is reserved and should not be used. When implementing the <see cref="T:System.Xml.Serialization.IXmlSerializable"/>  interface, you should return null (C# )  Nothing (Visual Basic)  from this method, and instead, if specifying a custom schema is required, apply the <see cref="T:System.Xml.Serialization.XmlSchemaProviderAttribute"/>  to the class.
    /// </summary>
    /// <returns>
    /// An <see cref="T:System.Xml.Schema.XmlSchema"/>  that describes the XML representation of the object that is produced by the <see cref="M:System.Xml.Serialization.IXmlSerializable.WriteXml(System.Xml.XmlWriter)"/> method and consumed by the <see cref="M:System.Xml.Serialization.IXmlSerializable.ReadXml(System.Xml.XmlReader)"/> method.
    /// </returns>
    public XmlSchema GetSchema()
    {
      // IXmlSerializable requires null here; the XML form is the element text alone.
      return null;
    }

    /// <summary>
    /// Generates an object from its XML representation.
    /// </summary>
    /// <param name="reader">The <see cref="T:System.Xml.XmlReader"/>  stream from which the object is deserialized.</param>
    public void ReadXml(XmlReader reader)
    {
      if (reader == null)
      {
        throw new ArgumentNullException("reader");
      }

      // An empty element reads back as Guid.Empty; text that is not a valid Guid makes the Guid
      // constructor throw FormatException.
      string g = reader.ReadElementContentAsString();
      if (string.IsNullOrEmpty(g))
      {
        _guidValue = Guid.Empty;
      }
      else
      {
        _guidValue = new Guid(g);   
      }
    }

    /// <summary>
    /// Converts an object into its XML representation.
    /// </summary>
    /// <param name="writer">The <see cref="T:System.Xml.XmlWriter"/>  stream to which the object is serialized.</param>
    public void WriteXml(XmlWriter writer)
    {
      if (writer == null)
      {
        throw new ArgumentNullException("writer");
      }

      // Written in the default "D" format, which ReadXml parses back.
      writer.WriteString(_guidValue.ToString());
    }

    #endregion
  }
}
