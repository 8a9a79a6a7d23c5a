using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Represents a feature layer renderer which categorizes features by their
    /// attribute values.
    /// </summary>
    public class UniqueValueRenderer : FeatureRenderer
    {
        private ReadOnlyCollection<int> m_columnIndexes;
        private ReadOnlyCollection<IList<UniqueValue>> m_symbolMap;
        /// <summary>
        /// Set once by the constructor; the setter is protected, so only this class and subclasses
        /// can change it.
        /// </summary>
        private String m_columnDelimiter;

        internal UniqueValueRenderer(FeatureLayer layer, RendererHandle rendererHandle, double minScale, double maxScale)
            : base(layer, minScale, maxScale)
        {
            // The count is read first so the array handed to QueryFields is sized to hold every
            // field index.
            int fieldCount = NativeMethods.UniqueValueRenderer_GetFieldCount(rendererHandle);
            int[] fieldIndexes = new int[fieldCount];
            NativeMethods.UniqueValueRenderer_QueryFields(rendererHandle, fieldIndexes);
            m_columnIndexes = new ReadOnlyCollection<int>(fieldIndexes);
            ColumnDelimiter = NativeMethods.UniqueValueRenderer_GetFieldDelimiter(rendererHandle);

            int symbolCount = NativeMethods.Renderer_GetSymbolCount(rendererHandle);
            // One empty list per symbol is created before iterating, so the iterator can add to
            // any symbol index in any order; a symbol that no value maps to keeps an empty list.
            List<IList<UniqueValue>> symbolMap = new List<IList<UniqueValue>>();
            for (int symbolIndex = 0; symbolIndex < symbolCount; symbolIndex++)
                symbolMap.Add(new List<UniqueValue>());
            // The read-only wrapper shares the list, so values added below still show through
            // SymbolMap, while callers cannot add or remove symbol slots.
            m_symbolMap = new ReadOnlyCollection<IList<UniqueValue>>(symbolMap);

            // The using block disposes the native iterator even if building a value throws.
            using (SymbolMapIteratorHandle iterator = NativeMethods.UniqueValueRenderer_CreateSymbolMapIterator(rendererHandle))
            {
                int symbolIndex = -1;
                string symbolName = NativeMethods.SymbolMapIterator_GetNext(iterator, ref symbolIndex);
                // The iterator signals the end by reporting an index below zero; the name returned
                // with that last call is discarded.
                while (symbolIndex >= 0)
                {
                    // Several values may map to the same symbol, and each one becomes its own
                    // entry in that symbol's list.
                    symbolMap[symbolIndex].Add(new UniqueValue(this, symbolName));
                    symbolName = NativeMethods.SymbolMapIterator_GetNext(iterator, ref symbolIndex);
                }
            }
        }

        /// <summary>
        /// Gets a collection of the column indexes in the feature layer's table which are used to 
        /// differentiate symbols.
        /// </summary>
        /// <remarks>
        /// The indexes in the collection are the indexes of relevant columns in the
        /// feature layer's underlying table.
        /// </remarks>
        public IList<int> ColumnIndexes
        {
            get { return m_columnIndexes; }
        }

        /// <summary>
        /// Gets a collection that represents a mapping of unique values to the symbols that renders them.
        /// </summary>
        /// <remarks>
        /// The valid value in the collection is constructed with a string which contains
        /// the attribute fields to identify the features.
        /// For example, given a FeatureLayer named 'Streets' with attribute fields named 'street_name' and 'speed_limit'
        /// the comparison values may be as follows
        /// 'Main Street' 
        /// or
        /// 'Interstate 2, 55'
        /// </remarks>
        public IList<IList<UniqueValue>> SymbolMap
        {
            get { return m_symbolMap; }
        }

        /// <summary>
        /// Gets or sets a delimiter used to concatenate the list of attribute fields obtained from the
        /// ColumnIndexes attribute.
        /// </summary>
        public String ColumnDelimiter
        {
            get { return m_columnDelimiter; }
            protected set { m_columnDelimiter = value; }
        }
    }
}
