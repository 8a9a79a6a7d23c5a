/*
 * Turns one entry of a unique-value renderer, a string of one or more field values joined by the
 * renderer's column delimiter, into a read-only map from layer column index to a value typed after
 * that column. The constructor does all the parsing once. After that the object only answers
 * lookups by column index or column name, and every mutating member throws NotSupportedException.
 * ToString returns the string exactly as it was given.
 */
using System;
using System.Text.RegularExpressions;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    public sealed class UniqueValue : 
        IDictionary<int, object>
    {
        /// <summary>
        /// A string value that represents a db null value.
        /// </summary>
        public const string NullString = "<Null>";

        private UniqueValueRenderer m_renderer;
        /// <summary>
        /// Keyed by the layer's column index taken from ColumnIndexes, not by the position of the
        /// part in the string.
        /// </summary>
        private Dictionary<int, object> m_values;
        private string m_valueString;

        internal UniqueValue(UniqueValueRenderer renderer, string valueString)
        {
            m_renderer = renderer;
            m_valueString = valueString;

            int cIndexCount = m_renderer.ColumnIndexes.Count;
            m_values = new Dictionary<int, object>(cIndexCount);
            string[] parts;
            Regex delim;

            // With a single column the whole string is one value, so a delimiter inside it is not
            // split.
            if (cIndexCount > 1)
            {
                // The capturing group makes Regex.Split keep each delimiter as its own element.
                // For delimiter "," and "7,abc" the parts are "7", ",", "abc".
                delim = new Regex("(" + Regex.Escape(m_renderer.ColumnDelimiter) + ")");
                parts = delim.Split(valueString);
            }
            else
            {
                parts = new string[] { valueString };
            }

            // i walks every part while j counts only value parts, pairing the j-th value with
            // ColumnIndexes[j]. A part that matches the delimiter exactly (case-sensitive) is
            // treated as a separator. If there are fewer values than columns, the later columns
            // get no key.
            for (int i = 0, j = 0, len = parts.Length; i < len; i++)
            {
                if (String.Compare(parts[i], m_renderer.ColumnDelimiter, false) != 0)
                {
                    // Reached when the string holds more delimited values than the renderer has
                    // columns.
                    if (j >= cIndexCount)
                    {
                        throw new InvalidOperationException("Invalid value, verify if the value contains the field delimiter.");
                    }
                    int colIndex = m_renderer.ColumnIndexes[j++];
                    DataColumn col = m_renderer.Layer.Columns[colIndex];
                    // The null marker matches in any letter case, so "<null>" also becomes DBNull.
                    if (String.Compare(parts[i], NullString, true) == 0)
                    {
                        m_values.Add(colIndex, DBNull.Value);
                    }
                    else
                    {
                        try
                        {
                            // Parsing uses the invariant culture, so "1.5" reads as one and a half
                            // regardless of the device culture. An empty part between two
                            // delimiters converts to an empty string for text columns and fails
                            // for numeric ones.
                            object obj = Convert.ChangeType(parts[i], col.DataType, CultureInfo.InvariantCulture);
                            m_values.Add(colIndex, obj);
                        }
                        catch
                        {
                            m_values.Add(colIndex, DBNull.Value);
                        }
                    }
                }
            }
        }

        public object this[string columnName]
        {
            get
            {
                // Resolves the name through the layer's columns. If the name is absent, or the
                // column is not in the renderer's ColumnIndexes, there is no key and the int
                // indexer throws KeyNotFoundException.
                return this[m_renderer.Layer.Columns.IndexOf(columnName)];
            }
        }

        public override string ToString()
        {
            return m_valueString;
        }

        #region IDictionary<int,object> Members

        void IDictionary<int, object>.Add(int key, object value)
        {
            throw new NotSupportedException();
        }

        public bool ContainsKey(int key)
        {
            return m_values.ContainsKey(key);
        }

        public ICollection<int> Keys
        {
            get 
            {
                return m_values.Keys;
            }
        }

        bool IDictionary<int, object>.Remove(int key)
        {
            throw new NotSupportedException();
        }

        public bool TryGetValue(int key, out object value)
        {
            return m_values.TryGetValue(key, out value);
        }

        public ICollection<object> Values
        {
            get
            {
                return m_values.Values;
            }
        }

        #endregion

        #region IDictionary<int,object> Members

        public object this[int key]
        {
            get
            {
                return m_values[key];
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        #endregion

        #region ICollection<KeyValuePair<int,object>> Members

        void ICollection<KeyValuePair<int, object>>.Add(KeyValuePair<int, object> item)
        {
            throw new NotSupportedException();
        }

        void ICollection<KeyValuePair<int, object>>.Clear()
        {
            throw new NotSupportedException();
        }

        bool ICollection<KeyValuePair<int, object>>.Contains(KeyValuePair<int, object> item)
        {
            return ((ICollection<KeyValuePair<int, object>>)m_values).Contains(item);
        }

        void ICollection<KeyValuePair<int, object>>.CopyTo(KeyValuePair<int, object>[] array, int arrayIndex)
        {
            ((ICollection<KeyValuePair<int, object>>)m_values).CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get
            {
                return m_values.Count;
            }
        }

        bool ICollection<KeyValuePair<int, object>>.IsReadOnly
        {
            get
            {
                return true;
            }
        }

        bool ICollection<KeyValuePair<int, object>>.Remove(KeyValuePair<int, object> item)
        {
            throw new NotSupportedException();
        }

        #endregion

        #region IEnumerable<KeyValuePair<int,object>> Members

        public IEnumerator<KeyValuePair<int, object>> GetEnumerator()
        {
            return m_values.GetEnumerator();
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return m_values.GetEnumerator();
        }

        #endregion
    }
}
