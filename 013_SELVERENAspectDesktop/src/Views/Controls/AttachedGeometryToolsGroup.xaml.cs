/*
 * Code-behind for a XAML control whose constructor only loads its markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views.Controls {
  public partial class AttachedGeometryToolsGroup {
    public AttachedGeometryToolsGroup() {
      InitializeComponent();
    }
  }
}
