/*
 * Parses one delimited value string from a UniqueValueRenderer into a read-only map from the
 * renderer's column names to typed values. The constructor splits the string on the renderer's
 * column delimiter, assigns the pieces to columns in order and converts each piece to its column's
 * type from FeatureSourceSchema. Afterwards the dictionary can only be read: every adding,
 * removing or setting member throws NotSupportedException, and ToString returns the original
 * string unchanged.
 */
namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    using ESRI.ArcGIS.Mobile;
    using ESRI.ArcGIS.Mobile.CoreApi;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data;
    using System.Globalization;
    using System.Text.RegularExpressions;

    public sealed class UniqueValue : IDictionary<string, object>
    {
        public const string NullString = "<Null>";
        private UniqueValueRenderer _renderer;
        private IDictionary<string, object> _values;
        /// <summary>
        /// Kept unparsed so that ToString returns exactly the string that was given.
        /// </summary>
        private string _valueString;

        internal UniqueValue(UniqueValueRenderer renderer, string valueString)
        {
            this._renderer = renderer;
            this._valueString = valueString;
            int count = this._renderer.ColumnNames.Count;
            this._values = new Dictionary<string, object>(count);
            string[] parts;
            // With a single column, the whole string is one value, even if it contains the
            // delimiter.
            if (count > 1)
            {
                // The capturing group makes Regex.Split keep the delimiters as separate array
                // items. For "A,1" with delimiter "," the result is "A", ",", "1". The delimiter
                // is escaped, so regex metacharacters in it are matched literally.
                Regex regex = new Regex("(" + Regex.Escape(this._renderer.ColumnDelimiter) + ")");
                parts = regex.Split(valueString);
            }
            else
            {
                parts = new string[] { valueString };
            }
            int partIndex = 0;
            int columnIndex = 0;
            int length = parts.Length;
            // Delimiter items are skipped, and every other item goes to the next column name.
            // Empty items still count: "A,,1" splits into "A", ",", "", ",", "1", so the middle
            // column receives the empty string. If there are fewer items than columns, the later
            // columns are left out of the dictionary without an error.
            while (partIndex < length)
            {
                if (string.Compare(parts[partIndex], this._renderer.ColumnDelimiter, false) != 0)
                {
                    // Any item beyond the last column name raises this error, which also applies
                    // when the renderer has no columns.
                    if (columnIndex >= count)
                    {
                        throw new InvalidOperationException("Invalid value, verify if the value contains the field delimiter.");
                    }
                    string columnName = this._renderer.ColumnNames[columnIndex++];
                    // The "<Null>" marker is matched without regard to case and stored as
                    // DBNull.Value.
                    if (string.Compare(parts[partIndex], NullString, true) == 0)
                    {
                        this._values.Add(columnName, DBNull.Value);
                    }
                    else
                    {
                        DataColumn column = this._renderer.FeatureSourceSchema.Columns[columnName];
                        try
                        {
                            // Conversion uses the invariant culture, so "1.5" parses the same way
                            // on any device locale. Any conversion failure, such as text in an
                            // integer column, stores DBNull.Value instead of throwing.
                            object convertedValue = Convert.ChangeType(parts[partIndex], column.DataType, CultureInfo.InvariantCulture);
                            this._values.Add(columnName, convertedValue);
                        }
                        catch
                        {
                            this._values.Add(columnName, DBNull.Value);
                        }
                    }
                }
                partIndex++;
            }
        }

        public override string ToString()
        {
            return this._valueString;
        }

        #region IDictionary<string, object> Members

        void IDictionary<string, object>.Add(string key, object value)
        {
            throw new NotSupportedException();
        }

        public bool ContainsKey(string key)
        {
            return this._values.ContainsKey(key);
        }

        public ICollection<string> Keys
        {
            get { return this._values.Keys; }
        }

        bool IDictionary<string, object>.Remove(string key)
        {
            throw new NotSupportedException();
        }

        public bool TryGetValue(string key, out object value)
        {
            return this._values.TryGetValue(key, out value);
        }

        public ICollection<object> Values
        {
            get { return this._values.Values; }
        }

        /// <summary>
        /// The getter throws KeyNotFoundException for a column that is not present, and the setter
        /// is always refused.
        /// </summary>
        public object this[string key]
        {
            get
            {
                return this._values[key];
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        #endregion

        #region ICollection<KeyValuePair<string,object>> Members

        void ICollection<KeyValuePair<string, object>>.Add(KeyValuePair<string, object> item)
        {
            throw new NotSupportedException();
        }

        void ICollection<KeyValuePair<string, object>>.Clear()
        {
            throw new NotSupportedException();
        }

        bool ICollection<KeyValuePair<string, object>>.Contains(KeyValuePair<string, object> item)
        {
            return this._values.Contains(item);
        }

        void ICollection<KeyValuePair<string, object>>.CopyTo(KeyValuePair<string, object>[] array, int arrayIndex)
        {
            this._values.CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get { return this._values.Count; }
        }

        /// <summary>
        /// Returns true, which matches the mutating members that throw.
        /// </summary>
        bool ICollection<KeyValuePair<string, object>>.IsReadOnly
        {
            get { return true; }
        }

        bool ICollection<KeyValuePair<string, object>>.Remove(KeyValuePair<string, object> item)
        {
            throw new NotSupportedException();
        }

        #endregion

        #region IEnumerable<KeyValuePair<string,object>> Members

        /// <summary>
        /// Pairs come out in the inner Dictionary's enumeration order, which is not guaranteed to
        /// match column order.
        /// </summary>
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return this._values.GetEnumerator();
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return this._values.GetEnumerator();
        }

        #endregion
    }
}
