/*
 * Holds the normal icon, pressed icon and name shown for one part type.
 */
using System.Windows.Media;

namespace SELVEREN.Aspect.Desktop
{
    public class PartBrowserPartTypeItem
    {
        public ImageSource Icon { get; set; }

        public ImageSource IconPressed { get; set; }

        public string Name { get; set; }
    }
}
