using System.Windows.Controls;
using System.Windows.Media.Effects;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for SchedulePropertiesLightBox.xaml
    /// </summary>
    public partial class SchedulePropertiesLightBox : UserControl, ILightboxView
    {
        public SchedulePropertiesLightBox()
        {
            InitializeComponent();

            //set the logo effect to null until the user hovers over it
            Logo.Effect = null;
        }

        //if the user hovers over the logo add the dropshadow effect to it
        private void OnMouseOverLogo(object sender, System.Windows.Input.MouseEventArgs e)
        {
            Logo.Effect = shadowEffect;
        }

        //if the user leaves the logo remove the dropshadow effect from it
        private void OnMouseLeaveLogo(object sender, System.Windows.Input.MouseEventArgs e)
        {
            Logo.Effect = null;
        }

        /// <summary>
        /// Puts the caret in the schedule title box when the lightbox opens.
        /// </summary>
        public void SetFocus()
        {
            TextBox_ScheduleTitle.Focus();
        }
    }
}
