/*
 * Code-behind for a WPF user control. IsSelected and ButtonText are dependency properties, so they
 * can be bound and styled, while PropertyGraphic reads and writes the Source of the PropertyImage
 * element directly.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for PartTypePropertyControl.xaml
    /// </summary>
    public partial class PartTypePropertyControl : UserControl
    {
        /// <summary>
        /// Registered without metadata, so the defaults are the type defaults: false for IsSelected
        /// and null for ButtonText.
        /// </summary>
        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(PartTypePropertyControl));
        public static DependencyProperty ButtonTextProperty = DependencyProperty.Register("ButtonText", typeof(string), typeof(PartTypePropertyControl));

        public PartTypePropertyControl()
        {
            InitializeComponent();
        }

        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        /// <summary>
        /// A plain CLR property, so it cannot be a binding target. It works only after
        /// InitializeComponent has created PropertyImage.
        /// </summary>
        public ImageSource PropertyGraphic
        {
            get { return PropertyImage.Source; }
            set { PropertyImage.Source = value; }
        }

        public string ButtonText
        {
            get { return ((string)GetValue(ButtonTextProperty)); }
            set { SetValue(ButtonTextProperty, value); }
        }
    }
}
