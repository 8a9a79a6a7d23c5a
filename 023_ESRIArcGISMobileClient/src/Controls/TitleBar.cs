using System;
using System.Drawing;
using System.Windows.Forms;
using System.Security.Permissions;

namespace ESRI.ArcGIS.Mobile.Client.Controls
{
    /// <summary>
    /// Represents a title bar control.
    /// </summary>
    [Microsoft.CompactFramework.Design.DesktopCompatible(true)]
	public sealed class TitleBar : ExtendedControl 
	{
		/// <summary>
		/// Initializes a new instance of the TitleBar class
		/// </summary>
		public TitleBar() { }

        /// <summary>
        /// 
        /// </summary>
        [System.ComponentModel.Localizable(true)]
		public override string Text { set { } }

        /// <summary>
        /// 
        /// </summary>
        [System.ComponentModel.Localizable(true)]
		public override Font Font { set { } }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnResize(EventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnTextChanged(EventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnPaint(PaintEventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnPaintBackground(PaintEventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnMouseDown(MouseEventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnMouseUp(MouseEventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="disposing"></param>
		protected override void Dispose(bool disposing) { }
	}
}
