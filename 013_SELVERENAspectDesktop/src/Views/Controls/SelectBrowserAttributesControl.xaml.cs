/*
 * Code-behind for the browser attribute selection control; the constructor only loads the XAML
 * layout.
 */
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    public partial class SelectBrowserAttributesControl
    {
        #region Public Constructors

        public SelectBrowserAttributesControl()
        {
            InitializeComponent();
        }

        #endregion Public Constructors
    }
}
