/*
 * Base for navigable page view models. It holds a flag for showing a menu button and a list of
 * page commands that derived pages fill through AddPageCommand. It also builds, on demand, a
 * command that asks for the main menu by sending a message on the default messenger. Each derived
 * page decides through CanNavigateAway whether that command is enabled.
 */
using System.Windows.Input;

using SELVEREN.Aspect.Desktop.Messages;

using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using System.Collections.ObjectModel;

namespace SELVEREN.Aspect.Desktop.ViewModels
{

    public abstract class PageViewModel : ViewModelBase
    {
        private ICommand _navigateToMainMenuCommand;

        private readonly ObservableCollection<PageCommand> _pageCommands = new ObservableCollection<PageCommand>();

        protected PageViewModel(bool showMenuButton)
        {
            ShowMenuButton = showMenuButton;
        }

        public bool ShowMenuButton { get; private set; }

        public ICommand NavigateToMainMenuCommand
        {
            // Built on first read and then cached, so every binding shares one instance;
            // CanNavigateAway is polled as its can-execute check.
            get { return _navigateToMainMenuCommand ?? (_navigateToMainMenuCommand = new RelayCommand(NavigateToMainMenu, CanNavigateAway)); }
        }
        
        public ObservableCollection<PageCommand> PageCommands
        {
            get { return _pageCommands; }
        }

        protected void AddPageCommand(PageCommand pageCommand)
        {
            _pageCommands.Add(pageCommand);
        }

        private static void NavigateToMainMenu()
        {
            // The token must match the one the navigation listener registered with, or the
            // messenger does not deliver the request.
            Messenger.Default.Send(NavigationRequest.MainMenu, "NavigateRequest");
        }

        public abstract bool CanNavigateAway();
    }
}
