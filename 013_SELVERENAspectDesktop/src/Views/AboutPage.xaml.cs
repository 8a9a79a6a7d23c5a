/*
 * Code-behind for the About page: each hyperlink is opened by passing its absolute URI to
 * Process.Start, and the event is marked handled so the page itself does not navigate.
 */
namespace SELVEREN.Aspect.Desktop.Views
{
  using System;
  using System.Diagnostics;
  using System.Windows;
  using System.Windows.Controls;
  using System.Windows.Navigation;

  public partial class AboutPage : Page
  {
    public AboutPage()
    {
      InitializeComponent();
    }

    void OnHrefNavigate(object sender, RequestNavigateEventArgs e)
    {
      Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri));
      e.Handled = true;
    }
  }
}
