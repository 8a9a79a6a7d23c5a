using Resco.ImageManager;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;

namespace SELVEREN.Aspect.Mobile
{
    /// <summary>
    /// Central storage of image resources for this assembly
    /// </summary>
    [DebuggerNonUserCode]
    internal class Images
    {
        internal Images() {}

        [EditorBrowsable(EditorBrowsableState.Never)]
        internal static ImageManager ImageManager
        {
            get
            {
                if (object.ReferenceEquals(_imageManager, null))
                    _imageManager = new ImageManager(typeof(Images));

                return _imageManager;
            }
        }

        internal static Bitmap GetImage(string name)
        {
            return ImageManager.GetImage(name);
        }

        internal static void Unload()
        {
            if (!object.ReferenceEquals(_imageManager, null))
            {
                _imageManager.Collect(true);
                _imageManager.Dispose();
            }
            _imageManager = null;
        }

        private static ImageManager _imageManager;
    }
}
