// The client library's control bases that the repository lacks, written from the skeleton's
// files: owner-drawn controls, list views and attribute groups.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Client.Controls
{
    public class ExtendedControl : Control
    {
    }

    public class ExtendedListView : ExtendedControl
    {
        protected virtual void OnItemActivated(EventArgs e)
        {
        }
    }

    public class ExtendedListViewItem
    {
        /// <summary>
        /// The base getter returns null and the setter discards its value, so an item keeps an
        /// image only if a subclass overrides both.
        /// </summary>
        public virtual Bitmap Image
        {
            get { return null; }
            set { }
        }

        public virtual Bitmap HighlightImage
        {
            get { return null; }
            set { }
        }
    }

    public enum ExtendedTextBoxMode
    {
    }
}

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    public abstract class Item
    {
        /// <summary>
        /// Returns Color.Empty and ignores assignments unless a subclass overrides it.
        /// </summary>
        public virtual Color SelectedBackColor
        {
            get { return Color.Empty; }
            set { }
        }

        protected virtual void OnViewWidthChanged()
        {
        }

        protected virtual void OnActivated()
        {
        }

        /// <summary>
        /// Each concrete item paints itself into the bounds it is given.
        /// </summary>
        public abstract void DrawItem(Graphics g, Rectangle bounds);
    }

    public class Group
    {
        protected virtual void OnClicked()
        {
        }
    }

    /// <summary>
    /// Adds no members; T is not used here.
    /// </summary>
    public class Group<T> : Group
    {
    }

    public enum TextItemStyle
    {
    }
}
