/*
 * Holds an icon image with its name and index; all three are set by the constructor and can be
 * replaced later.
 */
using System.Drawing;

namespace SELVEREN.Aspect.Features
{
    public class FeatureTypeIcon
    {
        public FeatureTypeIcon(Image iconImage, string iconName, int iconIndex)
        {
            IconImage = iconImage;
            IconName = iconName;
            IconIndex = iconIndex;
        }

        public Image IconImage { get; set; }

        public string IconName { get; set; }

        public int IconIndex { get; set; }
    }
}
