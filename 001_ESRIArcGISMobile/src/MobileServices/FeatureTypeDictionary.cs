/*
 * Builds, for each feature layer, a list of feature types from the layer's first renderer and its
 * legend swatches, then maps a feature row or reader back to one of those types by checking the
 * same renderer again. A simple renderer yields one type. A class breaks renderer yields one type
 * per swatch, with a value range. A unique value renderer yields one type per unique value, or a
 * default type for a symbol map entry with no values. Lookup walks each layer's collection in
 * construction order and returns the first match. Disposal disposes every stored feature type and
 * empties the dictionary.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Collections.ObjectModel;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// FeatureTypeDictionary class is a mapping of FeatureTypes to Feature layers.
    /// </summary>
    [Serializable]
    public class FeatureTypeDictionary : Dictionary<FeatureLayer, Collection<FeatureType>>, IDisposable
    {
        /// <summary>
        /// Set in the finally block of Dispose(bool), so a later call returns early even if
        /// disposing a feature type threw.
        /// </summary>
        private bool m_disposed = false;

        /// <summary>
        /// Constructor which takes in featurelayers and size for generating swatches.
        /// </summary>
        /// <param name="featureLayers">An <see cref="IEnumerable"/> of <see cref="FeatureLayer"/>.</param>
        /// <param name="swatchSize">The size of swatches to be used for featuretypes.</param>
        public FeatureTypeDictionary(IEnumerable<FeatureLayer> featureLayers, int swatchSize)
        {
            // Each layer becomes one key, so a layer listed twice makes Dictionary.Add throw. A
            // layer whose first renderer is none of the three handled kinds still gets an empty
            // collection.
            foreach (FeatureLayer layer in featureLayers)
            {
                System.Drawing.Color bgColor = System.Drawing.Color.White;
                // Square swatches on white; the three-argument overload passes false for
                // anti-aliasing.
                IList<LegendSwatch> legendSwatch = layer.Renderers[0].GetLegendSwatches(bgColor, swatchSize, swatchSize);
                Collection<FeatureType> featureTypes = new Collection<FeatureType>();
                //simple renderer
                if (layer.Renderers[0] is SimpleRenderer)
                {
                    // Only the first swatch is used, labelled with the layer name at index 0.
                    featureTypes.Add(new FeatureType(layer.Name, legendSwatch[0].Image, 0, layer));
                }
                //classbreaks
                else if (layer.Renderers[0] is ClassBreaksRenderer)
                {
                    // Swatch i covers the range from Breaks[i-1] to Breaks[i], and the first
                    // swatch starts at MinBreak. For example, MinBreak 0 and Breaks {10, 20} give
                    // [0,10] and [10,20]. Breaks must hold at least one entry per swatch.
                    int count = 0;
                    ClassBreaksRenderer classRenderer = (ClassBreaksRenderer)layer.Renderers[0];
                    foreach (LegendSwatch swatch in legendSwatch)
                    {
                        double minValue = classRenderer.MinBreak;
                        if (count > 0)
                        {
                            minValue = classRenderer.Breaks[count - 1];
                        }
                        double maxValue = classRenderer.Breaks[count];
                        featureTypes.Add(new ClassBreakFeatureType(swatch.Label, swatch.Image, count, layer, minValue, maxValue));
                        count++;
                    }
                    
                }
                //unique value renderer
                else if (layer.Renderers[0] is UniqueValueRenderer)
                {
                    // symbolMap[i] lists the unique values drawn with swatch i, so the map is
                    // indexed in step with the swatches.
                    UniqueValueRenderer uniqueRenderer = (UniqueValueRenderer)layer.Renderers[0];
                    IList<IList<UniqueValue>> symbolMap = uniqueRenderer.SymbolMap;
                    // A running index over every type created for this layer, not the swatch
                    // index. For example, a map {[a],[b,c]} gives index 0 with the swatch label,
                    // then 1 labelled "b" and 2 labelled "c".
                    int count = 0;
                    for (int i = 0; i < legendSwatch.Count; i++)
                    {
                        LegendSwatch swatch = legendSwatch[i];

                        //label is in default location here, set equal to value.
                        IList<UniqueValue> appliedUniqueValues = symbolMap[i];
                        // A swatch with no values becomes a default category with a null
                        // UniqueValue, which lookup matches unconditionally.
                        if (appliedUniqueValues.Count == 0)
                        {
                            featureTypes.Add(new UniqueValueFeatureType(swatch.Label, swatch.Image, count, layer, null));
                            count++;
                        }
                        else
                        {
                            // A swatch shared by several values gets one type per value, each
                            // labelled with the value's own text so they can be told apart.
                            bool hasMoreThanOneUniqueValue = appliedUniqueValues.Count > 1;
                            foreach (UniqueValue uniqueValue in appliedUniqueValues)
                            {

                                if (hasMoreThanOneUniqueValue == true)
                                {
                                    featureTypes.Add(new UniqueValueFeatureType(uniqueValue.ToString(), swatch.Image, count, layer, uniqueValue));
                                }
                                else
                                {
                                    featureTypes.Add(new UniqueValueFeatureType(swatch.Label, swatch.Image, count, layer, uniqueValue));
                                }
                                count++;
                            }
                        }
                    }
                }
                this.Add(layer, featureTypes);
            }
        }

        /// <summary>
        /// Gets the FeatureType associated with this <see cref="FeatureDataRow"/>.
        /// </summary>
        /// <param name="fdr"><see cref="FeatureDataRow"/> object whose FeatureType you want to find.</param>
        public FeatureType GetFeatureType(FeatureDataRow fdr)
        {
            return PrivateGetFeatureType(fdr);
        }


        /// <summary>
        /// Gets the FeatureType associated with this <see cref="FeatureDataReader"/> object.
        /// You must call this method before calling any further methods on fdr object loaded from
        /// the <see cref="GeodatabaseTransactionalHandler.Query"/>.
        /// If you call this <see cref="FeatureTypeDictionary"/> method after fdr has do movenext, the 
        /// fdr goes to unknown state.
        /// </summary>
        /// <param name="fdr"><see cref="FeatureDataReader"/> object whose FeatureType you want to find.</param>
        public FeatureType GetFeatureType(FeatureDataReader fdr)
        {
            // A null reader is rejected before any column is read.
            if (fdr == null)
            {
                throw new ArgumentNullException();
            }
            // A closed reader cannot supply column values, so lookup fails here rather than
            // reading from it.
            if (fdr.IsClosed)
            {
                // Don't bother. Can't get information. (should have be called before calling move next)
                throw new ArgumentException();
            }
            return PrivateGetFeatureType(fdr);
        }

        /// <summary>
        /// Reads one named column from either a reader or a row, so the matching code below can
        /// serve both argument kinds.
        /// </summary>
        private object GetValue(object fdReaderOrRow, string columnName)
        {
            FeatureDataReader fdr = fdReaderOrRow as FeatureDataReader;
            FeatureDataRow fd = fdReaderOrRow as FeatureDataRow;
            if (fdr == null && fd == null)
            {
                throw new ArgumentException("You must pass in either a FeatureDataReader or FeatureDataRow.");
            }
            if (fdr != null)
                return fdr[columnName];
            return fd[columnName];
        }

        private FeatureType PrivateGetFeatureType(object fdReaderOrRow)
        {
            FeatureDataReader fdr = fdReaderOrRow as FeatureDataReader;
            FeatureDataRow fd = fdReaderOrRow as FeatureDataRow;
            if (fdr == null && fd == null)
            {
                throw new ArgumentException("You must pass in either a FeatureDataReader or FeatureDataRow.");
            }
            FeatureLayer layer = null;
            if (fdr != null)
            {
                layer = fdr.FeatureLayer;
            }
            else
            {
                layer = fd.FeatureLayer;
            }

            // The renderer is checked again at lookup time, so the branch taken matches the one
            // taken during construction for the same layer.
            if (layer.Renderers[0] is SimpleRenderer)
            {
                return this[layer][0];
            }
            else if (layer.Renderers[0] is UniqueValueRenderer)
            {

                foreach (FeatureType ft in this[layer])
                {
                    UniqueValueFeatureType uvft = (UniqueValueFeatureType)ft;
                    bool match = true;
                    // Returns as soon as the default category is reached, so any unique value
                    // types stored after it are never tested.
                    if (uvft.UniqueValue == null) return ft; //default category

                    //if all fields match, we have a match!
                    foreach (KeyValuePair<int, object> kvp in uvft.UniqueValue)
                    {
                        string columnName = layer.Columns[kvp.Key].ColumnName;
                        if (!kvp.Value.Equals(GetValue(fdReaderOrRow, columnName)))
                        {
                            match = false;
                            break;
                        }
                    }
                    if (match)
                        return uvft;
                }
            }
            else if (layer.Renderers[0] is ClassBreaksRenderer)
            {
                foreach (FeatureType ft in this[layer])
                {
                    ClassBreakFeatureType cbft = ft as ClassBreakFeatureType;
                    if (cbft != null)
                    {
                        string columnName = layer.Columns[cbft.ClassBreaksRenderer.FieldIndex].ColumnName;
                        object value = GetValue(fdReaderOrRow, columnName);
                        // Null and DBNull values never fall in any class. Other values, including
                        // strings, are converted using the current culture's number format.
                        if (value != null && !(value is DBNull))
                        {
                            double doubleValue = Convert.ToDouble(value, CultureInfo.CurrentCulture.NumberFormat);
                            // Both ends are inclusive, so a value on a shared break, such as 10 in
                            // the example above, matches the lower class first.
                            if (doubleValue >= cbft.MinValue && doubleValue <= cbft.MaxValue)
                            {
                                return cbft;
                            }
                        }
                    }
                }
            }

            // No match gives a new placeholder with index -1 instead of null. It is not stored in
            // the dictionary, so Dispose never reaches it.
            return new FeatureType("Invalid FeatureType in Brackets", null, -1, layer);
        }

        void Dispose(bool disposing)
        {
            if (this.m_disposed)
                return;
            try
            {
                // Disposes each feature type, then clears each collection and the dictionary
                // itself, so the instance is empty afterwards.
                if (disposing)
                {
                    foreach (Collection<FeatureType> collection in this.Values)
                    {
                        foreach (FeatureType ft in collection)
                        {
                            ft.Dispose();
                        }
                        collection.Clear();
                    }
                    this.Clear();
                }
            }
            finally
            {
                this.m_disposed = true;
            }
        }

        #region IDisposable Members

        /// <summary>
        /// Runs the disposing path once; later calls do nothing because of the disposed flag.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
