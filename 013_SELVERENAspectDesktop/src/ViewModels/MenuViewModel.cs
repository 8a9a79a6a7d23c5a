/*
 * Supplies the commands behind the application menu. Each navigation command broadcasts a
 * NavigationRequest value on the default MVVM Light messenger under the token "NavigateRequest",
 * leaving the actual page change to whichever recipient registered for that token. The help
 * command opens the desktop manual directly. Each command is created on first read of its property
 * and cached in a backing field, so repeated bindings get the same instance.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Desktop.Messages;
using GalaSoft.MvvmLight.Messaging;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class MenuViewModel : ViewModelBase
    {
        #region

        /// <summary>
        /// Backing fields for the lazily created commands; each stays null until its property is
        /// first read.
        /// </summary>
        private ICommand _navigateToAboutCommand;
        private ICommand _navigateToCatalogListCommand;
        private ICommand _navigateToMobileAppsCommand;
        private ICommand _navigateToPreferencesCommand;
        private ICommand _navigateToProjectListCommand;
        private ICommand _navigateUpdatesCommand;
        private ICommand _showHelpCommand;

        #endregion

        #region Commands

        public ICommand NavigateToAboutCommand
        {
            // The token must match the one the navigation handler registers with; a message sent
            // under another token, or none, is not delivered to it.
            get { return _navigateToAboutCommand ?? (_navigateToAboutCommand = new RelayCommand(() => Messenger.Default.Send(NavigationRequest.About, "NavigateRequest"))); }
        }

        public ICommand NavigateToCatalogListCommand
        {
            get
            {
                return _navigateToCatalogListCommand ??
                       (_navigateToCatalogListCommand =
                        new RelayCommand(() => Messenger.Default.Send(NavigationRequest.CatalogList, "NavigateRequest")));
            }
        }

        public ICommand NavigateToMobileAppsCommand
        {
            get
            {
                return _navigateToMobileAppsCommand ??
                       (_navigateToMobileAppsCommand =
                        new RelayCommand(() => Messenger.Default.Send(NavigationRequest.MobileApps, "NavigateRequest")));
            }
        }

        public ICommand NavigateToPreferencesCommand
        {
            get
            {
                return _navigateToPreferencesCommand ??
                       (_navigateToPreferencesCommand =
                        new RelayCommand(() => Messenger.Default.Send(NavigationRequest.Preferences, "NavigateRequest")));
            }
        }

        public ICommand NavigateToProjectListCommand
        {
            get
            {
                return _navigateToProjectListCommand ??
                       (_navigateToProjectListCommand =
                        new RelayCommand(() => Messenger.Default.Send(NavigationRequest.ProjectList, "NavigateRequest")));
            }
        }

        public ICommand NavigateToUpdatesCommand
        {
            get { return _navigateUpdatesCommand ?? (_navigateUpdatesCommand = new RelayCommand(() => Messenger.Default.Send(NavigationRequest.Updates, "NavigateRequest"))); }
        }

        public ICommand ShowHelpCommand
        {
            // Unlike the navigation commands, help is handled here rather than by message.
            get { return _showHelpCommand ?? (_showHelpCommand = new RelayCommand(ShowHelp)); }
        }

        private void ShowHelp()
        {
            try
            {
                // Process.Start opens the manual path with its associated program, so a missing
                // PDF reader or file surfaces as an exception.
                Process.Start(Locations.DesktopManual);
            }
            catch (Exception error)
            {
                // Failures are reported in a warning dialog titled with the product name instead
                // of propagating out of the command.
                MessageBox.Show(error.Message + "\nCheck to make sure you have a PDF reader installed.",
                                Properties.Resources.ProductName, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        #endregion
    }
}
