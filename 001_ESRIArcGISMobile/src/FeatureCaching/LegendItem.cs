using System.Drawing;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
	/// <summary>
	/// A LegendItem represents an element of the legend.
	/// </summary>
	public class LegendItem
	{
        /// <summary>
        /// Stores the symbol and its preview bitmap as given; neither argument is checked for null.
        /// </summary>
        public LegendItem(Symbol symbol, Bitmap swatch)
        {
            Symbol = symbol;
            Swatch = swatch;
        }
        /// <summary>
        /// Gets the Symbol of this item.
        /// </summary>
        public Symbol Symbol { get; private set; }
        /// <summary>
        /// Gets the Swatch of this item.
        /// </summary>
        public Bitmap Swatch { get; private set; }
    }
}
