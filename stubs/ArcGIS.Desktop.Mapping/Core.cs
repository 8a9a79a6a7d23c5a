// Stand-in for the desktop GIS host SDK's project, items, geoprocessing and editing
// (ArcGIS.Desktop.Core, .Core.Geoprocessing, .Editing, .Catalog): a project holding its items and
// maps, geoprocessing tools that a host registers (results hold what the tool returns), and edit
// operations that create features in the stand-in's feature classes.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ArcGIS.Core.Data;
using ArcGIS.Core.Geometry;
using ArcGIS.Desktop.Framework.Threading.Tasks;
using ArcGIS.Desktop.Mapping;

namespace ESRI.ArcGIS.ItemIndex
{
    public class ItemInfoValue
    {
        public string name { get; set; }
        public string path { get; set; }
        public string catalogPath { get; set; }
        public string typeID { get; set; }
        public string browseDialogOnly { get; set; } = "TRUE";
        public string isContainer { get; set; } = "FALSE";
    }
}

namespace ArcGIS.Desktop.Core
{
    using ESRI.ArcGIS.ItemIndex;

    public class Item
    {
        protected Item() { }
        public Item(string name, string path, string type) { Name = name; Path = path; Type = type; }
        public string Name { get; protected set; }
        public string Path { get; protected set; }
        public string Type { get; protected set; }
        public string TypeID { get; protected set; }
        public virtual System.Windows.Media.ImageSource LargeImage => null;
        public virtual Task<System.Windows.Media.ImageSource> SmallImage => Task.FromResult<System.Windows.Media.ImageSource>(null);
    }

    public class ProjectItemInfo
    {
        public string Name { get; set; }
        public string Path { get; set; }
        public string Type { get; set; }
    }

    public abstract class CustomProjectItemBase : Item
    {
        protected CustomProjectItemBase() { }
        protected CustomProjectItemBase(ItemInfoValue iiv) : base(iiv.name, iiv.path, iiv.typeID) { ItemInfoValue = iiv; }
        protected CustomProjectItemBase(string name, string catalogPath, string typeID, string containerTypeID) : base(name, catalogPath, typeID) { TypeID = typeID; }
        public ItemInfoValue ItemInfoValue { get; }
        public virtual ProjectItemInfo OnGetInfo() => new ProjectItemInfo { Name = Name, Path = Path, Type = Type };
    }

    public class ClipboardItem
    {
        public string CatalogPath { get; set; }
        public ItemInfoValue ItemInfoValue { get; set; }
    }

    public interface IProjectWindow
    {
        IEnumerable<Item> SelectedItems { get; }
    }

    internal class CatalogPane : IProjectWindow
    {
        public List<Item> Selection { get; } = new List<Item>();
        public IEnumerable<Item> SelectedItems => Selection;
    }

    public class Project
    {
        private static readonly List<string> Recent = new List<string>();
        private static readonly CatalogPane Pane = new CatalogPane();
        private readonly List<Item> _items = new List<Item>();

        private Project(string path) { Path = path; Name = System.IO.Path.GetFileNameWithoutExtension(path); }

        public static Project Current { get; private set; }
        public string Path { get; private set; }
        public string Name { get; private set; }
        public string HomeFolderPath => System.IO.Path.GetDirectoryName(Path);
        public string DefaultGeodatabasePath => System.IO.Path.Combine(HomeFolderPath ?? "", Name + ".gdb");
        public bool IsDirty { get; private set; }
        public bool HasEdits { get; private set; }
        public bool IsEditingEnabled { get; private set; } = true;
        public Task<bool> SetIsEditingEnabledAsync(bool enabled) { IsEditingEnabled = enabled; return Task.FromResult(true); }

        /// <summary>Host's part: makes a project at this path the current one (empty, or with the given maps).</summary>
        public static Project Create(string path, params Map[] maps)
        {
            var p = new Project(path);
            foreach (var m in maps) p._items.Add(new MapProjectItem(m));
            Current = p;
            lock (Recent) { Recent.Remove(path); Recent.Insert(0, path); }
            return p;
        }

        /// <summary>Opens a project created before under this path (the stand-in keeps them for the process).</summary>
        public static Task<Project> OpenAsync(string path)
        {
            if (Current != null && string.Equals(Current.Path, path, StringComparison.OrdinalIgnoreCase)) return Task.FromResult(Current);
            if (!System.IO.File.Exists(path)) return Task.FromResult<Project>(null);
            return Task.FromResult(Create(path));
        }

