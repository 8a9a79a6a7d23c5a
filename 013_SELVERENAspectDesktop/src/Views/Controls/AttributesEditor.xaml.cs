/*
 * Code-behind for a WPF user control that loads its XAML content in the constructor and exposes
 * its DataContext through ILightboxView.
 */
namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for AttributesEditor.xaml
    /// </summary>
    public partial class AttributesEditor : UserControl, ILightboxView
    {
        #region Constructors (1) 

        public AttributesEditor()
        {
            InitializeComponent();
        }

        #endregion Constructors 

        #region Interface Properties

        /// <summary>
        /// Returns the control's own DataContext, so lightbox code sees whatever view model is
        /// bound to this control.
        /// </summary>
        object ILightboxView.DataContext { get { return DataContext; } }

        #endregion Interface Properties
    }
}
