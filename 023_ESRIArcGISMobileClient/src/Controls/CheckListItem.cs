using System.Drawing;

namespace ESRI.ArcGIS.Mobile.Client.Controls		
{
    /// <summary>
    /// A list item that appears with a check box for selection.
    /// </summary>
    public sealed class CheckListItem : ExtendedListViewItem
    {
        /// <summary>
        /// Initializes an instance of CheckListItem
        /// </summary>
        public CheckListItem()
        {
        }

        /// <summary>
        /// Initializes an instance of CheckListItem
        /// </summary>
        /// <param name="text">
        /// The text for this item.
        /// </param>
		public CheckListItem(string text)
        {
        }

        /// <summary>
        /// Initializes an instance of CheckListItem
        /// </summary>
        /// <param name="text">
        /// The text for this item.
        /// </param>
        /// <param name="isChecked">
        /// True if the item is to be checked; otherwise false;
        /// </param>
		public CheckListItem(string text, bool isChecked)
        {
        }

        /// <summary>
        /// Gets or sets whether this item is checked.
        /// </summary>
		public bool Checked
        {
            // Write-only. Check state is not stored.
            set
            {
            }
        }
        
        /// <summary>
        /// Gets or sets the normal image for this item, which appears to the left of the checkbox.
        /// </summary>
        public override Bitmap Image
        {
            // Both image setters drop the bitmap.
            set
            {
            }
        }

        /// <summary>
        /// Gets or sets the highlighted image for this item, which appears to the left of the checkbox when the item is selected.
        /// </summary>
        public override Bitmap HighlightImage
        {
            set
            {
            }
        }
    }
}
