using SELVEREN.Common;

namespace System.Drawing
{
    /// <summary>
    /// Every overload draws into a new copy and never into the input bitmap. The caller owns the
    /// returned bitmap and must dispose it.
    /// </summary>
    public static class BitmapExtensions
    {
        /// <summary>
        /// Blends the specified overlay color over the entire image, with the specified transparency.
        /// </summary>
        /// <param name="bitmap">The bitmap.</param>
        /// <param name="overlayColor">The overlay color.</param>
        /// <param name="transparency">The transparency.</param>
        /// <returns>A <c>Bitmap</c> that is the result of blending.</returns>
        public static Bitmap Blend(this Bitmap bitmap, Color overlayColor, float transparency)
        {
            return Blend(bitmap, overlayColor, new Rectangle(0, 0, bitmap.Width, bitmap.Height), transparency);
        }

        /// <summary>
        /// Blends the specified overlay color into the destination withe the specified transparency.
        /// </summary>
        /// <param name="bitmap">The bitmap.</param>
        /// <param name="overlayColor">Color of the overlay.</param>
        /// <param name="destination">The destination in which to overlay the color.</param>
        /// <param name="transparency">The transparency.</param>
        /// <returns>A <c>Bitmap</c> that is the result of blending.</returns>
        public static Bitmap Blend(this Bitmap bitmap, Color overlayColor, Rectangle destination, float transparency)
        {
            // The overlay only needs the destination's size. It is disposed here because the
            // blended result lives in a separate copy.
            using (Bitmap overlay = new Bitmap(destination.Width, destination.Height))
            {
                using (Graphics g = Graphics.FromImage(overlay))
                {
                    g.Clear(overlayColor);
                }

                // The source rectangle covers the whole overlay, so source and destination have
                // the same size and nothing is stretched.
                return Blend(bitmap, overlay, new Rectangle(0, 0, destination.Width, destination.Height), destination,
                            transparency);
            }
        }

        /// <summary>
        /// Blends the source region of the overlay with the destination region of the target bitmap with the specified transparency.
        /// </summary>
        /// <param name="bitmap">The bitmap.</param>
        /// <param name="overlay">The overlay.</param>
        /// <param name="source">The source region of the overlay.</param>
        /// <param name="destination">The destination region in which to blend the source.</param>
        /// <param name="transparency">The transparency.</param>
        /// <returns>A <c>Bitmap</c> that is the result of blending.</returns>
        public static Bitmap Blend(this Bitmap bitmap, Bitmap overlay, Rectangle source, Rectangle destination, float transparency)
        {
            Bitmap original = new Bitmap(bitmap);

            using (Graphics dest = Graphics.FromImage(original))
            {
                using (Graphics src = Graphics.FromImage(overlay))
                {
                    // While an HDC is held, its Graphics cannot draw, so both are released in the
                    // finally block even if AlphaBlend throws.
                    IntPtr destHdc = dest.GetHdc();
                    IntPtr srcHdc = src.GetHdc();

                    try
                    {
                        // Construct BlendFunction structure.
                        BlendFunction blend = new BlendFunction
                                                  {
                                                      BlendOp = 0,
                                                      BlendFlags = 0,
                                                      SourceConstantAlpha = GetSourceConstantAlpha(transparency),
                                                      AlphaFormat = 0
                                                  };

                        // AlphaBlend stretches the source whenever the two rectangles differ in
                        // size.
                        NativeMethods.AlphaBlend(destHdc, destination.X, destination.Y, destination.Width, destination.Height, srcHdc, source.X, source.Y, source.Width, source.Height, blend);
                    }
                    finally
                    {
                        dest.ReleaseHdc(destHdc);
                        src.ReleaseHdc(srcHdc);
                    }
                }
            }

            return original;
        }

        /// <summary>
        /// Maps transparency in percent (0 opaque, 100 invisible) to a constant alpha byte. Values
        /// outside 0 to 100 are clamped first. Example: 25 gives 255 - (int)63.75 = 192; 100 gives
        /// 0; -5 gives 255.
        /// </summary>
        private static byte GetSourceConstantAlpha(float transparency)
        {
            if (transparency < 0F)
            {
                transparency = 0F;
            }
            if (transparency > 100F)
            {
                transparency = 100F;
            }

            // ConstantAlpha range => 0 (fully transparent) to 255 (fully opaque) => 0-100%
            // Transparency range  => 0 (fully opaque) to 100 (fully transparent)

            float alphaPercentage = transparency / 100F;
            int convertedTransparencyValue = 255 - (int)(alphaPercentage * 255);

            if (convertedTransparencyValue > 255)
            {
                return 255;
            }
            if (convertedTransparencyValue < 0)
            {
                return 0;
            }
            return (byte)convertedTransparencyValue;
        }
    }
}
