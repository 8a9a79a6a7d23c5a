/*
 * Pairs a drawing image with a part name. Both properties can be replaced after construction.
 */
using System.Drawing;

namespace SELVEREN.Aspect.Desktop.Views
{
    public class PartRecord
    {
        public PartRecord(Image partImage, string partName)
        {
            PartImage = partImage;
            PartName = partName;
        }

        public Image PartImage { get; set; }

        public string PartName { get; set; }
    }
}
