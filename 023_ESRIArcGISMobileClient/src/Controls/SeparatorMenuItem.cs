using System.Windows.Forms;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.Client.Controls
{
    /// <summary>
    /// Used for separating items in the menu
    /// </summary>
	[Microsoft.CompactFramework.Design.DesktopCompatible(true)]
	public sealed class SeparatorMenuItem : MenuItem
	{
        /// <summary>
        /// 
        /// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)] 
		public string Text { set { } }
    }
}
