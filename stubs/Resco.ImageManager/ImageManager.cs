// Stand-in for Resco's ImageManager: loads images by name from the embedded resources of the
// assembly of the given type (a resource named "<type's namespace>.<name>.png") and keeps each
// loaded image until Collect.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;

namespace Resco.ImageManager
{
    public class ImageManager : IDisposable
    {
        private readonly Type _owner;
        private readonly Dictionary<string, Bitmap> _images = new Dictionary<string, Bitmap>();

        public ImageManager(Type owner)
        {
            if (owner == null)
                throw new ArgumentNullException("owner");
            _owner = owner;
        }

        /// <summary>A copy of the named image, so the caller may dispose of it.</summary>
        public Bitmap GetImage(string name)
        {
            Bitmap image;
            if (!_images.TryGetValue(name, out image))
            {
                var resourceName = _owner.Namespace + "." + name + ".png";
                using (var stream = _owner.Assembly.GetManifestResourceStream(resourceName))
                {
                    if (stream == null)
                        throw new FileNotFoundException("No image resource " + resourceName, resourceName);
                    using (var loaded = new Bitmap(stream))
                        image = new Bitmap(loaded);
                }
                _images.Add(name, image);
            }
            return new Bitmap(image);
        }

        /// <summary>Releases the loaded images.</summary>
        public void Collect(bool all)
        {
            foreach (var image in _images.Values)
                image.Dispose();
            _images.Clear();
        }

        public void Dispose()
        {
            Collect(true);
        }
    }
}
