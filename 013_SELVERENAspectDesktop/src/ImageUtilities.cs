using System;
using System.IO;

using System.Drawing;
using System.Drawing.Imaging;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Interop;

namespace SELVEREN.Aspect.Desktop
{
    public static class ImageUtilities
    {
        #region BitmapSource => Bitmap

        /// <summary>
        /// Round-trips through BMP bytes in memory; the stream is disposed on return while the
        /// Bitmap built from it is still returned.
        /// </summary>
        public static Bitmap ToBitmap(this System.Windows.Media.Imaging.BitmapSource bitmapsource)
        {
            using (System.IO.MemoryStream outStream = new System.IO.MemoryStream())
            {
                BitmapEncoder enc = new BmpBitmapEncoder();
                enc.Frames.Add(BitmapFrame.Create(bitmapsource));
                enc.Save(outStream);
                System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(outStream);

                return bitmap;
            }
        }

        #endregion

        #region Bitmap => BitmapSource

        public static BitmapSource ToBitmapSource(this System.Drawing.Bitmap bitmap)
        {
            // GetHbitmap makes a GDI handle that is not released here.
            IntPtr hBitmap = bitmap.GetHbitmap();

            BitmapSizeOptions sizeOptions = BitmapSizeOptions.FromEmptyOptions();

            BitmapSource result = Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, sizeOptions);
            // Freezing lets the source be used on threads other than the creating one.
            result.Freeze();
            return result;
        }

        #endregion
    }
}
