/*
 * Code-behind for the layer filter editor lightbox; it loads the XAML layout and gives lightbox
 * hosts read access to its DataContext through ILightboxView.
 */
using System.Windows.Controls;
using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class LayerFilterEditorLightbox : ILightboxView
    {
        #region Public Constructors

        public LayerFilterEditorLightbox()
        {
            InitializeComponent();
        }

        #endregion Public Constructors

        #region Public Properties

        object ILightboxView.DataContext
        {
            get { return DataContext; }
        }

        #endregion Public Properties
    }
}
