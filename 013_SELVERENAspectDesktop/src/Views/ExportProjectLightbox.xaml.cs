/*
 * Code-behind for the export-project lightbox: it exposes its data context through ILightboxView
 * and scrolls the log text box to the end whenever its text changes.
 */
using System.Windows.Controls;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Common;

namespace SELVEREN.Aspect.Desktop.Views {
  public partial class ExportProjectLightbox : ILightboxView {

    public ExportProjectLightbox() {
      InitializeComponent();
    }

    object ILightboxView.DataContext { get { return this.DataContext; } }

    private void OnLogChanged(object sender, TextChangedEventArgs e) {
        TextBox txtBox = sender as TextBox;
        if (null != txtBox)
            txtBox.ScrollToEnd();
    }
  }
}