        public static IReadOnlyList<string> GetRecentProjects() { lock (Recent) return Recent.ToList(); }
        public static void RemoveRecentProject(string path) { lock (Recent) Recent.Remove(path); }
        public static IProjectWindow GetCatalogPane(bool createIfNecessary = true) => Pane;

        public IEnumerable<T> GetItems<T>() where T : Item => _items.OfType<T>();
        public bool AddItem(Item item) { if (_items.Contains(item)) return false; _items.Add(item); IsDirty = true; return true; }
        public bool RemoveItem(Item item) => _items.Remove(item);
        public void SetDirty(bool dirty = true) => IsDirty = dirty;
        public Task<bool> SaveEditsAsync() { HasEdits = false; return Task.FromResult(true); }
        public Task<bool> DiscardEditsAsync() { HasEdits = false; return Task.FromResult(true); }
        public Task<bool> SaveAsync() { IsDirty = false; return Task.FromResult(true); }
        public Task<bool> SaveAsAsync(string path, bool overwrite = false)
        {
            Path = path; Name = System.IO.Path.GetFileNameWithoutExtension(path); IsDirty = false;
            return Task.FromResult(true);
        }
        internal void MarkEdited() => HasEdits = true;
    }

    public class ItemFactory
    {
        public static ItemFactory Instance { get; } = new ItemFactory();
        public Item Create(string path, ItemType type = ItemType.PathItem) => new Item(System.IO.Path.GetFileName(path), path, type.ToString());
        public enum ItemType { PathItem, ProjectItem }
    }
}

namespace ArcGIS.Desktop.Core.Geoprocessing
{
    [Flags]
    public enum GPExecuteToolFlags { None = 0, AddOutputsToMap = 1, AddToHistory = 2, RefreshProjectItems = 4, GPThread = 8, InheritGPOptions = 16, Default = AddOutputsToMap | AddToHistory | RefreshProjectItems }

    public enum GPMessageType { Informative, Warning, Error, Abort, Empty, Process }

    public class GPMessage
    {
        public GPMessage(GPMessageType type, string text, int errorCode = 0) { Type = type; Text = text; ErrorCode = errorCode; }
        public GPMessageType Type { get; }
        public string Text { get; }
        public int ErrorCode { get; }
    }

    public interface IGPResult
    {
        bool IsFailed { get; }
        bool IsCanceled { get; }
        int ErrorCode { get; }
        string ReturnValue { get; }
        IReadOnlyList<string> Values { get; }
        IEnumerable<GPMessage> Messages { get; }
        IEnumerable<GPMessage> ErrorMessages { get; }
    }

    /// <summary>A tool's result: the values and messages the tool gave.</summary>
    public class GPResult : IGPResult
    {
        public GPResult(IEnumerable<string> values, IEnumerable<GPMessage> messages = null, bool isCanceled = false)
        {
            Values = (values ?? Enumerable.Empty<string>()).ToList();
            Messages = (messages ?? Enumerable.Empty<GPMessage>()).ToList();
            IsCanceled = isCanceled;
        }
        public bool IsFailed => ErrorMessages.Any() || IsCanceled;
        public bool IsCanceled { get; }
        public int ErrorCode => ErrorMessages.Select(m => m.ErrorCode).FirstOrDefault();
        public string ReturnValue => Values.FirstOrDefault() ?? "";
        public IReadOnlyList<string> Values { get; }
        public IEnumerable<GPMessage> Messages { get; }
        public IEnumerable<GPMessage> ErrorMessages => Messages.Where(m => m.Type == GPMessageType.Error || m.Type == GPMessageType.Abort);
    }

    /// <summary>
    /// The host's data-management tools on the stand-in's data: a table is named by a layer of the active map
    /// or by "geodatabase path/dataset name".
    /// </summary>
    internal static class HostTools
    {
        private static IGPResult Done(params string[] values) => new GPResult(values);
        private static IGPResult Failed(string message) => new GPResult(null, new[] { new GPMessage(GPMessageType.Error, message, 1) });

        internal static Table FindTable(string name)
        {
            var layer = MapView.Active?.Map.GetLayersAsFlattenedList().OfType<FeatureLayer>().FirstOrDefault(l => l.Name == name);
            if (layer != null) return layer.GetTable();
            var table = MapView.Active?.Map.StandaloneTables.FirstOrDefault(t => t.Name == name);
            if (table != null) return table.GetTable();
            var gdb = new Geodatabase(new FileGeodatabaseConnectionPath(new Uri(System.IO.Path.GetDirectoryName(name), UriKind.RelativeOrAbsolute)));
            return gdb.OpenDataset<Table>(System.IO.Path.GetFileName(name));
        }

