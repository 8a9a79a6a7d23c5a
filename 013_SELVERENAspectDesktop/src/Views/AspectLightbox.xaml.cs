/*
 * Lightbox control that exposes three object-typed dependency properties, HeaderText, MainContent
 * and BottomButtons, for its markup to present. The CLR wrappers only forward to GetValue and
 * SetValue, so bindings, styles and code all act on the same stored values.
 */
namespace SELVEREN.Aspect.Desktop.Views
{
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for AspectLightbox.xaml
    /// </summary>
    public partial class AspectLightbox : UserControl
    {
        /// <summary>
        /// Typed as object with a null default, so any content can be assigned; the registered name
        /// must match the wrapper property name for XAML to resolve it.
        /// </summary>
        public static DependencyProperty HeaderTextProperty = DependencyProperty.Register(
            "HeaderText",
            typeof(object),
            typeof(AspectLightbox),
            new PropertyMetadata(null));

        public static DependencyProperty BottomButtonsProperty =
            DependencyProperty.Register("BottomButtons", typeof(object), typeof(AspectLightbox), new PropertyMetadata(null));

        public static DependencyProperty MainContentProperty = DependencyProperty.Register(
            "MainContent",
            typeof(object),
            typeof(AspectLightbox),
            new PropertyMetadata(null));

        public AspectLightbox()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Wrappers must stay limited to GetValue and SetValue: WPF bindings and XAML set the value
        /// directly and skip any extra logic placed here.
        /// </summary>
        public object HeaderText
        {
            get
            {
                return this.GetValue(HeaderTextProperty);
            }

            set
            {
                this.SetValue(HeaderTextProperty, value);
            }
        }

        public object BottomButtons
        {
            get
            {
                return this.GetValue(BottomButtonsProperty);
            }

            set
            {
                this.SetValue(BottomButtonsProperty, value);
            }
        }

        public object MainContent
        {
            get
            {
                return this.GetValue(MainContentProperty);
            }

            set
            {
                this.SetValue(MainContentProperty, value);
            }
        }
    }
}
