// Stand-in for the handheld's camera program (a device): "takes" a 1024 x 768 picture and writes it
// as a JPEG where the field program picks snaps up, "My Pictures\AspectImage.jpg" in the user's
// documents folder. An optional argument gives the picture's size as WIDTHxHEIGHT.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;

namespace SELVEREN.Aspect.Camera
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            var width = 1024;
            var height = 768;
            if (args.Length > 0)
            {
                var size = args[0].Split('x');
                if (size.Length != 2 || !int.TryParse(size[0], out width) || !int.TryParse(size[1], out height))
                {
                    Console.Error.WriteLine("usage: SELVEREN.Aspect.Camera.exe [WIDTHxHEIGHT]");
                    return 1;
                }
            }

            var folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "My Pictures");
            Directory.CreateDirectory(folder);
            using (var picture = new Bitmap(width, height))
            using (var graphics = Graphics.FromImage(picture))
            using (var sky = new LinearGradientBrush(new Rectangle(0, 0, width, height), Color.SkyBlue, Color.ForestGreen, LinearGradientMode.Vertical))
            {
                graphics.FillRectangle(sky, 0, 0, width, height);
                graphics.DrawString(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), new Font(FontFamily.GenericSansSerif, height / 20f), Brushes.White, 10, 10);
                picture.Save(Path.Combine(folder, "AspectImage.jpg"), ImageFormat.Jpeg);
            }
            return 0;
        }
    }
}
