using System;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Client.Controls
{
    /// <summary>
    /// 
    /// </summary>
    public class ChiseledButton : ExtendedControl
    {
        /// <summary>
        /// 
        /// </summary>
		public ChiseledButton()  { }
        
        /// <summary>
        /// 
        /// </summary>
		public bool FixedHeight { set { } }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnClick(EventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnKeyDown(KeyEventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnKeyUp(KeyEventArgs e) { }
       
        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnEnabledChanged(EventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnFontChanged(EventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnTextChanged(EventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnResize(EventArgs e) { }
      
        /// <summary>
        /// 
        /// </summary>
        /// <param name="pe"></param>
		protected override void OnPaint(PaintEventArgs pe) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="pe"></param>
		protected override void OnPaintBackground(PaintEventArgs pe) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnGotFocus(EventArgs e) { }
        
        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
		protected override void OnLostFocus(EventArgs e) { }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="disposing"></param>
		protected override void Dispose(bool disposing) { }
    }
}
