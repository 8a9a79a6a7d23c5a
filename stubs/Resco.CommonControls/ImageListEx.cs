// Stand-in for Resco's ImageListEx: a list of images kept at their own size (unlike the
// WinForms ImageList, which scales every image to one size), for the other Resco controls to draw.
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;

namespace Resco.Controls
{
    public enum RescoBorderStyle
    {
        None,
        FixedSingle
    }

    public class ImageListEx : Component, ISupportInitialize
    {
        private readonly Collection<Image> _images = new Collection<Image>();

        public SizeF AutoScaleDimensions { get; set; }

        public Size ImageSize { get; set; }

        public Collection<Image> Images
        {
            get { return _images; }
        }

        /// <summary>The image at the index, or null when the index is outside the list.</summary>
        public Image GetImage(int index)
        {
            return index >= 0 && index < _images.Count ? _images[index] : null;
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }
    }
}
