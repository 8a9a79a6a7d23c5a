/*
 * A user control shown as a lightbox; it satisfies ILightboxView by exposing its own WPF
 * DataContext through an explicit interface member.
 */
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class FreeVersionOnlyLightbox : UserControl, ILightboxView
    {
        public FreeVersionOnlyLightbox()
        {
            InitializeComponent();
        }

        #region ILightboxView Members

        object ILightboxView.DataContext
        {
            get
            {
                return DataContext;
            }
        }

        #endregion
    }
}