        private static FieldType FieldTypeOf(string name)
        {
            switch (name.ToUpperInvariant())
            {
                case "SHORT": return FieldType.SmallInteger;
                case "LONG": return FieldType.Integer;
                case "FLOAT": return FieldType.Single;
                case "DOUBLE": return FieldType.Double;
                case "DATE": return FieldType.Date;
                case "BLOB": return FieldType.Blob;
                case "GUID": return FieldType.GUID;
                default: return FieldType.String;
            }
        }

        private static int Int(IReadOnlyList<string> v, int i) => i < v.Count && int.TryParse(v[i], out var n) ? n : 0;

        /// <summary>in_table, field_name, field_type, field_precision, field_scale, field_length.</summary>
        public static IGPResult AddField(IReadOnlyList<string> v)
        {
            Table table;
            try { table = FindTable(v[0]); }
            catch (GeodatabaseException ex) { return Failed(ex.Message); }
            if (table.FindField(v[1]) >= 0) return Failed("Field " + v[1] + " already exists.");
            table.AddField(new Field(v[1], FieldTypeOf(v[2]), Int(v, 5), Int(v, 3), Int(v, 4)));
            return Done(v[0]);
        }

        /// <summary>Input_Features (";" between them), Output_Folder: one shapefile a table, named after it, with its attribute fields.</summary>
        public static IGPResult FeatureClassToShapefile(IReadOnlyList<string> v)
        {
            var written = new List<string>();
            foreach (var name in v[0].Split(';'))
            {
                if (!(FindTable(name) is FeatureClass featureClass)) return Failed(name + " is no feature class.");
                var fields = featureClass.Fields.Where(f => f.FieldType != FieldType.OID && f.FieldType != FieldType.Geometry && f.FieldType != FieldType.Blob && f.FieldType != FieldType.Raster).ToList();
                var features = featureClass.Rows.Cast<Feature>().Where(f => f.GetShape() != null).Select(f =>
                {
                    var attributes = new NetTopologySuite.Features.AttributesTable();
                    foreach (var field in fields) attributes.Add(field.Name, f[field.Name] ?? (field.FieldType == FieldType.String ? (object)"" : 0));
                    return (NetTopologySuite.Features.IFeature)new NetTopologySuite.Features.Feature(Nts.Of(f.GetShape()), attributes);
                }).ToList();
                var path = System.IO.Path.Combine(v[1], System.IO.Path.GetFileName(name) + ".shp");
                NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures(features, path);
                written.Add(path);
            }
            return Done(written.ToArray());
        }

        /// <summary>
        /// in_raster (a raster layer of the active map, or a path), out_folder, out_base_name, split_method (SIZE_OF_TILE),
        /// format (TIFF), resampling, -, tile_size ("width height" in cells): the raster's file cut with GDAL into tiles
        /// named base name and number from 0, row by row from the top left.
        /// </summary>
        public static IGPResult SplitRaster(IReadOnlyList<string> v)
        {
            var layer = MapView.Active?.Map.GetLayersAsFlattenedList().OfType<RasterLayer>().FirstOrDefault(l => l.Name == v[0]);
            var path = layer?.GetPath() is Uri uri ? (uri.IsAbsoluteUri ? uri.LocalPath : uri.OriginalString) : v[0];
            if (!System.IO.File.Exists(path)) return Failed("Raster not found: " + v[0]);
            var size = v[7].Split(' ').Select(int.Parse).ToArray();
            OSGeo.GDAL.Gdal.AllRegister();
            var tiles = new List<string>();
            using (var source = OSGeo.GDAL.Gdal.Open(path, OSGeo.GDAL.Access.GA_ReadOnly))
            {
                for (int y = 0; y < source.RasterYSize; y += size[1])
                    for (int x = 0; x < source.RasterXSize; x += size[0])
                    {
                        var tile = System.IO.Path.Combine(v[1], v[2] + tiles.Count + ".TIF");
                        var window = new[] { x, y, Math.Min(size[0], source.RasterXSize - x), Math.Min(size[1], source.RasterYSize - y) };
                        using (var options = new OSGeo.GDAL.GDALTranslateOptions(new[] { "-of", "GTiff", "-srcwin" }.Concat(window.Select(n => n.ToString())).ToArray()))
                            OSGeo.GDAL.Gdal.wrapper_GDALTranslate(tile, source, options, null, null).Dispose();
                        tiles.Add(tile);
                    }
            }
            return Done(tiles.ToArray());
        }

