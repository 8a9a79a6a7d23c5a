using System.Drawing;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile {
	#region LegendSwatch
	/// <summary>
	/// Represents a legend swatch, an image and its corresponding label.
	/// </summary>
	public class LegendSwatch { 
		private string m_label;
		private Bitmap m_image;

		/// <summary>
		/// Initializes a new instance of the LegengSwatch class.
		/// </summary>
		/// <param name="label">Label corresponding to the legend swatch.</param>
		/// <param name="image">Image representing the legend swatch.</param>
		public LegendSwatch(string label, Bitmap image) {
            // The bitmap reference is stored as given, so the swatch and the caller share one
            // image object.
            this.Label = label;
			this.Image = image;
        }

		/// <summary>
		/// Gets the legend swatch label.
		/// </summary>
        public string Label {
            get { return this.m_label; }
			// The private setters make label and image fixed once constructed.
			private set { this.m_label = value; }
        }

		/// <summary>
		/// Gets an image describing a set of adjacent attributes.
		/// </summary>
		public Bitmap Image {
            get { return this.m_image; }
			private set { this.m_image = value; }
        }
	}
	#endregion
}
