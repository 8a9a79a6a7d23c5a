/*
 * Code-behind for a lightbox control whose constructor only builds its XAML-defined content.
 */
#region

using System.Windows.Controls;

#endregion

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    ///   Interaction logic for BasemapDownloadLightBox.xaml
    /// </summary>
    public partial class BasemapDownloadLightBox
    {
        public BasemapDownloadLightBox()
        {
            InitializeComponent();
        }
    }
}
