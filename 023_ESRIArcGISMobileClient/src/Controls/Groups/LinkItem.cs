/*
 * Declares an Item subclass with write-only Text, an overridden SelectedBackColor and overrides of
 * the width-change and drawing hooks.
 */
using System.Drawing;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
	public class LinkItem : Item
	{
		public LinkItem()
		{
		}

		public LinkItem(string text)
		{
		}

        public string Text
        {
            set
            {
            }
        }

        public override Color SelectedBackColor
        {
            get
            {
                // new Color() equals Color.Empty: all four ARGB components are 0 and IsEmpty is
                // true.
                return new Color();
            }
        }

        protected override void OnViewWidthChanged()
        {

        }

        public override void DrawItem(Graphics g, Rectangle bounds)
        {
        }
	}
}
