/*
 * Code-behind that asks the catalog list view model to reload each time the page loads.
 */
using System.Windows;
using System.Windows.Controls;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// Interaction logic for CatalogListPage.xaml
    /// </summary>
    public partial class CatalogListPage : Page
    {
        public CatalogListPage()
        {
            this.InitializeComponent();
        }

        private void OnPageLoaded(object sender, RoutedEventArgs e)
        {
            // The two-type Send overload delivers this notification only to recipients of type
            // CatalogListViewModel.
            Messenger.Default.Send<NotificationMessage, CatalogListViewModel>(new NotificationMessage(Notifications.Reload));
        }
    }
}
