/*
 * Declares a button-like control on ExtendedControl with write-only ShowBorder, FixedHeight and
 * BackColor settings. It overrides the click, key, enabled, font, text, resize, paint, focus and
 * dispose hooks. Their bodies hold no statements, so none of them reaches its base implementation.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Client.Controls
{
	public class RoundedButton : ExtendedControl
	{
		public RoundedButton()
		{
        }

        public bool ShowBorder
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

        /// <summary>
        /// Only the set accessor is overridden, so reading BackColor uses the inherited getter.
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

        protected override void OnKeyDown(KeyEventArgs e)
        {
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
        }

		protected override void OnEnabledChanged(EventArgs e)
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
