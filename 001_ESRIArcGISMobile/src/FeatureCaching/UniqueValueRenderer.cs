/*
 * Exposes a native unique-value renderer schema. The delimiter and default symbol index are read
 * once at construction. The column names and the per-symbol value lists are read on first access
 * and cached as read-only collections. Both lazy properties return null while the native handle is
 * invalid, and that result is not cached.
 */
#region using

using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;

#endregion

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Unique value renderer, select a features based on unique value of the columns
    /// </summary>
    public class UniqueValueRenderer : FeatureRenderer
    {
        #region members

        private ReadOnlyCollection<string> _columnNames;
        private ReadOnlyCollection<IList<UniqueValue>> _symbolDictionary;

        #endregion

        #region public methods

        internal UniqueValueRenderer(FeatureSourceSchema featureSourceSchema, RendererSchemaHandle rendererSchemaHandle)
            : base(featureSourceSchema, rendererSchemaHandle)
        {
            // Both values are fetched once here, so their getters make no further native calls.
            ColumnDelimiter = NativeMethods.UniqueValueRendererSchema_GetFieldDelimiter(rendererSchemaHandle);
            DefaultSymbolIndex = NativeMethods.UniqueValueRendererSchema_GetDefaultSymbolSchemaIndex(rendererSchemaHandle);
        }

        /// <summary>
        /// Names of all the columns in the definition. 
        /// </summary>
        public IList<string> ColumnNames
        {
            get
            {
                // Null is returned without filling the cache, so a later access tries the load
                // again.
                if (this.NativeHandle.IsInvalid)
                    return null;

                if (_columnNames == null)
                {
                    int columnCount = NativeMethods.UniqueValueRendererSchema_GetFieldCount(NativeHandle);
                    // Field indexes run from 0 to count-1. A count of 0 gives an empty read-only
                    // list, which is cached like any other.
                    string[] columns = new string[columnCount];
                    for (int x = 0; x < columnCount; x++)
                    {
                        columns[x] = NativeMethods.UniqueValueRendererSchema_GetFieldName(NativeHandle, x);
                    }

                    _columnNames = new ReadOnlyCollection<string>(columns);
                }

                return _columnNames;
            }
        }

        public int DefaultSymbolIndex { get; private set; }

        /// <summary>
        /// Key-value pair of all the values coresponding to a specific symbol.
        /// </summary>
        public IList<IList<UniqueValue>> UniqueValuesPerSymbol
        {
            get
            {
                if (this.NativeHandle.IsInvalid)
                    return null;

                if (_symbolDictionary == null)
                {
                    int symbolSchemaCount = NativeMethods.RendererSchema_GetSymbolSchemaCount(NativeHandle);

                    // One list is created per symbol schema, indexed by symbol index. For example,
                    // 3 symbols give lists 0, 1 and 2, and a symbol with no keys keeps an empty
                    // list.
                    List<IList<UniqueValue>> symbolDictionary = new List<IList<UniqueValue>>();
                    for (int i = 0; i < symbolSchemaCount; i++)
                        symbolDictionary.Add(new List<UniqueValue>());

                    int numberOfPairs = NativeMethods.UniqueValueRendererSchema_GetSymbolKeySymbolIndexPairCount(NativeHandle);
                    for (int i = 0; i < numberOfPairs; ++i)
                    {
                        string value = NativeMethods.UniqueValueRendererSchema_GetSymbolKey(NativeHandle, i);
                        int symbolIndex = NativeMethods.UniqueValueRendererSchema_GetSymbolIndex(NativeHandle, i);

                        // Each key string is appended to the list of the symbol it maps to, so
                        // several keys can share one symbol.
                        symbolDictionary[symbolIndex].Add(new UniqueValue(this, value));
                    }

                    // Each inner list is wrapped only after all pairs are added, leaving both the
                    // outer and inner collections read-only to callers.
                    for (int i = 0; i < symbolSchemaCount; i++)
                        symbolDictionary[i] = new ReadOnlyCollection<UniqueValue>(symbolDictionary[i]);

                    _symbolDictionary = new ReadOnlyCollection<IList<UniqueValue>>(symbolDictionary);
                }

                return _symbolDictionary;
            }
        }

        public string ColumnDelimiter { get; private set; }

        #endregion
    }
}
