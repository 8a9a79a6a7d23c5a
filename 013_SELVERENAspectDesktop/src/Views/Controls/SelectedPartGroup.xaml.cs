/*
 * Code-behind for a ribbon group whose contents are defined in its XAML; the constructor only
 * loads that markup.
 */
using System.Windows;
using System.Windows.Controls;

using GalaSoft.MvvmLight;

using SELVEREN.Aspect.Desktop.ViewModels;

using Microsoft.Windows.Controls.Ribbon;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    public partial class SelectedPartGroup : RibbonGroup
    {
        public SelectedPartGroup()
        {
            InitializeComponent();
        }
    }
}
