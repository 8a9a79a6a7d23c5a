using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Represents a range value domain to be used with a <see cref="Mobile.MobileGeodatabases.Field">Field</see>object.
  /// </summary>
  /// <remarks>
  /// Use Domain properties like 
  /// <seealso cref="MobileGeodatabases.Field.Domain"/> and 
  /// <seealso cref="MobileGeodatabases.Subtype.GetDomain"/> to check assigned Domains.
  /// </remarks>
  public sealed class RangeValueDomain : IDomain
  {
    private string m_name;
    private object m_minValue;
    private object m_maxValue;

    internal RangeValueDomain(string name, object minValue, object maxValue)
    {
      m_name = name;
      m_minValue = minValue;
      m_maxValue = maxValue;
    }

    /// <summary>
    /// Gets the name of the Domain.
    /// </summary>
    public string Name
    {
      get { return m_name; }
    }

    /// <summary>
    /// Gets the minimum value of the range.
    /// </summary>
    public object MinimumValue
    {
      get { return m_minValue; }
    }

    /// <summary>
    /// Gets the maximum value for the range.
    /// </summary>
    public object MaximumValue
    {
      get { return m_maxValue; }
    }

    /// <summary>
    /// Validates the proposed value against the current domain. Returns false if
    /// the proposed value is null or DBNull.
    /// </summary>
    /// <param name="proposedValue">value to validate.</param>
    /// <returns>true for valid value</returns>
    public bool Validate(object proposedValue)
    {
      // Null and DBNull are always rejected before any comparison is made.
      if (proposedValue == null)
        return false;

      if (proposedValue == DBNull.Value)
        return false;

      //do the actual compare
      IComparable minComparer = MinimumValue as IComparable;

      // Both bounds are inclusive. The bounds must implement IComparable and be comparable with
      // the value's type; otherwise CompareTo throws, or a NullReferenceException occurs for a
      // bound that is not IComparable.
      if (minComparer.CompareTo(proposedValue) > 0)
        return false;

      IComparable maxComparer = MaximumValue as IComparable;

      if (maxComparer.CompareTo(proposedValue) < 0)
        return false;

      return true;
    }
  }
}
