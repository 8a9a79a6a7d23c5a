// Stand-in for the desktop GIS's geoprocessing values and domains (host of the geoprocessing
// tools): each value keeps what it is set to and gives it back as text.
using System;
using System.Collections.Generic;
using System.Globalization;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPValue
    {
        string GetAsText();
        void SetAsText(string text);
    }

    /// <summary>
    /// The type of a parameter's value.
    /// </summary>
    public interface IGPDataType
    {
    }

    public interface IGPDomain
    {
    }

    public interface IGPBoolean : IGPValue
    {
        bool Value { get; set; }
    }

    public class GPBooleanClass : IGPBoolean
    {
        public bool Value { get; set; }

        public string GetAsText()
        {
            return Value ? "true" : "false";
        }

        public void SetAsText(string text)
        {
            Value = bool.Parse(text);
        }
    }

    public class GPBooleanTypeClass : IGPDataType
    {
    }

    public interface IGPString : IGPValue
    {
        string Value { get; set; }
    }

    public class GPStringClass : IGPString
    {
        public string Value { get; set; }

        public string GetAsText()
        {
            return Value ?? string.Empty;
        }

        public void SetAsText(string text)
        {
            Value = text;
        }
    }

    public class GPStringTypeClass : IGPDataType
    {
    }

    public interface IGPMultiValue : IGPValue
    {
        int Count { get; }
        IList<IGPValue> Values { get; }
        IGPDataType MemberDataType { get; set; }
        IGPValue get_Value(int index);
        void AddValue(IGPValue value);
        void Remove(int index);
    }

    /// <summary>
    /// A list of values; as text they are joined by semicolons.
    /// </summary>
    public class GPMultiValueClass : IGPMultiValue
    {
        private readonly List<IGPValue> m_values = new List<IGPValue>();

        public int Count
        {
            get { return m_values.Count; }
        }

        public IList<IGPValue> Values
        {
            get { return m_values; }
        }

        public IGPDataType MemberDataType { get; set; }

        public IGPValue get_Value(int index)
        {
            return m_values[index];
        }

        public void AddValue(IGPValue value)
        {
            m_values.Add(value);
        }

        public void Remove(int index)
        {
            m_values.RemoveAt(index);
        }

        public string GetAsText()
        {
            return string.Join(";", m_values.ConvertAll(v => v.GetAsText()).ToArray());
        }

        public void SetAsText(string text)
        {
            m_values.Clear();
            foreach (string part in text.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                // Each part becomes a GPStringClass whatever MemberDataType holds, unlike the real
                // multivalue, which builds members of its member data type. Empty parts between
                // semicolons are dropped.
                m_values.Add(new GPStringClass { Value = part });
            }
        }
    }

    public interface IGPMultiValueType : IGPDataType
    {
        IGPDataType MemberDataType { get; set; }
    }

    public class GPMultiValueTypeClass : IGPMultiValueType
    {
        public IGPDataType MemberDataType { get; set; }
    }

    public interface IGPEnvelope : IGPValue
    {
        double XMin { get; set; }
        double YMin { get; set; }
        double XMax { get; set; }
        double YMax { get; set; }
        IEnvelope Extent { get; }
    }

    /// <summary>
    /// An extent value; as text "xmin ymin xmax ymax", empty until its bounds are set.
    /// </summary>
    public class GPEnvelopeClass : IGPEnvelope
    {
        private readonly EnvelopeClass m_extent = new EnvelopeClass();

        public double XMin { get { return m_extent.XMin; } set { m_extent.XMin = value; } }
        public double YMin { get { return m_extent.YMin; } set { m_extent.YMin = value; } }
        public double XMax { get { return m_extent.XMax; } set { m_extent.XMax = value; } }
        public double YMax { get { return m_extent.YMax; } set { m_extent.YMax = value; } }

        public IEnvelope Extent
        {
            get { return m_extent; }
        }

        public string GetAsText()
        {
            if (m_extent.IsEmpty)
            {
                return string.Empty;
            }
            return string.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}", XMin, YMin, XMax, YMax);
        }

        public void SetAsText(string text)
        {
            string[] bounds = text.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            XMin = double.Parse(bounds[0], CultureInfo.InvariantCulture);
            YMin = double.Parse(bounds[1], CultureInfo.InvariantCulture);
            XMax = double.Parse(bounds[2], CultureInfo.InvariantCulture);
            YMax = double.Parse(bounds[3], CultureInfo.InvariantCulture);
        }
    }

    public class GPEnvelopeTypeClass : IGPDataType
    {
    }

    public interface IGPCodedValueDomain : IGPDomain
    {
        int CodeCount { get; }
        void AddCode(IGPValue value, string name);
        void AddStringCode(string value, string name);
        IGPValue FindValue(string name);
    }

    /// <summary>
    /// The choices of a parameter: values under names, in the order added.
    /// </summary>
    public class GPCodedValueDomainClass : IGPCodedValueDomain
    {
        private readonly List<KeyValuePair<string, IGPValue>> m_codes = new List<KeyValuePair<string, IGPValue>>();

        public int CodeCount
        {
            get { return m_codes.Count; }
        }

        public void AddCode(IGPValue value, string name)
        {
            m_codes.Add(new KeyValuePair<string, IGPValue>(name, value));
        }

        public void AddStringCode(string value, string name)
        {
            AddCode(new GPStringClass { Value = value }, name);
        }

        public IGPValue FindValue(string name)
        {
            foreach (KeyValuePair<string, IGPValue> code in m_codes)
            {
                if (code.Key == name)
                {
                    return code.Value;
                }
            }
            return null;
        }
    }
}
