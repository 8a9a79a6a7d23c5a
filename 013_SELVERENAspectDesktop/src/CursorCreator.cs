using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Input;

namespace SELVEREN.Aspect.Desktop
{
    /// <summary>
    /// Makes a mouse cursor from a bitmap, so the map can show the symbol of the part being added.
    /// </summary>
    public static class CursorCreator
    {
        /// <summary>
        /// Writes the bitmap as a one-image cursor file (a PNG image with the hot spot given in
        /// pixels from its top left corner) and loads the cursor from it.
        /// </summary>
        public static Cursor CreateCursor(Bitmap bitmap, int xHotSpot, int yHotSpot)
        {
            if (bitmap == null)
            {
                throw new ArgumentNullException("bitmap");
            }

            byte[] image;
            using (var png = new MemoryStream())
            {
                bitmap.Save(png, ImageFormat.Png);
                image = png.ToArray();
            }

            var cursorFile = new MemoryStream();
            var writer = new BinaryWriter(cursorFile);
            // Header: reserved, type 2 (cursor), one image.
            writer.Write((short)0);
            writer.Write((short)2);
            writer.Write((short)1);
            // Directory entry: size (0 stands for 256), no palette, hot spot, data size and offset.
            writer.Write((byte)(bitmap.Width >= 256 ? 0 : bitmap.Width));
            writer.Write((byte)(bitmap.Height >= 256 ? 0 : bitmap.Height));
            writer.Write((byte)0);
            writer.Write((byte)0);
            writer.Write((short)xHotSpot);
            writer.Write((short)yHotSpot);
            writer.Write(image.Length);
            writer.Write(6 + 16);
            writer.Write(image);
            writer.Flush();
            cursorFile.Position = 0;

            return new Cursor(cursorFile);
        }
    }
}
