/*
 * Page hosting the project list; each time it loads, it asks the list's view model to reload its
 * data.
 */
using System.Windows;
using System.Windows.Controls;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class ProjectListPage : Page
    {
        public ProjectListPage()
        {
            InitializeComponent();
        }

        private void OnPageLoaded(object sender, RoutedEventArgs e)
        {
            // The second type argument restricts delivery to recipients of type
            // ProjectListViewModel, so other NotificationMessage listeners do not receive this
            // Reload.
            Messenger.Default.Send<NotificationMessage, ProjectListViewModel>(new NotificationMessage(Notifications.Reload));
        }
    }
}
