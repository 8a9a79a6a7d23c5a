// Stand-in for the GpxControl library (a GPX reader returning tables): reads a GPX 1.0/1.1 file
// with System.Xml.Linq. Tracks give one table each (latitude, longitude, elevation, time, named by
// the track); waypoints one table (name, latitude, longitude, elevation, comment, symbol, time).
// Numbers are kept as the file writes them (invariant culture). The serial argument is taken as
// given: the stand-in has no licensing of its own.
using System;
using System.Collections;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

public static class GpxControl
{
    private static string Text(XElement parent, string name) => parent.Elements().FirstOrDefault(e => e.Name.LocalName == name)?.Value ?? "";

    private static DataTable PointTable(string name, params string[] columns)
    {
        var table = new DataTable(name);
        foreach (var c in columns) table.Columns.Add(c, typeof(string));
        return table;
    }

    private static XElement[] Children(XContainer parent, string name) => parent.Descendants().Where(e => e.Name.LocalName == name).ToArray();

    /// <summary>One table per track (trk): its points in order, across its segments.</summary>
    public static ArrayList GetGPXTracks(string gpxPath, string serial)
    {
        var result = new ArrayList();
        foreach (var trk in Children(XDocument.Load(gpxPath), "trk"))
        {
            var table = PointTable(Text(trk, "name"), "lat", "lon", "ele", "time");
            foreach (var pt in Children(trk, "trkpt"))
                table.Rows.Add((string)pt.Attribute("lat") ?? "", (string)pt.Attribute("lon") ?? "", Text(pt, "ele"), Text(pt, "time"));
            result.Add(table);
        }
        return result;
    }

    /// <summary>The file, its number of tracks and its number of track points.</summary>
    public static ArrayList GetTracksCount(string gpxPath, string serial)
    {
        var doc = XDocument.Load(gpxPath);
        return new ArrayList { gpxPath, Children(doc, "trk").Length, Children(doc, "trkpt").Length };
    }

    /// <summary>Points of one kind in one table: 1 track points, 2 waypoints, 3 route points.</summary>
    public static ArrayList GetAllGpxPoint(string gpxPath, int pointType, string serial)
    {
        var element = pointType == 1 ? "trkpt" : pointType == 3 ? "rtept" : "wpt";
        var table = PointTable(element, "name", "lat", "lon", "ele", "cmt", "sym", "time");
        foreach (var pt in Children(XDocument.Load(gpxPath), element))
            table.Rows.Add(Text(pt, "name"), (string)pt.Attribute("lat") ?? "", (string)pt.Attribute("lon") ?? "", Text(pt, "ele"), Text(pt, "cmt"), Text(pt, "sym"), Text(pt, "time"));
        return new ArrayList { table };
    }

    /// <summary>The track points of all the files in one table, in time order (points without a readable time keep their place at the end).</summary>
    public static ArrayList MergeGPXTracks(ArrayList gpxPaths, string serial)
    {
        var merged = PointTable("merged", "lat", "lon", "ele", "time");
        var rows = gpxPaths.Cast<string>().SelectMany(p => GetGPXTracks(p, serial).Cast<DataTable>()).SelectMany(t => t.Rows.Cast<DataRow>())
            .Select((r, i) => new { r, i, t = DateTime.TryParse(r["time"].ToString(), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var d) ? d : DateTime.MaxValue })
            .OrderBy(x => x.t).ThenBy(x => x.i);
        foreach (var x in rows) merged.Rows.Add(x.r.ItemArray);
        return new ArrayList { merged };
    }
}
