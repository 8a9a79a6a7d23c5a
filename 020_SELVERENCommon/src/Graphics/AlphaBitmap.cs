/*
 * Wraps a native imaging IImage so it can be drawn onto a Graphics through its device context.
 * FromFile loads the image through the imaging factory, and the constructor records a source
 * rectangle that covers the whole image. Each public Draw overload converts Rectangles to RECT and
 * uses the private Draw, which owns the HDC for the length of one native draw.
 */
using System;
using System.Drawing;
using OpenNETCF.Drawing.Imaging;

namespace SELVEREN.Common.Graphics {
    public class AlphaBitmap : IDisposable {
        private readonly RECT _src;
        private IImage _image;

        internal AlphaBitmap(IImage image) {
            _image = image;
            Size size;

            // The size is read only after the result code has gone through FailOnError, so the
            // default source rectangle comes from a checked call.
            InteropHelper.FailOnError(_image.GetPhysicalDimension(out size));

            _src = new RECT(0, 0, size.Width, size.Height);
        }

        public static AlphaBitmap FromFile(string file) {
            ImagingFactory factory = new ImagingFactoryClass();
            IImage image;

            ((IImagingFactory) factory).CreateImageFromFile(file, out image);

            return new AlphaBitmap(image);
        }

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public void Draw(System.Drawing.Graphics graphics, Rectangle destination) {
            Draw(graphics, new RECT(destination), _src);
        }

        public void Draw(System.Drawing.Graphics graphics, Rectangle destination, Rectangle source) {
            Draw(graphics, new RECT(destination), new RECT(source));
        }

        protected virtual void Dispose(bool disposing) {
            if (disposing) {
                // Only the managed reference is dropped; a Draw call after Dispose dereferences
                // null and throws.
                _image = null;
            }
        }

        private void Draw(System.Drawing.Graphics graphics, RECT destination, RECT source) {
            // The HDC has to be released in finally; while it is held, the Graphics object cannot
            // be used for other drawing.
            IntPtr handle = graphics.GetHdc();
            try {
                _image.Draw(handle, destination, source);
            }
            finally {
                graphics.ReleaseHdc(handle);
            }
        }
    }
}