        /// <summary>out_folder_path, out_name, out_version: the geodatabase's folder (".gdb" added when missing).</summary>
        public static IGPResult CreateFileGDB(IReadOnlyList<string> v)
        {
            var path = System.IO.Path.Combine(v[0], v[1].EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) ? v[1] : v[1] + ".gdb");
            if (System.IO.Directory.Exists(path)) return Failed("The geodatabase already exists: " + path);
            System.IO.Directory.CreateDirectory(path);
            return Done(path);
        }

        /// <summary>The geodatabase of a path that may end with a feature dataset's name.</summary>
        private static Geodatabase GeodatabaseOf(string path)
        {
            var gdb = path.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) || !System.IO.Path.GetDirectoryName(path).EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) ? path : System.IO.Path.GetDirectoryName(path);
            return new Geodatabase(new FileGeodatabaseConnectionPath(new Uri(gdb, UriKind.RelativeOrAbsolute)));
        }

        /// <summary>out_dataset_path (the geodatabase), out_name, spatial_reference (WKID).</summary>
        public static IGPResult CreateFeatureDataset(IReadOnlyList<string> v)
        {
            GeodatabaseOf(v[0]).Register(new FeatureDataset(v[1], Int(v, 2) == 0 ? null : SpatialReferenceBuilder.CreateSpatialReference(Int(v, 2))));
            return Done(System.IO.Path.Combine(v[0], v[1]));
        }

        /// <summary>Input_Features (";" between them: layers of the active map, their selection when they have one, or paths), Output_Geodatabase (or a feature dataset in it).</summary>
        public static IGPResult FeatureClassToGeodatabase(IReadOnlyList<string> v)
        {
            if (v[1].EndsWith(".gpkg", StringComparison.OrdinalIgnoreCase)) return FeatureClassToGeoPackage(v);
            var target = GeodatabaseOf(v[1]);
            var written = new List<string>();
            foreach (var input in v[0].Split(';'))
            {
                var layer = MapView.Active?.Map.GetLayersAsFlattenedList().OfType<FeatureLayer>().FirstOrDefault(l => l.Name == input);
                FeatureClass source;
                try { source = layer?.GetFeatureClass() ?? (FeatureClass)FindTable(input); }
                catch (GeodatabaseException ex) { return Failed(ex.Message); }
                var name = layer?.Name ?? System.IO.Path.GetFileName(input);
                var copy = new FeatureClass(name, source.ShapeType, source.SpatialReference, source.Fields.Where(f => f.FieldType != FieldType.OID && f.FieldType != FieldType.Geometry), source.HasZ, source.HasM);
                var rows = layer != null && layer.SelectionCount > 0 ? layer.GetSelection().GetObjectIDs() : source.Rows.Select(r => r.GetObjectID()).ToList();
                foreach (var row in source.Rows.Cast<Feature>().Where(r => rows.Contains(r.GetObjectID())))
                    copy.CreateFeature(row.GetShape(), copy.Fields.Where(f => f.FieldType != FieldType.OID && f.FieldType != FieldType.Geometry).ToDictionary(f => f.Name, f => row[f.Name]));
                target.Register(copy);
                written.Add(System.IO.Path.Combine(v[1], name));
            }
            return Done(written.ToArray());
        }

        /// <summary>out_database_name, spatial_type (GEOPACKAGE): an empty GeoPackage, made with GDAL.</summary>
        public static IGPResult CreateSQLiteDatabase(IReadOnlyList<string> v)
        {
            if (v.Count > 1 && v[1] != "GEOPACKAGE") return Failed("The host stand-in makes GeoPackages only.");
            OSGeo.OGR.Ogr.RegisterAll();
            OSGeo.OGR.Ogr.GetDriverByName("GPKG").CreateDataSource(v[0], null).Dispose();
            return Done(v[0]);
        }

        /// <summary>The layers (their selection when they have one) written into a GeoPackage with GDAL, through GeoJSON.</summary>
        private static IGPResult FeatureClassToGeoPackage(IReadOnlyList<string> v)
        {
            OSGeo.OGR.Ogr.RegisterAll();
            var written = new List<string>();
            using (var geopackage = OSGeo.OGR.Ogr.Open(v[1], 1))
                foreach (var input in v[0].Split(';'))
                {
                    var layer = MapView.Active?.Map.GetLayersAsFlattenedList().OfType<FeatureLayer>().FirstOrDefault(l => l.Name == input);
                    if (layer == null) return Failed("Layer not found: " + input);
                    var featureClass = layer.GetFeatureClass();
                    var fields = featureClass.Fields.Where(f => f.FieldType != FieldType.OID && f.FieldType != FieldType.Geometry && f.FieldType != FieldType.Blob && f.FieldType != FieldType.Raster).ToList();
                    var ids = layer.SelectionCount > 0 ? new HashSet<long>(layer.GetSelection().GetObjectIDs()) : null;
                    var json = new System.Text.StringBuilder("{\"type\":\"FeatureCollection\",\"crs\":{\"type\":\"name\",\"properties\":{\"name\":\"EPSG:" + featureClass.SpatialReference?.Wkid + "\"}},\"features\":[");
                    var first = true;
                    foreach (Feature feature in featureClass.Rows)
                    {
                        if (feature.GetShape() == null || (ids != null && !ids.Contains(feature.GetObjectID()))) continue;
                        json.Append(first ? "" : ",").Append("{\"type\":\"Feature\",\"geometry\":").Append(GeoJson(Nts.Of(feature.GetShape()))).Append(",\"properties\":{");
                        json.Append(string.Join(",", fields.Select(f => Newtonsoft.Json.JsonConvert.SerializeObject(f.Name) + ":" + Newtonsoft.Json.JsonConvert.SerializeObject(feature[f.Name])))).Append("}}");
                        first = false;
                    }
                    json.Append("]}");
                    var geojson = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".geojson");
                    System.IO.File.WriteAllText(geojson, json.ToString());
                    using (var source = OSGeo.OGR.Ogr.Open(geojson, 0))
                        geopackage.CopyLayer(source.GetLayerByIndex(0), layer.Name, null);
                    System.IO.File.Delete(geojson);
                    written.Add(v[1] + "/" + layer.Name);
                }
            return Done(written.ToArray());
        }

        private static string GeoJson(NetTopologySuite.Geometries.Geometry g)
        {
            string C(NetTopologySuite.Geometries.Coordinate c) => "[" + c.X.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + "," + c.Y.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + "]";
            string Cs(IEnumerable<NetTopologySuite.Geometries.Coordinate> cs) => "[" + string.Join(",", cs.Select(C)) + "]";
            string Rings(NetTopologySuite.Geometries.Polygon p) => "[" + string.Join(",", new[] { p.Shell }.Concat(p.Holes).Select(r => Cs(r.Coordinates))) + "]";
            switch (g)
            {
                case NetTopologySuite.Geometries.Point p: return "{\"type\":\"Point\",\"coordinates\":" + C(p.Coordinate) + "}";
                case NetTopologySuite.Geometries.MultiLineString m: return "{\"type\":\"MultiLineString\",\"coordinates\":[" + string.Join(",", m.Geometries.Select(l => Cs(l.Coordinates))) + "]}";
                case NetTopologySuite.Geometries.MultiPolygon m: return "{\"type\":\"MultiPolygon\",\"coordinates\":[" + string.Join(",", m.Geometries.Cast<NetTopologySuite.Geometries.Polygon>().Select(Rings)) + "]}";
                default: throw new NotSupportedException(g.GeometryType);
            }
        }

        /// <summary>
        /// in_map (the active map), output_file, ..., extent, ..., title: a zip holding the package's mobile
        /// geodatabase (p20/tempandroid.geodatabase, SQLite: one table a layer with its features' JSON shape and
        /// attributes, and GDB_ServiceItems describing each layer, read only) and its map (p20/map.mmap, JSON).
        /// </summary>
        public static IGPResult CreateMobileMapPackage(IReadOnlyList<string> v)
        {
            var map = MapView.Active?.Map;
            if (map == null || map.Name != v[0]) return Failed("Map not found: " + v[0]);
            var layers = map.GetLayersAsFlattenedList().OfType<FeatureLayer>().ToList();
            var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "mmpk_" + Guid.NewGuid().ToString("N"));
            System.IO.Directory.CreateDirectory(System.IO.Path.Combine(folder, "p20"));
            var geodatabase = System.IO.Path.Combine(folder, "p20", "tempandroid.geodatabase");
            using (var connection = new System.Data.SQLite.SQLiteConnection("Data Source=" + geodatabase))
            {
                connection.Open();
                void Execute(string sql, params (string, object)[] parameters)
                {
                    using (var command = new System.Data.SQLite.SQLiteCommand(sql, connection))
                    {
                        foreach (var (name, value) in parameters) command.Parameters.AddWithValue(name, value ?? DBNull.Value);
                        command.ExecuteNonQuery();
                    }
                }
                Execute("CREATE TABLE GDB_ServiceItems (DatasetName TEXT, ItemType INTEGER, ItemInfo TEXT)");
                foreach (var layer in layers)
                {
                    var featureClass = layer.GetFeatureClass();
                    var fields = featureClass.Fields.Where(f => f.FieldType != FieldType.OID && f.FieldType != FieldType.Geometry).ToList();
                    Execute("INSERT INTO GDB_ServiceItems VALUES (@name, 0, @info)", ("@name", layer.Name),
                            ("@info", "{\"name\":\"" + layer.Name + "\",\"geometryType\":\"" + layer.ShapeType + "\",\"capabilities\":\"Query\"}"));
                    Execute($"CREATE TABLE \"{layer.Name}\" (OBJECTID INTEGER PRIMARY KEY, SHAPE TEXT" + string.Concat(fields.Select(f => $", \"{f.Name}\""))+ ")");
                    foreach (Feature feature in featureClass.Rows)
                        Execute($"INSERT INTO \"{layer.Name}\" VALUES (@oid, @shape" + string.Concat(fields.Select((f, i) => ", @f" + i)) + ")",
                                new[] { ("@oid", (object)feature.GetObjectID()), ("@shape", feature.GetShape()?.ToJson()) }.Concat(fields.Select((f, i) => ("@f" + i, feature[f.Name]))).ToArray());
                }
            }
            System.IO.File.WriteAllText(System.IO.Path.Combine(folder, "p20", "map.mmap"),
                "{\"map\":\"" + map.Name + "\",\"extent\":\"" + (v.Count > 4 ? v[4] : "") + "\",\"layers\":[" + string.Join(",", layers.Select(l => "\"" + l.Name + "\"")) + "]}");
            if (System.IO.File.Exists(v[1])) System.IO.File.Delete(v[1]);
            System.IO.Compression.ZipFile.CreateFromDirectory(folder, v[1]);
            System.IO.Directory.Delete(folder, true);
            return Done(v[1]);
        }

        /// <summary>out_path, out_name, geometry_type, template, has_m, has_z, spatial_reference (WKID).</summary>
        public static IGPResult CreateFeatureclass(IReadOnlyList<string> v)
        {
            if (!Enum.TryParse<GeometryType>(v[2], true, out var type)) return Failed("Unknown geometry type " + v[2]);
            var sr = Int(v, 6) == 0 ? null : SpatialReferenceBuilder.CreateSpatialReference(Int(v, 6));
            var gdb = new Geodatabase(new FileGeodatabaseConnectionPath(new Uri(v[0], UriKind.RelativeOrAbsolute)));
            gdb.Register(new FeatureClass(v[1], type, sr, new List<Field>(), v.Count > 5 && v[5] == "ENABLED", v.Count > 4 && v[4] == "ENABLED"));
            return Done(System.IO.Path.Combine(v[0], v[1]));
        }
    }

    /// <summary>The stand-in's shapes as NetTopologySuite geometries.</summary>
    internal static class Nts
    {
        private static readonly NetTopologySuite.Geometries.GeometryFactory Factory = new NetTopologySuite.Geometries.GeometryFactory();
        private static NetTopologySuite.Geometries.Coordinate[] Coordinates(IEnumerable<MapPoint> points) => points.Select(p => new NetTopologySuite.Geometries.Coordinate(p.X, p.Y)).ToArray();

        public static NetTopologySuite.Geometries.Geometry Of(ArcGIS.Core.Geometry.Geometry g)
        {
            switch (g)
            {
                case MapPoint p: return Factory.CreatePoint(new NetTopologySuite.Geometries.Coordinate(p.X, p.Y));
                case Polygon polygon:
                    return Factory.CreateMultiPolygon(Enumerable.Range(0, polygon.PartCount).Where(polygon.IsExteriorRing)
                        .Select(i => Factory.CreatePolygon(Coordinates(polygon.Parts[i].Select(s => s.StartPoint).Concat(new[] { polygon.Parts[i].Last().EndPoint })))).ToArray());
                case Polyline line:
                    return Factory.CreateMultiLineString(Enumerable.Range(0, line.PartCount)
                        .Select(i => Factory.CreateLineString(Coordinates(line.Parts[i].Select(s => s.StartPoint).Concat(new[] { line.Parts[i].Last().EndPoint })))).ToArray());
                default: throw new NotSupportedException("The host stand-in exports points, lines and polygons.");
            }
        }
    }

    public static class Geoprocessing
    {
        /// <summary>Host's part: the tools this host can run, by name ("toolbox.Tool" or "Tool_toolbox"), given their value array and environments.</summary>
        public static IDictionary<string, Func<IReadOnlyList<string>, IReadOnlyList<KeyValuePair<string, string>>, IGPResult>> Tools { get; }
            = new Dictionary<string, Func<IReadOnlyList<string>, IReadOnlyList<KeyValuePair<string, string>>, IGPResult>>(StringComparer.OrdinalIgnoreCase)
            {
                ["management.AddField"] = (v, e) => HostTools.AddField(v),
                ["management.CreateFeatureclass"] = (v, e) => HostTools.CreateFeatureclass(v),
                ["conversion.FeatureClassToShapefile"] = (v, e) => HostTools.FeatureClassToShapefile(v),
                ["management.SplitRaster"] = (v, e) => HostTools.SplitRaster(v),
                ["management.CreateFileGDB"] = (v, e) => HostTools.CreateFileGDB(v),
                ["management.CreateFeatureDataset"] = (v, e) => HostTools.CreateFeatureDataset(v),
                ["conversion.FeatureClassToGeodatabase"] = (v, e) => HostTools.FeatureClassToGeodatabase(v),
                ["management.CreateMobileMapPackage"] = (v, e) => HostTools.CreateMobileMapPackage(v),
                ["management.CreateSQLiteDatabase"] = (v, e) => HostTools.CreateSQLiteDatabase(v),
            };

        public static IReadOnlyList<string> MakeValueArray(params object[] args) => args.Select(ValueText).ToList();

        private static string ValueText(object a)
        {
            switch (a)
            {
                case null: return "";
                case string s: return s;
                case Layer l: return l.Name;
                case SpatialReference sr: return sr.Wkid.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case ArcGIS.Core.Geometry.Geometry g: return g.ToJson();
                case System.Collections.IEnumerable e: return string.Join(";", e.Cast<object>().Select(ValueText));
                case IFormattable f: return f.ToString(null, System.Globalization.CultureInfo.InvariantCulture);
                default: return a.ToString();
            }
        }

        public static IReadOnlyList<KeyValuePair<string, string>> MakeEnvironmentArray(object outputCoordinateSystem = null, object extent = null, object workspace = null,
            object overwriteoutput = null, object scratchWorkspace = null, object cellSize = null, object compression = null, object pyramid = null, object rasterStatistics = null,
            object resamplingMethod = null, object tileSize = null, object nodata = null, object geographicTransformations = null, object outputZFlag = null, object outputMFlag = null,
            object environment16 = null, object environment17 = null, object environment18 = null, object environment19 = null, object environment20 = null,
            object environment21 = null, object environment22 = null, object environment23 = null, object environment24 = null, object environment25 = null,
            object environment26 = null, object environment27 = null, object environment28 = null, object environment29 = null, object environment30 = null,
            object environment31 = null, object environment32 = null, object environment33 = null, object environment34 = null)
        {
            var env = new List<KeyValuePair<string, string>>();
            void Add(string k, object v) { if (v != null) env.Add(new KeyValuePair<string, string>(k, ValueText(v))); }
            Add("outputCoordinateSystem", outputCoordinateSystem); Add("extent", extent); Add("workspace", workspace); Add("overwriteoutput", overwriteoutput);
            Add("scratchWorkspace", scratchWorkspace); Add("cellSize", cellSize); Add("compression", compression); Add("pyramid", pyramid);
            Add("rasterStatistics", rasterStatistics); Add("resamplingMethod", resamplingMethod); Add("tileSize", tileSize); Add("nodata", nodata);
            Add("geographicTransformations", geographicTransformations); Add("outputZFlag", outputZFlag); Add("outputMFlag", outputMFlag);
            // Environments past these are kept under their position, which is all the stand-in knows of them.
            var more = new[] { environment16, environment17, environment18, environment19, environment20, environment21, environment22, environment23, environment24, environment25,
                               environment26, environment27, environment28, environment29, environment30, environment31, environment32, environment33, environment34 };
            for (int i = 0; i < more.Length; i++) Add("environment" + (i + 16), more[i]);
            return env;
        }

        public static Task<IGPResult> ExecuteToolAsync(string toolPath, IEnumerable<string> values, IEnumerable<KeyValuePair<string, string>> environments = null,
            CancelableProgressor progressor = null, GPExecuteToolFlags flags = GPExecuteToolFlags.Default)
        {
            var args = (values ?? Enumerable.Empty<string>()).ToList();
            var env = (environments ?? Enumerable.Empty<KeyValuePair<string, string>>()).ToList();
            if (!Tools.TryGetValue(toolPath, out var tool))
                return Task.FromResult<IGPResult>(new GPResult(null, new[] { new GPMessage(GPMessageType.Error, "Tool not available in this host: " + toolPath, 999999) }));
            return Task.Run(() => tool(args, env));
        }

        /// <summary>The host would show the tool's dialog; the stand-in has none.</summary>
        public static void OpenToolDialog(string toolPath, IEnumerable<string> values, IEnumerable<KeyValuePair<string, string>> environments = null, bool newTab = false, object callback = null) { }
    }
}

