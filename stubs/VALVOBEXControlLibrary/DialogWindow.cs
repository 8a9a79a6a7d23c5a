// Stand-in for VALVOBEXControlLibrary.Framework.DialogWindow: a plain modal dialog window
// (centred on its owner, not resizable, no taskbar entry).
using System.Windows;

namespace VALVOBEXControlLibrary.Framework
{
    public class DialogWindow : Window
    {
        public DialogWindow()
        {
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            ResizeMode = ResizeMode.NoResize;
            ShowInTaskbar = false;
        }
    }
}
