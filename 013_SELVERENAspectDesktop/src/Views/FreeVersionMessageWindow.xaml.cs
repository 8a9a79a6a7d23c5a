/*
 * Themed window that shows a message, defaulting to FreeVersionMessageViewModel.DefaultMessage. It
 * closes itself when its data context, if that is an ILightbox, requests hiding.
 */
using System.Windows;
using DevExpress.Xpf.Core;
using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class FreeVersionMessageWindow
    {
        private ILightbox _lightboxVm;

        public FreeVersionMessageWindow()
        {
            var theme = new Theme("Aspect", "DevExpress.Xpf.Themes.Aspect.v12.2");
            theme.AssemblyName = "DevExpress.Xpf.Themes.Aspect.v12.2";
            ThemeManager.SetTheme(this, theme);

            // Subscribed before InitializeComponent, so a DataContext assigned while the XAML
            // loads is also caught.
            DataContextChanged += OnDataContextChanged;
            
            InitializeComponent();
        }

        public static DependencyProperty MessageProperty = DependencyProperty.Register("Message", typeof(string), typeof(FreeVersionMessageWindow), new PropertyMetadata(FreeVersionMessageViewModel.DefaultMessage));

        public string Message
        {
            get { return (string)GetValue(MessageProperty); }
            set { SetValue(MessageProperty, value); }
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Unregister hide requests from old message view models
            if (_lightboxVm != null)
                _lightboxVm.HideRequested -= OnHideRequested;

            // A DataContext that is not an ILightbox leaves the field null, so no hide request is
            // handled.
            _lightboxVm = DataContext as ILightbox;

            // Register for hide requests from new message view models
            if (_lightboxVm != null)
                _lightboxVm.HideRequested += OnHideRequested;
        }

        /// <summary>
        /// Only closes the window; the event arguments are not read.
        /// </summary>
        private void OnHideRequested(object sender, LightboxHideEventArgs e)
        {
            Close();
        }
    }
}
