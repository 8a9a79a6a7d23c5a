/*
 * Declares a label control on ExtendedControl. It has write-only settings for alignment, highlight
 * font and color, fixed height and back color, and it overrides the click, focus, text, font,
 * resize, paint and dispose hooks. The override bodies hold no statements, so a call to any of
 * them returns without reaching the base implementation.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.CompactFramework.Design;

namespace ESRI.ArcGIS.Mobile.Client.Controls	
{
	[DesktopCompatible(true)]
	public class ExtendedLabel : ExtendedControl
	{
		public ExtendedLabel()
		{
        }

        /// <summary>
        /// Only a setter is declared, so callers cannot read the alignment back from the label.
        /// </summary>
        public StringAlignment HorizontalStringAlignment
        {
            set
            {
            }
        }

        public Font HighlightFont
        {
            set
            {
            }
        }

        public bool FixedHeight
        {
            set
            {
            }
        }

        public Color HighlightColor
        {
            set
            {
            }
        }

        /// <summary>
        /// Only the set accessor is overridden, so reading BackColor still goes through the
        /// inherited getter.
        /// </summary>
        public override Color BackColor
        {
            set
            {
            }
        }

        protected override void OnClick(EventArgs e)
        {
        }

        protected override void OnFontChanged(EventArgs e)
        {

        }

        protected override void OnTextChanged(EventArgs e)
        {
        }

        protected override void OnResize(EventArgs e)
        {
        }

        protected override void OnPaint(PaintEventArgs e)
        {
        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
        }

        protected override void OnGotFocus(EventArgs e)
        {
        }

		protected override void OnLostFocus(EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
		}
	}
}
