/*
 * Declares an Item carrying text, a multiline flag, a TextItemStyle, an icon bitmap and a
 * transparent color, each settable only, and it overrides the width-change and drawing hooks.
 */
using System.Drawing;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    public class TextItem : Item
    {
        public TextItem()
        {
        }

        public TextItem(string text)
        {
        }

        public string Text
        {
            set
            {
            }
        }

        public bool Multiline
        {
            set
            {
            }
        }

        public TextItemStyle Style
        {
            set
            {
            }
        }

        public Bitmap Icon
        {
            set
            {
            }
        }

        public Color TransparentColor
        {
            set
            {
            }
        }

		protected override void OnViewWidthChanged()
		{

		}

        /// <summary>
        /// Overrides the Item drawing entry point, which receives the Graphics to draw with and the
        /// bounds Rectangle to draw into.
        /// </summary>
        public override void DrawItem(Graphics g, Rectangle bounds)
        {
        }
    }
}
