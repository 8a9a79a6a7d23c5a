using System;
using System.Data;
using System.Windows;
using System.Windows.Threading;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.Synchronization.ConflictResolution;
using SELVEREN.Common.Data.SqlCe;
using Microsoft.Synchronization.Data;

namespace SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution
{
    /// <summary>
    /// Subclasses build the conflict message and call PromptForResolution, which shows one modal
    /// dialog per conflict and turns the choice into an ApplyAction.
    /// </summary>
    public abstract class PromptingDbConflictResolutionStrategy<T> : IDbConflictResolutionStrategy<T> where T : SqlCeDatabase
    {
        private readonly object _locker = new object();

        protected PromptingDbConflictResolutionStrategy()
        {
        }

        private string _currentMessage;
        /// <summary>
        /// The window of the latest prompt; a closed window cannot be shown again, so each
        /// conflict gets a new one.
        /// </summary>
        private SyncConflictResolutionSelectionWindow _prompt;

        public abstract ApplyAction? GetConflictResolutionAction(DataTable localChange, T localProject, DataTable remoteChange, T remoteProject, DbConflictType conflictType);

        protected ApplyAction? PromptForResolution(string message)
        {
            // lock so that the user doesn't end up with multiple prompts popping up.
            lock (_locker)
            {
                // The message goes through a field because InvokePrompt takes no arguments. The
                // lock stops another caller from replacing it before the dialog reads it.
                _currentMessage = message;

                Dispatcher dispatcher = Application.Current.Dispatcher;
                // Invoke blocks until the modal dialog closes, so AcceptedChange below already
                // holds the user's choice.
                dispatcher.Invoke(new Action(InvokePrompt));

                if (_prompt.AcceptedChange == AcceptedChange.None)
                {
                    return null;
                }

                // None gives null, meaning no decision. Keeping the handheld's change forces the
                // remote row in, and keeping the desktop's leaves the local side.
                return _prompt.AcceptedChange == AcceptedChange.Mobile ? ApplyAction.RetryWithForceWrite : ApplyAction.Continue;
            }
        }

        private void InvokePrompt()
        {
            Window mainWindow = Application.Current.MainWindow;
            _prompt = new SyncConflictResolutionSelectionWindow
            {
                WindowStartupLocation = WindowStartupLocation.CenterOwner,
                Owner = mainWindow
            };
            _prompt.DataContext = new TextBlockViewModel((_currentMessage));
            _prompt.ShowDialog();
        }
    }
}
