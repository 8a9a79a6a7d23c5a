// Stand-in for the WPF Ribbon preview library (RibbonControlsLibrary): its controls under their old
// namespace, handed on to the ribbon controls that .NET Framework ships (System.Windows.Controls.Ribbon).
namespace Microsoft.Windows.Controls.Ribbon
{
    public class RibbonGroup : System.Windows.Controls.Ribbon.RibbonGroup
    {
    }

    public class RibbonButton : System.Windows.Controls.Ribbon.RibbonButton
    {
    }

    public class RibbonRadioButton : System.Windows.Controls.Ribbon.RibbonRadioButton
    {
    }

    public class RibbonMenuButton : System.Windows.Controls.Ribbon.RibbonMenuButton
    {
    }
}
