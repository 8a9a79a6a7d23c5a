// Stand-in for the desktop GIS's system objects (host of the geoprocessing tools and the mobile
// sync object): arrays, property sets and class identifiers, with the members the tools call.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IArray
    {
        int Count { get; }
        object get_Element(int index);
        void Add(object unk);
    }

    /// <summary>
    /// An ordered list of objects (the tool's parameters).
    /// </summary>
    public class Array : IArray
    {
        private readonly List<object> m_elements = new List<object>();

        public int Count
        {
            get { return m_elements.Count; }
        }

        public object get_Element(int index)
        {
            return m_elements[index];
        }

        public void Add(object unk)
        {
            m_elements.Add(unk);
        }
    }

    public class ArrayClass : Array
    {
    }

    public interface ILongArray
    {
        int Count { get; }
        int get_Element(int index);
    }

    public interface IStringArray
    {
        int Count { get; }
        string get_Element(int index);
    }

    public class LongArrayClass : ILongArray
    {
        private readonly List<int> m_values = new List<int>();

        public int Count
        {
            get { return m_values.Count; }
        }

        public int get_Element(int index)
        {
            return m_values[index];
        }

        public void Add(int value)
        {
            m_values.Add(value);
        }
    }

    public class StrArrayClass : IStringArray
    {
        private readonly List<string> m_values = new List<string>();

        public int Count
        {
            get { return m_values.Count; }
        }

        public string get_Element(int index)
        {
            return m_values[index];
        }

        public void Add(string value)
        {
            m_values.Add(value);
        }
    }

    public interface IPropertySet
    {
        void SetProperty(string name, object value);
        object GetProperty(string name);
    }

    /// <summary>
    /// Named values; names are compared without regard to case.
    /// </summary>
    public class PropertySetClass : IPropertySet
    {
        private readonly Dictionary<string, object> m_properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public void SetProperty(string name, object value)
        {
            m_properties[name] = value;
        }

        public object GetProperty(string name)
        {
            object value;
            return m_properties.TryGetValue(name, out value) ? value : null;
        }
    }

    /// <summary>
    /// A memory stream of the server object protocol; named by the sync object's interface only.
    /// </summary>
    public interface IMemoryBlobStream
    {
    }

    public interface UID
    {
        object Value { get; set; }
    }

    public class UIDClass : UID
    {
        public object Value { get; set; }
    }

    /// <summary>
    /// The name object of a function or dataset.
    /// </summary>
    public interface IName
    {
    }

    public struct WKSEnvelope
    {
        public double XMin;
        public double YMin;
        public double XMax;
        public double YMax;
    }
}
