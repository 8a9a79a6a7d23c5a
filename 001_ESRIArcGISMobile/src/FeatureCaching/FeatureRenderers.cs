using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// This class holds onto information about feature rendering, loaded from a cached data source.
    /// </summary>
    public abstract class FeatureRenderer
    {
        /// <summary>
        /// Built on first read of Symbols, then reused. A subclass adds the values specific to its
        /// renderer type.
        /// </summary>
        private List<Symbol> _featureSymbols;

        internal FeatureRenderer(FeatureSourceSchema featureSourceSchema, RendererSchemaHandle rendererSchemaHandle)
        {
            this.NativeHandle = rendererSchemaHandle;
            this.FeatureSourceSchema = featureSourceSchema;
        }

        internal RendererSchemaHandle NativeHandle { get; private set; }

        internal FeatureSourceSchema FeatureSourceSchema { get; private set;}

        /// <summary>
        /// The <see cref="Symbol"/> class for the renderer, used to draw the features
        /// in the cached data source on this <see cref="Map"/>.
        /// This property returns null if the cache is invalid.
        /// </summary>
        public IList<Symbol> Symbols
        {
            get
            {
                // Null once the handle is invalid, even if symbols were loaded earlier.
                if (this.NativeHandle.IsInvalid)
                    return null;
                
                if (_featureSymbols == null)
                {
                    int rendererSymbolCount = NativeMethods.RendererSchema_GetSymbolSchemaCount(NativeHandle);
                    _featureSymbols = new List<Symbol>(rendererSymbolCount);
                    for (int iRendererSymbol = 0; iRendererSymbol < rendererSymbolCount; ++iRendererSymbol)
                    {
                        string label = NativeMethods.RendererSchema_GetSymbolLabel(NativeHandle, iRendererSymbol);
                        IntPtr hndSymbolSchema = NativeMethods.RendererSchema_GetSymbolSchema(NativeHandle, iRendererSymbol);
                        // Each symbol gets its label and symbol schema from the same index.
                        _featureSymbols.Add(Symbol.CreateSymbol(this, label, hndSymbolSchema));
                    }
                }
                return _featureSymbols;
            }
        }
    }

    /// <summary>
    /// This class holds onto information about ClassBreak feature rendering, loaded from a cached data source.
    /// </summary>
    public class ClassBreaksRenderer: FeatureRenderer
    {
        private ReadOnlyCollection<double> _breaks;

        internal ClassBreaksRenderer(FeatureSourceSchema featureSourceSchema, RendererSchemaHandle rendererSchemaHandle)
            : base(featureSourceSchema, rendererSchemaHandle)
        { 
            // Values are read eagerly in the constructor, while the handle is known to be open.
            double minBreakValue = 0.0;
            NativeMethods.ClassBreaksRendererSchema_GetMinBreakValue(rendererSchemaHandle, ref minBreakValue);
            this.MinBreak = minBreakValue;

            int fieldId = NativeMethods.ClassBreaksRendererSchema_GetFieldID(rendererSchemaHandle);

            // The native field ID is used as a position in the schema's Columns, which follow
            // native field order.
            this.ColumnName = featureSourceSchema.Columns[fieldId].ColumnName;
        }

        /// <summary>
        /// The minimum value in the first class break bucket.
        /// </summary>
        public double MinBreak { get; private set; }

        /// <summary>
        /// A collection of values used to define the upper limit of each class.
        /// </summary>
        public IList<double> Breaks
        {
            get
            {
                if (NativeHandle.IsInvalid)
                    return null;
                
                if (_breaks == null)
                {
                    // The array is sized to the break count before native code fills it. A count
                    // of 0 gives an empty list.
                    int breakCount = NativeMethods.ClassBreaksRendererSchema_GetBreakCount(NativeHandle);
                    double[] breaks = new double[breakCount];

                    NativeMethods.ClassBreaksRendererSchema_QueryBreakValues(NativeHandle, breaks);
                    // The wrapper keeps callers from changing the cached break values.
                    _breaks = new ReadOnlyCollection<double>(breaks);
                }
                return _breaks;
            }
        }

        /// <summary>
        /// The name of the column in the cached data source used to query the value used to determine
        /// which class break bucket a given feature falls in.
        /// </summary>
        public string ColumnName { get; private set; }
    }
}
