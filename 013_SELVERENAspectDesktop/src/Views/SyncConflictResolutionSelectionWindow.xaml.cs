/*
 * Records which side of a sync conflict the user accepts. AcceptedChange starts as None, and each
 * accept button sets Desktop or Mobile and then closes the window. Closing the window any other
 * way leaves None, so reading the property after close tells a choice apart from a dismissal.
 */
using System.Windows;
using System.Windows.Controls;
using SELVEREN.Aspect.Synchronization.ConflictResolution;

namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// Interaction logic for SyncConflictResolutionSelectionWindow.xaml
    /// </summary>
    public partial class SyncConflictResolutionSelectionWindow : Window
    {
        private bool _allowClose;

        public SyncConflictResolutionSelectionWindow()
        {
            InitializeComponent();
            AcceptedChange = AcceptedChange.None;
        }

        /// <summary>
        /// The setter is private, so only the constructor and the two button handlers change this
        /// value.
        /// </summary>
        public AcceptedChange AcceptedChange { get; private set; }

        private void OnAcceptDesktopChangeButtonClick(object sender, RoutedEventArgs e)
        {
            AcceptedChange = AcceptedChange.Desktop;
            Close();
        }

        private void OnAcceptMobileChangeButtonClick(object sender, RoutedEventArgs e)
        {
            AcceptedChange = AcceptedChange.Mobile;
            Close();
        }

        private void OnWindowClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
        }
    }
}
