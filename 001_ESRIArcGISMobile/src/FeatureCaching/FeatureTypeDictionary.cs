using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
  /// <summary>
  /// A dictionary mapping <see cref="FeatureSource"/>s to <see cref="FeatureType"/>s.
  /// </summary>
  [Serializable]
  public class FeatureTypeDictionary : Dictionary<FeatureSource, Collection<FeatureType>>, IDisposable
  {
    private bool _disposed;

    /// <summary>
    /// Constructs a new instance of the <see cref="FeatureTypeDictionary"/> class.
    /// </summary>
    /// <param name="featureSources">The feature sources for which a mapping will be created.</param>
    /// <param name="swatchSize">The size in which the legend symbol (swatch) will be displayed.</param>
    public FeatureTypeDictionary(IEnumerable<FeatureSource> featureSources, Int32 swatchSize)
    {
      // Legend swatches are square, swatchSize pixels on each side.
      Size swatchSizeToUse = new Size(swatchSize, swatchSize);

      // loop over all feature sources and create the feature types
      foreach (FeatureSource fs in featureSources)
      {
        // get a list of legend items
        IList<LegendItem> legendItems = fs.GetLegendItems(Color.White, swatchSizeToUse, false);

        // Offsets count up from 0 within each feature source, in the order the types are added.
        Collection<FeatureType> fts = new Collection<FeatureType>();

        // if we have a simple renderer...
        if (fs.Schema.Renderer is SimpleRenderer)
        {
          // ...simply create a new feature type with a zero offset
          FeatureType type = new FeatureType(fs.Name, legendItems[0].Swatch, 0, fs);
          // A simple renderer gets exactly one type, taken from the first legend item.
          fts.Add(type);
        }
        // if we have a class breaks renderer, create class breaks feature types
        else if (fs.Schema.Renderer is ClassBreaksRenderer)
        {
          // set the initial offset value of the FeatureType
          int offset = 0;

          ClassBreaksRenderer cbr = (ClassBreaksRenderer)fs.Schema.Renderer;

          // Here the offset is both the legend item index and the break index. Item 0 spans
          // MinBreak to Breaks[0], and item n spans Breaks[n-1] to Breaks[n]. With MinBreak 0 and
          // Breaks {10, 20} the ranges are [0,10] and [10,20]. Breaks must have at least as many
          // entries as there are legend items.
          foreach (LegendItem li in legendItems)
          {
            // get the lower break
            double minimumBreak = cbr.MinBreak;

            if (offset > 0)
            {
              minimumBreak = cbr.Breaks[offset - 1];
            }

            // get the upper break
            double maximumBreak = cbr.Breaks[offset];

            fts.Add(new ClassBreakFeatureType(li.Symbol.Label, li.Swatch, offset, fs, minimumBreak, maximumBreak));

            offset += 1;
          }
        }
        // if we have a unique value renderer, create unique value feature types
        else if (fs.Schema.Renderer is UniqueValueRenderer)
        {
          UniqueValueRenderer uvr = (UniqueValueRenderer)fs.Schema.Renderer;

          // uniqueValuesPerSymbol is a list of a group of UniqueValues per symbol
          IList<IList<UniqueValue>> uniqueValuesPerSymbol = uvr.UniqueValuesPerSymbol;
          int offset = 0;

          // loop over each legend item per unqiue value symbol
          for (int i = 0; i < legendItems.Count; i++)
          {
            LegendItem li = legendItems[i];

            // Groups line up with legend items by position, so there must be at least as many
            // groups as legend items.
            IList<UniqueValue> uniqueValues = uniqueValuesPerSymbol[i];

            // if we have no values, create a unique value feature type with no value
            if (uniqueValues.Count == 0)
            {
              // An empty group gives a type whose UniqueValue is null. The lookup below treats
              // that as a match for any feature.
              fts.Add(new UniqueValueFeatureType(li.Symbol.Label, li.Swatch, offset, fs, null));

              // increment the offset
              offset += 1;
            }
            // if we have just one value, create a unique type for it
            else if (uniqueValues.Count == 1)
            {
              fts.Add(new UniqueValueFeatureType(li.Symbol.Label, li.Swatch, offset, fs, uniqueValues[0]));

              // increment the offset
              offset += 1;
            }
            // if we're here, we must actually have more than one unique value, so create feature types for each
            else
            {
              // Each value in a multi-value group becomes its own type, labelled by ToString and
              // sharing the symbol's swatch. After such a group, the offset no longer equals the
              // legend index. For group sizes 1, 3, 1 the offsets are 0; 1, 2, 3; 4.
              foreach (UniqueValue uv in uniqueValues)
              {
                fts.Add(new UniqueValueFeatureType(uv.ToString(), li.Swatch, offset, fs, uv));

                // increment the offset
                offset += 1;
              }
            }
          }
        }

        // Dictionary.Add throws ArgumentException if the same feature source appears twice.
        Add(fs, fts);
      }
    }

    /// <summary>
    /// Returns the <see cref="FeatureType"/> from the dictionary.
    /// </summary>
    /// <param name="fdr">The FeatureDataRow to compare against.</param>
    /// <returns>The requested <see cref="FeatureType"/>.</returns>
    public FeatureType GetFeatureType(FeatureDataRow fdr)
    {
      return PrivateGetFeatureType(fdr);
    }

    /// <summary>
    /// Returns the <see cref="FeatureType"/> from the dictionary.
    /// </summary>
    /// <param name="fdr">The FeatureDataReader to compare against.</param>
    /// <returns>The requested <see cref="FeatureType"/>.</returns>
    /// <exception cref="ArgumentException">Thrown if the reader is closed.</exception>
    public FeatureType GetFeatureType(FeatureDataReader fdr)
    {
      if (fdr == null)
        throw new ArgumentNullException("fdr");
      // A closed reader is rejected before any column is read.
      if (fdr.IsClosed)
        throw new ArgumentException();
      return PrivateGetFeatureType(fdr);
    }

    /// <summary>
    /// Accepts either a reader or a row so both public lookups can share one matching routine.
    /// </summary>
    private static object GetValue(object fdReaderOrRow, string columnName)
    {
      FeatureDataReader feature = fdReaderOrRow as FeatureDataReader;
      FeatureDataRow row = fdReaderOrRow as FeatureDataRow;
      if (feature == null && row == null)
        throw new ArgumentException("You must pass in either a FeatureDataReader or FeatureDataRow.");

      if (feature != null)
        return feature[columnName];
      return row[columnName];
    }

    /// <summary>
    /// Returns a type with offset -1 and no swatch when nothing matches, so callers get a
    /// placeholder rather than null. Renderers other than the three listed always get the
    /// placeholder.
    /// </summary>
    private FeatureType PrivateGetFeatureType(object featureDataReaderOrFeatureRow)
    {
      FeatureDataReader feature = featureDataReaderOrFeatureRow as FeatureDataReader;
      FeatureDataRow row = featureDataReaderOrFeatureRow as FeatureDataRow;
      if (feature == null && row == null)
        throw new ArgumentException("You must pass in either a FeatureDataReader or FeatureDataRow.");

      FeatureSource fs = null;
      if (feature != null)
        fs = feature.FeatureSource;
      else
        fs = row.FeatureSource;

      // if the feature source renderer is a simple renderer...
      if (fs.Schema.Renderer is SimpleRenderer)
      {
        // ...simply return the first type because there's just one
        return this[fs][0];
      }
      // a unique value renderer may have DefaultSymbol so we need to handle that case
      else if (fs.Schema.Renderer is UniqueValueRenderer)
      {
        // loop over all feature types and find the one we're looking for
        foreach (FeatureType ft in this[fs])
        {
          // Safe only because the constructor adds nothing but UniqueValueFeatureType entries for
          // a unique-value source.
          UniqueValueFeatureType uvft = (UniqueValueFeatureType)ft;

          // A type matches only if every key/value pair equals the feature's column value. Equals
          // is type-sensitive, so a boxed Int32 5 does not equal an Int16 5.
          bool found = true;

          // if the UniqueValue in the feature type is null, this must be a DefaultValue
          if (uvft.UniqueValue == null)
          {
            // Types are tried in insertion order, and a null-value type returns at once, so no
            // type after it is ever tried.
            return ft;
          }

          // loop over all key value pair UniqueValues
          foreach (KeyValuePair<string, object> item in uvft.UniqueValue)
          {
            // compare the value of the item in the record to the one in the feature type
            if (!item.Value.Equals(GetValue(featureDataReaderOrFeatureRow, item.Key)))
            {
              // if we found an item that doesn't match, bail
              found = false;
              break;
            }
          }

          // if we found a match, return it
          if (found)
          {
            return uvft;
          }
        }
      }
      // it's a class breaks renderer
      else if (fs.Schema.Renderer is ClassBreaksRenderer)
      {
        // The first type whose inclusive range holds the value wins. A value on a shared break,
        // such as 10 with [0,10] and [10,20], maps to the lower class.
        foreach (FeatureType ft in this[fs])
        {
          ClassBreakFeatureType cbft = ft as ClassBreakFeatureType;
          if (cbft == null)
            continue;

          object fieldValue = GetValue(featureDataReaderOrFeatureRow, cbft.ClassBreaksRenderer.ColumnName);
          // Null and DBNull match no class, so they fall through to the placeholder type.
          if (fieldValue == null || fieldValue is DBNull)
            continue;

          // Uses the current culture, so a string field such as "1,5" converts differently
          // depending on the locale.
          double fieldAsDouble = Convert.ToDouble(fieldValue, System.Globalization.CultureInfo.CurrentCulture.NumberFormat);

          if (fieldAsDouble < cbft.MinimumValue ||
              fieldAsDouble > cbft.MaximumValue)
             continue;

          return cbft;
        }
      }

      // unable to find the feature type
      return new FeatureType("Invalid FeatureType in Brackets", null, -1, fs);
    }

    /// <summary>
    /// Implementation of IDisposable, which disposes resources allocated.
    /// </summary>
    /// <param name="disposing">True if this is being disposed in the IDisposable.Dispose method.</param>
    private void Dispose(Boolean disposing)
    {
      // A second Dispose call does nothing.
      if (_disposed)
        return;

      try
      {
        // When disposing is false only the flag is set, and the feature types are left untouched.
        if (!disposing)
        {
          return;
        }

        // explicitly dispose of all feature types
        foreach (Collection<FeatureType> featureTypes in Values)
        {
          foreach (FeatureType ft in featureTypes)
          {
            ft.Dispose();
          }

          featureTypes.Clear();
        }

        Clear();
      }
      finally
      {
        // Set even if a FeatureType.Dispose throws, so cleanup is never retried.
        _disposed = true;
      }
    }

    /// <summary>
    /// Implementation of the IDisposable.Dispose method.
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
  }
}
