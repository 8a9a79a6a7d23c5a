// Stand-in for GalaSoft.MvvmLight.Command.ICommand of the Compact Framework port of MvvmLight
// (that port has its own ICommand, as the Compact Framework has no System.Windows.Input).
using System;

namespace GalaSoft.MvvmLight.Command
{
    public interface ICommand
    {
        event EventHandler CanExecuteChanged;

        bool CanExecute(object parameter);

        void Execute(object parameter);
    }
}
