// Stand-in for GMapWrapper.exe, the Garmin map compiler the add-in starts (not in the sources):
// "create <out.img> <map.mp> <id> <name> <useType>" reads the .mp description (its [IMG ID] header and
// [SHP] blocks), reads each shapefile it names, and writes the map's objects into the .img file as
// Polish-format sections ([POI], [POLYLINE], [POLYGON] with Type, Label and Data0 coordinates): the
// content is real, the Garmin binary encoding is not done. One "Layer >>>>>> " line is printed for
// each layer compiled; errors go to stderr with exit code 1.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

internal static class Program
{
    private static int Main(string[] args)
    {
        try
        {
            if (args.Length < 6 || args[0] != "create") throw new ArgumentException("Usage: create <out.img> <map.mp> <id> <name> <useType>");
            var useType = bool.Parse(args[5]);
            var blocks = ReadMp(args[2]);
            var header = blocks.FirstOrDefault(b => b.Section == "IMG ID") ?? throw new InvalidDataException("No [IMG ID] section in " + args[2]);
            var img = new StringBuilder();
            img.AppendLine("[IMG ID]").AppendLine("ID=" + args[3]).AppendLine("Name=" + args[4]);
            foreach (var key in new[] { "Datum", "Levels", "MARINE" }) if (header.Values.TryGetValue(key, out var value)) img.AppendLine(key + "=" + value);
            img.AppendLine("[END-IMG ID]");
            foreach (var shp in blocks.Where(b => b.Section == "SHP"))
            {
                var name = shp.Get("Name");
                Console.WriteLine("Layer >>>>>> " + Path.GetFileName(name));
                var type = int.Parse(shp.Get("Type"), CultureInfo.InvariantCulture);
                var section = type == 16 ? "POI" : type == 64 ? "POLYLINE" : "POLYGON";
                foreach (var feature in NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(name + ".shp"))
                {
                    var attributes = feature.Attributes;
                    string Attribute(string field) => field != null && attributes.Exists(field) ? Convert.ToString(attributes[field], CultureInfo.InvariantCulture) : "";
                    var objectType = useType && Attribute(shp.Get("TypeField")) != "" ? Attribute(shp.Get("TypeField")) : "0x" + type.ToString("x2");
                    img.AppendLine("[" + section + "]").AppendLine("Type=" + objectType).AppendLine("Label=" + Attribute(shp.Get("LabelField")));
                    for (var i = 0; i < feature.Geometry.NumGeometries; i++)
                        img.AppendLine("Data0=" + string.Join(",", feature.Geometry.GetGeometryN(i).Coordinates.Select(c => string.Format(CultureInfo.InvariantCulture, "({0},{1})", c.Y, c.X))));
                    img.AppendLine("[END]");
                }
            }
            File.WriteAllText(args[1], img.ToString());
            return 0;
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine(ex.Message);
            return 1;
        }
    }

    private sealed class Block
    {
        public string Section;
        public readonly Dictionary<string, string> Values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public string Get(string key) => Values.TryGetValue(key, out var v) ? v : null;
    }

    /// <summary>The .mp's sections: "[NAME]" ... "[END-NAME]" or "[END]", with key=value lines.</summary>
    private static List<Block> ReadMp(string path)
    {
        var blocks = new List<Block>();
        Block current = null;
        foreach (var raw in File.ReadAllLines(path))
        {
            var line = raw.Trim();
            if (line.StartsWith("[END")) { current = null; continue; }
            if (line.StartsWith("[") && line.EndsWith("]")) { current = new Block { Section = line.Trim('[', ']') }; blocks.Add(current); continue; }
            var equal = line.IndexOf('=');
            if (current != null && equal > 0) current.Values[line.Substring(0, equal)] = line.Substring(equal + 1);
        }
        return blocks;
    }
}
