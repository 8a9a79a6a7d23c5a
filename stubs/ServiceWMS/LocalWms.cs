// Stand-in for the WMS service of the LIDAR slope and canopy layers: a local HTTP server answering
// GetCapabilities (its layers) and GetMap in image/tiff (a GeoTIFF of the asked box and size, each
// pixel the value of the layer's grid cell at its centre, nearest cell; no data outside the grid).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Web;

namespace ServiceWMS
{
    /// <summary>A layer's values: rows from the top, cells of one size, in one spatial reference.</summary>
    public class WmsGrid
    {
        public int Wkid { get; set; }
        public double XMin { get; set; }
        public double YMax { get; set; }
        public double CellSize { get; set; }
        public double[,] Values { get; set; }
        public const double NoData = -9999;
    }

    public sealed class LocalWms : IDisposable
    {
        private readonly TcpListener _listener;
        private readonly Thread _thread;

        public Dictionary<string, WmsGrid> Layers { get; } = new Dictionary<string, WmsGrid>();

        /// <param name="prefix">The address to answer on, such as http://localhost:8647/.</param>
        public LocalWms(string prefix)
        {
            _listener = new TcpListener(IPAddress.Loopback, new Uri(prefix).Port);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true, Name = "Local WMS" };
            _thread.Start();
        }

        public void Dispose()
        {
            _listener.Stop();
            _thread.Join(5000);
        }

        private void Serve()
        {
            while (true)
            {
                TcpClient connection;
                try { connection = _listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                using (connection)
                using (var stream = connection.GetStream())
                {
                    int status;
                    string type;
                    byte[] body;
                    try
                    {
                        var line = new StreamReader(stream, Encoding.ASCII).ReadLine() ?? "";
                        lock (Layers) (status, type, body) = Answer(new Uri("http://localhost" + line.Split(' ')[1]));
                    }
                    catch (Exception ex)
                    {
                        (status, type, body) = (500, "text/plain", Encoding.UTF8.GetBytes(ex.Message));
                    }
                    var head = Encoding.ASCII.GetBytes($"HTTP/1.1 {status} {(status == 200 ? "OK" : "Error")}\r\nContent-Type: {type}\r\nContent-Length: {body.Length}\r\nConnection: close\r\n\r\n");
                    try
                    {
                        stream.Write(head, 0, head.Length);
                        stream.Write(body, 0, body.Length);
                    }
                    catch (IOException) { }
                }
            }
        }

        private static (int, string, byte[]) Xml(string xml) => (200, "text/xml", Encoding.UTF8.GetBytes(xml));

        /// <summary>
        /// The report carries no code attribute. WMS 1.3.0 defines codes for these cases, such as
        /// LayerNotDefined, InvalidCRS and InvalidFormat.
        /// </summary>
        private static (int, string, byte[]) ServiceException(string message)
            => Xml("<?xml version=\"1.0\"?><ServiceExceptionReport version=\"1.3.0\"><ServiceException>" + SecurityElement(message) + "</ServiceException></ServiceExceptionReport>");

        private static string SecurityElement(string text) => System.Security.SecurityElement.Escape(text);

        private (int, string, byte[]) Answer(Uri url)
        {
            var query = HttpUtility.ParseQueryString(url.Query);
            string Q(string key) => query.AllKeys.Where(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase)).Select(k => query[k]).FirstOrDefault() ?? "";
            if (!string.Equals(Q("SERVICE"), "WMS", StringComparison.OrdinalIgnoreCase)) return ServiceException("SERVICE=WMS is expected.");
            switch (Q("REQUEST").ToUpperInvariant())
            {
                case "GETCAPABILITIES":
                    return Xml("<?xml version=\"1.0\"?><WMS_Capabilities version=\"1.3.0\" xmlns=\"http://www.opengis.net/wms\"><Service><Name>WMS</Name></Service><Capability>"
                               + "<Request><GetMap><Format>image/tiff</Format></GetMap></Request><Layer>"
                               + string.Concat(Layers.Select(l => $"<Layer queryable=\"0\"><Name>{SecurityElement(l.Key)}</Name><CRS>EPSG:{l.Value.Wkid}</CRS></Layer>"))
                               + "</Layer></Capability></WMS_Capabilities>");
                case "GETMAP":
                    // Only the first name in LAYERS is looked up and drawn. A WMS server following
                    // the standard draws every listed layer in turn, each one over the last.
                    if (!Layers.TryGetValue(Q("LAYERS").Split(',')[0], out var grid)) return ServiceException("Layer not defined: " + Q("LAYERS"));
                    if (Q("CRS") != "EPSG:" + grid.Wkid) return ServiceException("CRS not supported: " + Q("CRS"));
                    // VERSION and STYLES are never read, so a GetMap without them is still
                    // answered, although WMS 1.3.0 makes both mandatory.
                    if (Q("FORMAT") != "image/tiff") return ServiceException("Format not supported: " + Q("FORMAT"));
                    // BBOX is always taken as x minimum, y minimum, x maximum, y maximum. WMS
                    // 1.3.0 orders it by the axes of the CRS, which for EPSG:4326 puts latitude
                    // first, so a grid in that reference is read with its axes swapped.
                    var box = Q("BBOX").Split(',').Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
                    return (200, "image/tiff", GetMap(grid, box, int.Parse(Q("WIDTH")), int.Parse(Q("HEIGHT"))));
                default:
                    return ServiceException("Request not supported: " + Q("REQUEST"));
            }
        }

        /// <summary>The box's image: an ASCII grid of the values at each pixel's centre, translated to GeoTIFF.</summary>
        private static byte[] GetMap(WmsGrid grid, double[] box, int width, int height)
        {
            double dx = (box[2] - box[0]) / width, dy = (box[3] - box[1]) / height;
            var text = new StringBuilder();
            text.Append(FormattableString.Invariant($"ncols {width}\nnrows {height}\nxllcorner {box[0]}\nyllcorner {box[1]}\ndx {dx}\ndy {dy}\nNODATA_value {WmsGrid.NoData}\n"));
            for (int row = 0; row < height; row++)
            {
                var y = box[3] - (row + 0.5) * dy;
                var cells = Enumerable.Range(0, width).Select(col =>
                {
                    int r = (int)Math.Floor((grid.YMax - y) / grid.CellSize), c = (int)Math.Floor((box[0] + (col + 0.5) * dx - grid.XMin) / grid.CellSize);
                    return r >= 0 && c >= 0 && r < grid.Values.GetLength(0) && c < grid.Values.GetLength(1) ? grid.Values[r, c] : WmsGrid.NoData;
                });
                text.Append(string.Join(" ", cells.Select(v => v.ToString(CultureInfo.InvariantCulture)))).Append('\n');
            }
            var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "wms_" + Guid.NewGuid().ToString("N"))).FullName;
            try
            {
                var asc = Path.Combine(folder, "map.asc");
                File.WriteAllText(asc, text.ToString());
                OSGeo.GDAL.Gdal.AllRegister();
                using (var source = OSGeo.GDAL.Gdal.Open(asc, OSGeo.GDAL.Access.GA_ReadOnly))
                using (var options = new OSGeo.GDAL.GDALTranslateOptions(new[] { "-of", "GTiff", "-a_srs", "EPSG:" + grid.Wkid }))
                    OSGeo.GDAL.Gdal.wrapper_GDALTranslate(Path.Combine(folder, "map.tif"), source, options, null, null).Dispose();
                return File.ReadAllBytes(Path.Combine(folder, "map.tif"));
            }
            finally { Directory.Delete(folder, true); }
        }
    }
}
