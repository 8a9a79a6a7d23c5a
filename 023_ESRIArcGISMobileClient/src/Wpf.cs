// The client library's WPF pieces that the project-editor window (030) uses and the repository
// lacks: a command over delegates and the content control that switches the window's page.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// Runs the action; may run when there is no check or the check passes.
    /// </summary>
    public class RelayCommand : ICommand
    {
        private readonly Action<object> m_execute;
        private readonly Predicate<object> m_canExecute;

        public RelayCommand(Action<object> execute)
            : this(execute, null)
        {
        }

        public RelayCommand(Action<object> execute, Predicate<object> canExecute)
        {
            m_execute = execute;
            m_canExecute = canExecute;
        }

        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public bool CanExecute(object parameter)
        {
            return m_canExecute == null || m_canExecute(parameter);
        }

        public void Execute(object parameter)
        {
            m_execute(parameter);
        }
    }
}

namespace ESRI.ArcGIS.Mobile.Client.Controls
{
    public enum TransitionType
    {
        Fade
    }

    /// <summary>
    /// Shows one element at a time; the transition is not animated here.
    /// </summary>
    public class TransitionContentControl : ContentControl
    {
        public void ShowContent(UIElement element, TransitionType transitionType)
        {
            Content = element;
        }
    }
}
