/*
 * Dialog that asks where to delete a project: on mobile, on desktop, or in both places. Each
 * location button records DeletionChoice and closes with DialogResult true. Cancel closes without
 * setting either.
 */
using System.Windows;
using System.Windows.Controls;

using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class ProjectDeletionConfirmation : Window
    {
        public ProjectDeletionConfirmation(SynchableItemStorageLocation storageLocation)
        {
            InitializeComponent();
            DataContext = storageLocation;
        }

        /// <summary>
        /// Read this only after ShowDialog returned true; after Cancel it keeps the enum's default
        /// value.
        /// </summary>
        public SynchableItemStorageLocation DeletionChoice { get; private set; }

        private void buttonMobile_Click(object sender, RoutedEventArgs e)
        {
            DeletionChoice = SynchableItemStorageLocation.Mobile;
            CloseForOk();
        }

        private void buttonDesktop_Click(object sender, RoutedEventArgs e)
        {
            DeletionChoice = SynchableItemStorageLocation.Desktop;
            CloseForOk();
        }

        private void buttonBoth_Click(object sender, RoutedEventArgs e)
        {
            DeletionChoice = SynchableItemStorageLocation.Both;
            CloseForOk();
        }

        private void buttonCancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void CloseForOk()
        {
            // Setting DialogResult throws InvalidOperationException unless the window was opened
            // with ShowDialog.
            DialogResult = true;
            Close();
        }
    }
}