namespace ArcGIS.Desktop.Editing
{
    using ArcGIS.Desktop.Core;

    /// <summary>Edits queued and then applied together: creates features in a layer's feature class.</summary>
    public class EditOperation
    {
        private readonly List<Action> _edits = new List<Action>();
        public string Name { get; set; }
        public bool ShowModalMessageAfterFailure { get; set; } = true;
        public bool ShowProgressor { get; set; }
        public string ErrorMessage { get; private set; } = "";
        public bool IsEmpty => _edits.Count == 0;
        public bool IsSucceeded { get; private set; }

        public void Create(MapMember layer, ArcGIS.Core.Geometry.Geometry geometry, IDictionary<string, object> attributes = null)
            => _edits.Add(() => ((FeatureLayer)layer).GetFeatureClass().CreateFeature(geometry, attributes));

        public void Create(MapMember layer, IDictionary<string, object> attributes)
            => Create(layer, attributes.Where(a => a.Value is ArcGIS.Core.Geometry.Geometry).Select(a => (ArcGIS.Core.Geometry.Geometry)a.Value).FirstOrDefault(),
                      attributes.Where(a => !(a.Value is ArcGIS.Core.Geometry.Geometry)).ToDictionary(a => a.Key, a => a.Value));

        public void Modify(Row row, string fieldName, object value) => _edits.Add(() => row[fieldName] = value);
        public void Delete(MapMember layer, long oid) => _edits.Add(() => ((FeatureLayer)layer).GetFeatureClass().Search(new QueryFilter { ObjectIDs = new[] { oid } }).Let(c => { while (c.MoveNext()) c.Current.Delete(); }));

