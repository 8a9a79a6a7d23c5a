/*
 * Code-behind for a ribbon clipboard group; the constructor only loads the XAML layout.
 */
using System.Windows.Controls;
using Microsoft.Windows.Controls.Ribbon;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    public partial class ClipboardGroup
    {
        #region Public Constructors

        public ClipboardGroup()
        {
            InitializeComponent();
        }

        #endregion Public Constructors
    }
}
