/*
 * Code-behind for a context menu whose content comes from its XAML; the constructor only loads it.
 */
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for ObjectContextMenu.xaml
    /// </summary>
    public partial class ObjectContextMenu : ContextMenu
    {
        public ObjectContextMenu()
        {
            InitializeComponent();
        }
    }
}
