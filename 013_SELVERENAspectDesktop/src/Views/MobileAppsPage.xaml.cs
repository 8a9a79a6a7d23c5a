/*
 * Code-behind for the mobile apps page: when OnPageLoaded runs, it sends a reload notification
 * through the default messenger so the page's view model refreshes its data.
 */
using System.Windows;
using System.Windows.Controls;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// Interaction logic for MobileAppsPage.xaml
    /// </summary>
    public partial class MobileAppsPage : Page
    {
        public MobileAppsPage()
        {
            InitializeComponent();
        }

        private void OnPageLoaded(object sender, RoutedEventArgs e)
        {
            // The second type argument delivers the message only to registered MobileAppsViewModel
            // recipients, so other listeners for Notifications.Reload are not triggered.
            Messenger.Default.Send<NotificationMessage, MobileAppsViewModel>(
                new NotificationMessage(
                    Notifications.Reload));
        }
    }
}
