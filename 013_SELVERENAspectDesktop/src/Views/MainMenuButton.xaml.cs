/*
 * Button whose Text and ImageSource are dependency properties, so the XAML template and callers
 * can bind them.
 */
using System.Windows;
using System.Windows.Controls;

using DevExpress.Xpf.Bars;

using SELVEREN.Aspect.Desktop.Converters;

namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class MainMenuButton : Button
    {
        /// <summary>
        /// Registered with a null default, so the button shows no text or image until one is set or
        /// bound.
        /// </summary>
        public static DependencyProperty TextProperty =
         DependencyProperty.Register("Text", typeof(string), typeof(MainMenuButton), new PropertyMetadata(null));

        public static DependencyProperty ImageSourceProperty =
         DependencyProperty.Register("ImageSource", typeof(System.Windows.Media.ImageSource), typeof(MainMenuButton), new PropertyMetadata(null));

        public MainMenuButton()
        {
            InitializeComponent();
        }

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        /// <summary>
        /// Bindings and styles set the dependency property directly and skip this wrapper, so logic
        /// added to the setter would not run for them.
        /// </summary>
        public System.Windows.Media.ImageSource ImageSource
        {
            get { return (System.Windows.Media.ImageSource)GetValue(ImageSourceProperty); }
            set { SetValue(ImageSourceProperty, value); }
        }
    }
}
