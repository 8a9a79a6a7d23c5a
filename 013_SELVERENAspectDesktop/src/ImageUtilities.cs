using System;
using System.IO;
using System.Runtime.InteropServices;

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
        /// Round-trips through BMP bytes in memory; the returned Bitmap is a copy that does not
        /// depend on the stream disposed on return.
        /// </summary>
        public static Bitmap ToBitmap(this System.Windows.Media.Imaging.BitmapSource bitmapsource)
        {
            using (System.IO.MemoryStream outStream = new System.IO.MemoryStream())
            {
                BitmapEncoder enc = new BmpBitmapEncoder();
                enc.Frames.Add(BitmapFrame.Create(bitmapsource));
                enc.Save(outStream);
                using (System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(outStream))
                {
                    return new System.Drawing.Bitmap(bitmap);
                }
            }
        }

        #endregion

        #region Bitmap => BitmapSource

        [DllImport("gdi32.dll")]
        private static extern bool DeleteObject(IntPtr hObject);

        public static BitmapSource ToBitmapSource(this System.Drawing.Bitmap bitmap)
        {
            // GetHbitmap makes a GDI handle that is released once the source is created.
            IntPtr hBitmap = bitmap.GetHbitmap();

            BitmapSizeOptions sizeOptions = BitmapSizeOptions.FromEmptyOptions();

            BitmapSource result;
            try
            {
                result = Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, sizeOptions);
            }
            finally
            {
                DeleteObject(hBitmap);
            }
            // Freezing lets the source be used on threads other than the creating one.
            result.Freeze();
            return result;
        }

        #endregion
    }
}