        public bool Execute()
        {
            try { foreach (var e in _edits) e(); IsSucceeded = true; Project.Current?.MarkEdited(); }
            catch (Exception ex) { ErrorMessage = ex.Message; IsSucceeded = false; }
            _edits.Clear();
            return IsSucceeded;
        }

        public Task<bool> ExecuteAsync() => QueuedTask.Run(() => Execute());
    }

    internal static class Extensions
    {
        public static void Let<T>(this T value, Action<T> action) => action(value);
    }
}

namespace ArcGIS.Desktop.Catalog
{
    using ArcGIS.Desktop.Core;

    /// <summary>Filter ids of the host's browse dialogs.</summary>
    public static class ItemFilters
    {
        public const string Folders = "esri_browseDialogFilters_folders";
        public const string Workspaces = "esri_browseDialogFilters_workspaces_all";
        public const string Geodatabases = "esri_browseDialogFilters_geodatabases";
    }

    /// <summary>The host's browse dialog. The stand-in has no user to browse: it shows nothing and returns no choice.</summary>
    public class OpenItemDialog
    {
        public string Title { get; set; }
        public string InitialLocation { get; set; }
        public bool MultiSelect { get; set; }
        public string Filter { get; set; }
        public IEnumerable<Item> Items { get; private set; } = new List<Item>();
        public bool? ShowDialog() => false;
    }

    /// <summary>The host's save dialog; like the browse dialog, it returns no choice.</summary>
    public class SaveItemDialog
    {
        public string Title { get; set; }
        public string InitialLocation { get; set; }
        public string DefaultExt { get; set; }
        public string Filter { get; set; }
        public bool OverwritePrompt { get; set; }
        public string FilePath { get; set; }
        public bool? ShowDialog() => false;
    }
}
namespace ArcGIS.Desktop.Internal.CatalogControls { internal static class InternalCatalogControls { } }
