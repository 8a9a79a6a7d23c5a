/*
 * A feature type tied to one unique value of the layer's renderer. New rows get the base
 * initialization, then the unique value's field values keyed by column index.
 */
using System.Drawing;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	public class UniqueValueFeatureType : FeatureType
	{
		UniqueValue m_uniqueValue;

		public UniqueValueFeatureType(
			string name, Bitmap swatch, int ordinal, FeatureLayer featureLayer, UniqueValue uniqueValue)
			: base(name, swatch, ordinal, featureLayer)
		{
			m_uniqueValue = uniqueValue;
		}

		public UniqueValue UniqueValue
		{
			get
			{
				return m_uniqueValue;
			}
		}

		public UniqueValueRenderer UniqueValueRenderer
		{
			get
			{
				// Only renderer 0 is consulted; the result is null if it is not a
				// UniqueValueRenderer.
				return this.FeatureLayer.Renderers[0] as UniqueValueRenderer;
			}
		}

		/// <inheritdoc/>
		public override void InitializeRow(FeatureDataRow fldr)
		{
			base.InitializeRow(fldr);
			if (this.UniqueValue != null)
			{
				// Initialize subtype first so that it is not overwritten when the defaults are initialized.
				foreach (System.Collections.Generic.KeyValuePair<int, object> item in this.UniqueValue)
				{
					int fieldID = item.Key;
					if (fieldID == this.FeatureLayer.SubtypeColumnIndex)
					{
						object fieldValue = item.Value;
						fldr[fieldID] = fieldValue;
						// At most one subtype entry is applied in this pass.
						break;
					}
				}

				// Initialize the rest of the fields in the unique value.
				foreach (System.Collections.Generic.KeyValuePair<int, object> item in this.UniqueValue)
				{
					int fieldID = item.Key;
					// The subtype entry was written in the first pass, so every other field is
					// written after it.
					if (fieldID != this.FeatureLayer.SubtypeColumnIndex)
					{
						object fieldValue = item.Value;
						fldr[fieldID] = fieldValue;
					}
				}
			}
		}
	}
}
