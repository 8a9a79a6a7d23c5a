using System.Drawing;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    /// <summary>
    /// Represents a picture item. Use this item to add pictures to pages. Typically, this item is used with
    /// a TextItem.
    /// </summary>
    public class PictureItem : Item
    {
        /// <summary>
        /// Creates a new instance of type PictureItem 
        /// </summary>
        public PictureItem() { }

        /// <summary>
        /// Initializes a new instance of the PictureItem class
        /// </summary>
        /// <param name="bitmap">The picture this item displays</param>
        public PictureItem(Bitmap bitmap) { }

        /// <summary>
        /// Gets or sets the item's picture as a bitmap.
        /// </summary>
        public Bitmap Bitmap { set { } }

        /// <summary>
        /// Called after new a ViewWidth have been set
        /// </summary>
        protected override void OnViewWidthChanged() { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="graphics"></param>
        /// <param name="bounds"></param>
        public override void DrawItem(Graphics graphics, Rectangle bounds) { }
    }
}
