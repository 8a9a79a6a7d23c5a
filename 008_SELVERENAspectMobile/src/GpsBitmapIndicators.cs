/*
 * Keeps one shared bitmap for the GPS status icon and repaints it whenever a status property is
 * read. Each of the four status properties recolors that same bitmap and returns it. A caller that
 * keeps a reference to one status icon therefore sees its color change when another property is
 * read. The icon size is fixed from Resolution when the bitmap is first created.
 */
using System.Drawing;

namespace SELVEREN.Aspect.Mobile
{
    public static class GpsBitmapIndicators
    {

        #region "Static GPS Bitmap Icon Creators"

        /// <summary>
        /// Created on the first status read and reused afterwards, so a later change to Resolution
        /// does not resize it.
        /// </summary>
        private static Bitmap _gpsStatusBitmap;

        public static UI.Views.Resolution Resolution { get; set; }

        public static Bitmap NoConnection
        {
            get
            {
                ChangeBitmapIconColor(Color.LightGray); // by passing in our color we create our lazy static property.
                return _gpsStatusBitmap;
            }
        }

        public static Bitmap NoFix
        {
            get
            {
                ChangeBitmapIconColor(Color.Red);
                return _gpsStatusBitmap;
            }
        }

        public static Bitmap TwoDimensionalFix
        {
            get
            {
                ChangeBitmapIconColor(Color.Yellow);
                return _gpsStatusBitmap;
            }
        }

        public static Bitmap ThreeDimensionalFix
        {
            get
            {
                ChangeBitmapIconColor(Color.LawnGreen);
                return _gpsStatusBitmap;
            }
        }

        #endregion

        #region "Bitmap Icon Changers"

        public static Bitmap GetBitmapIcon(Color statusColor)
        {
            // QVGA gives a 15-pixel square; any other resolution gives 35. At 15, the fill covers
            // x and y from 1 to 15, which leaves only row 0 and column 0 black.
            var pixels = Resolution == UI.Views.Resolution.QVGA ? 15 : 35;
            var bitmap = new Bitmap(pixels, pixels);
            using (var g = Graphics.FromImage(bitmap))
            {
                g.Clear(Color.Black);
                var statusBrush = new SolidBrush(statusColor);

                g.FillRectangle(statusBrush, 1, 1, pixels - 1, pixels - 1);
            }
            return bitmap;
        }

        public static void ChangeBitmapIconColor(Color statusColor)
        {
            if (_gpsStatusBitmap == null)
            {
                _gpsStatusBitmap = GetBitmapIcon(statusColor);
            }

            // Clear fills every pixel with the status color, including the black edge that
            // GetBitmapIcon drew on first creation.
            using (var g = Graphics.FromImage(_gpsStatusBitmap))
            {
                g.Clear(statusColor);
            }
        }

        #endregion
    }
}
