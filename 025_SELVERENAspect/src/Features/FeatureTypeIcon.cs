using System.Drawing;

namespace SELVEREN.Aspect.Features {

    /// <summary>Encapsulates data for icon object</summary>
    public class FeatureTypeIcon {

        /// <summary>Initializes a new instance of the <see cref="FeatureTypeIcon">FeatureTypeIcon</see> class.</summary>
        /// <param name="iconImage">icon as image</param>
        /// <param name="iconName">icon name</param>
        /// <param name="iconIndex">index in an ESRI icon set</param>
        public FeatureTypeIcon(Image iconImage, string iconName, int iconIndex) {
            // The image is held by reference and is not copied or disposed here.
            IconImage = iconImage;
            IconName = iconName;
            IconIndex = iconIndex;
        }

        /// <summary>Gets or sets an image for the icon</summary>
        /// <value>The icon image.</value>
        public Image IconImage { get; set; }

        /// <summary>Gets or sets the name of the icon.</summary>
        /// <value>The name of the icon.</value>
        public string IconName { get; set; }

        /// <summary>Gets or sets the index of the icon in the ESRI icon set</summary>
        /// <value>The index of the icon.</value>
        public int IconIndex { get; set; }
    }
}
