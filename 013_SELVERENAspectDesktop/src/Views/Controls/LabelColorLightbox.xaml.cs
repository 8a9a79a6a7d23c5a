/*
 * Code-behind for a lightbox that picks a label color. It exposes its DataContext to lightbox
 * hosts and toggles the view model's more-colors state when a part type property control is
 * clicked.
 */
using System.Windows.Controls;
using System.Windows.Input;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    public partial class LabelColorLightbox : ILightboxView
    {
        #region Public Constructors

        public LabelColorLightbox()
        {
            InitializeComponent();
        }

        #endregion Public Constructors

        #region Public Properties

        /// <summary>
        /// The explicit implementation gives ILightboxView callers read-only access to the WPF
        /// DataContext.
        /// </summary>
        object ILightboxView.DataContext
        {
            get { return DataContext; }
        }

        #endregion Public Properties

        #region Private Methods

        private void PartTypePropertyControlMouseUp(object sender, MouseButtonEventArgs e)
        {
            var vm = DataContext as LabelColorViewModel;

            // Nothing happens unless the DataContext is a LabelColorViewModel and the click came
            // from a PartTypePropertyControl. Each qualifying mouse-up flips MoreColorsSelected.
            if (vm != null && sender is PartTypePropertyControl)
            {
                vm.MoreColorsSelected = !vm.MoreColorsSelected;
            }
        }

        #endregion Private Methods
    }
}
