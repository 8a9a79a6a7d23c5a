// Stand-in for the desktop GIS host SDK's data access (ArcGIS.Core.Data): in-memory tables and feature
// classes whose rows hold the values and shapes put in them, cursors over those rows, selections and
// geodatabases that hand back the datasets registered in them.
using System;
using System.Collections.Generic;
using System.Linq;
using ArcGIS.Core.Geometry;

namespace ArcGIS.Core.Data
{
    public enum FieldType { SmallInteger, Integer, Single, Double, String, Date, OID, Geometry, Blob, Raster, GUID, GlobalID, XML, BigInteger, DateOnly, TimeOnly, TimestampOffset }

    public class Field
    {
        public Field(string name, FieldType type, int length = 0, int precision = 0, int scale = 0, string aliasName = null)
        { Name = name; FieldType = type; Length = length; Precision = precision; Scale = scale; AliasName = aliasName ?? name; }
        public string Name { get; }
        public string AliasName { get; }
        public FieldType FieldType { get; }
        public int Length { get; }
        public int Precision { get; }
        public int Scale { get; }
        public bool IsNullable { get; set; } = true;
        public bool IsEditable => FieldType != FieldType.OID && FieldType != FieldType.GlobalID;
    }

    public abstract class Dataset : IDisposable
    {
        protected Dataset(string name) { Name = name; }
        internal string Name { get; }
        public string GetName() => Name;
        public Datastore Datastore { get; internal set; }
        public Datastore GetDatastore() => Datastore;
        public virtual void Dispose() { }
    }

    public class Definition : IDisposable
    {
        internal Definition(string name) { Name = name; }
        internal string Name { get; }
        public string GetName() => Name;
        public void Dispose() { }
    }

    public class TableDefinition : Definition
    {
        internal readonly Table Table;
        internal TableDefinition(Table table) : base(table.GetName()) { Table = table; }
        public IReadOnlyList<Field> GetFields() => Table.Fields;
        public int FindField(string name) => Table.FindField(name);
        public string GetObjectIDField() => Table.Fields.FirstOrDefault(f => f.FieldType == FieldType.OID)?.Name ?? "";
        /// <summary>
        /// Gives the table's name, because tables carry no separate alias in this stub; the real
        /// GetAliasName returns the alias, which can differ from the name.
        /// </summary>
        public string GetAliasName() => Table.GetName();
    }

    public class FeatureClassDefinition : TableDefinition
    {
        internal FeatureClassDefinition(FeatureClass fc) : base(fc) { }
        private FeatureClass FC => (FeatureClass)Table;
        public GeometryType GetShapeType() => FC.ShapeType;
        public SpatialReference GetSpatialReference() => FC.SpatialReference;
        public string GetShapeField() => Table.Fields.FirstOrDefault(f => f.FieldType == FieldType.Geometry)?.Name ?? "SHAPE";
        public bool HasZ() => FC.HasZ;
        public bool HasM() => FC.HasM;
        public Envelope GetExtent() => FC.GetExtent();
    }

    public class FeatureDatasetDefinition : Definition
    {
        internal FeatureDatasetDefinition(string name, SpatialReference sr) : base(name) { SpatialReference = sr; }
        private SpatialReference SpatialReference { get; }
        public SpatialReference GetSpatialReference() => SpatialReference;
    }

    public class Table : Dataset
    {
        internal readonly List<Field> Fields;
        internal readonly List<Row> Rows = new List<Row>();
        private long _nextOid = 1;

        /// <summary>A table with the given fields; an OBJECTID field is added first when none is given.</summary>
        public Table(string name, IEnumerable<Field> fields) : base(name)
        {
            Fields = fields.ToList();
            if (!Fields.Any(f => f.FieldType == FieldType.OID)) Fields.Insert(0, new Field("OBJECTID", FieldType.OID));
        }

        public virtual TableDefinition GetDefinition() => new TableDefinition(this);
        internal int FindField(string name) => Fields.FindIndex(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        public long GetCount(QueryFilter filter = null) => Filter(filter).Count();
        public Table GetTable() => this;

        /// <summary>
        /// useRecyclingCursor is ignored. The cursor walks a list of matching rows taken at this
        /// call, with a distinct row object for each, whereas a real recycling cursor reuses one
        /// row object. The filter's sub-fields and output spatial reference also have no effect
        /// here.
        /// </summary>
        public RowCursor Search(QueryFilter filter = null, bool useRecyclingCursor = true) => new RowCursor(Filter(filter).ToList());

        /// <summary>
        /// The selection type and option are ignored, so every matching row is selected. With the
        /// real SelectionOption, OnlyOne selects a single row and Empty selects none.
        /// </summary>
        public Selection Select(QueryFilter filter = null, SelectionType type = SelectionType.ObjectID, SelectionOption option = SelectionOption.Normal)
            => new Selection(this, Filter(filter).Select(r => r.GetObjectID()));

        public RowBuffer CreateRowBuffer() => new RowBuffer(this);

        public Row CreateRow(RowBuffer buffer)
        {
            var row = NewRow();
            if (buffer != null) for (int i = 0; i < Fields.Count; i++) if (Fields[i].FieldType != FieldType.OID) row.Values[i] = buffer.Values[i];
            Rows.Add(row);
            return row;
        }

        internal virtual Row NewRow()
        {
            var row = new Row(this);
            row.Values[Fields.FindIndex(f => f.FieldType == FieldType.OID)] = _nextOid++;
            return row;
        }

        /// <summary>Rows in the filter's object ids (all when none); a where clause is not evaluated by the stand-in.</summary>
        internal IEnumerable<Row> Filter(QueryFilter filter)
        {
            IEnumerable<Row> rows = Rows;
            if (filter?.ObjectIDs != null && filter.ObjectIDs.Count > 0)
            {
                var ids = new HashSet<long>(filter.ObjectIDs);
                rows = rows.Where(r => ids.Contains(r.GetObjectID()));
            }
            // Only an intersect test is made, whatever the filter's SpatialRelationship says. The
            // real search applies Contains, Within and the other relationships as asked.
            if (filter is SpatialQueryFilter sf && sf.FilterGeometry != null && this is FeatureClass)
                rows = rows.Where(r => ((Feature)r).GetShape() is ArcGIS.Core.Geometry.Geometry g && g.Extent.Intersects(sf.FilterGeometry.Extent) && GeometryEngine.Instance.Intersects(g, sf.FilterGeometry));
            return rows;
        }

        internal void Remove(Row row) => Rows.Remove(row);

        /// <summary>Adds a field at the end; the rows get an empty value for it.</summary>
        internal void AddField(Field field)
        {
            Fields.Add(field);
            foreach (var row in Rows) Array.Resize(ref row.Values, Fields.Count);
        }
    }

    public class FeatureClass : Table
    {
        internal readonly GeometryType ShapeType;
        internal readonly SpatialReference SpatialReference;
        internal readonly bool HasZ, HasM;

        /// <summary>A feature class of one shape type; OBJECTID and SHAPE fields are added when not given.</summary>
        public FeatureClass(string name, GeometryType shapeType, SpatialReference sr, IEnumerable<Field> fields, bool hasZ = false, bool hasM = false)
            : base(name, fields)
        {
            ShapeType = shapeType; SpatialReference = sr; HasZ = hasZ; HasM = hasM;
            if (!Fields.Any(f => f.FieldType == FieldType.Geometry)) Fields.Insert(1, new Field("SHAPE", FieldType.Geometry));
        }

        public new FeatureClassDefinition GetDefinition() => new FeatureClassDefinition(this);
        public Envelope GetExtent()
        {
            var shapes = Rows.Select(r => ((Feature)r).GetShape()).Where(g => g != null && !g.IsEmpty).Select(g => g.Extent).ToList();
            return shapes.Count == 0 ? null : shapes.Aggregate((a, b) => a.Union(b));
        }
        internal override Row NewRow()
        {
            var f = new Feature(this);
            f.Values[Fields.FindIndex(x => x.FieldType == FieldType.OID)] = (long)(Rows.Count == 0 ? 1 : Rows.Max(r => r.GetObjectID()) + 1);
            return f;
        }
        public Feature CreateFeature(ArcGIS.Core.Geometry.Geometry shape, IDictionary<string, object> attributes = null)
        {
            var buffer = CreateRowBuffer();
            buffer[((FeatureClassDefinition)GetDefinition()).GetShapeField()] = shape;
            if (attributes != null) foreach (var kv in attributes) buffer[kv.Key] = kv.Value;
            return (Feature)CreateRow(buffer);
        }
    }

    public class RowBuffer : IDisposable
    {
        internal readonly Table Table;
        internal object[] Values;
        internal RowBuffer(Table table) { Table = table; Values = new object[table.Fields.Count]; }
        public object this[int index] { get => Values[index]; set => Values[index] = value; }
        public object this[string name]
        {
            get => Values[Index(name)];
            set => Values[Index(name)] = value;
        }
        private int Index(string name)
        {
            int i = Table.FindField(name);
            if (i < 0) throw new ArgumentException("Field not found: " + name);
            return i;
        }
        public IReadOnlyList<Field> GetFields() => Table.Fields;
        public int FindField(string name) => Table.FindField(name);
        public void Dispose() { }
    }

    public class Row : RowBuffer
    {
        internal Row(Table table) : base(table) { }
        public long GetObjectID() => Convert.ToInt64(Values[Table.Fields.FindIndex(f => f.FieldType == FieldType.OID)]);
        public Table GetTable() => Table;
        /// <summary>
        /// Gives the current value, because this stub keeps no copy of a row's values from before
        /// an edit; the real GetOriginalValue returns the value the row had before it was changed.
        /// </summary>
        public object GetOriginalValue(int index) => Values[index];
        /// <summary>
        /// Does nothing here, because a value set on a row is already in the table's list; the real
        /// Store writes the row's edits to the datastore.
        /// </summary>
        public void Store() { }
        public void Delete() => Table.Remove(this);
    }

    public class Feature : Row
    {
        internal Feature(FeatureClass fc) : base(fc) { }
        private int ShapeIndex => Table.Fields.FindIndex(f => f.FieldType == FieldType.Geometry);
        public ArcGIS.Core.Geometry.Geometry GetShape() => (ArcGIS.Core.Geometry.Geometry)Values[ShapeIndex];
        public void SetShape(ArcGIS.Core.Geometry.Geometry shape) => Values[ShapeIndex] = shape;
    }

    public class RowCursor : IDisposable
    {
        private readonly List<Row> _rows;
        private int _index = -1;
        internal RowCursor(List<Row> rows) { _rows = rows; }
        public bool MoveNext() => ++_index < _rows.Count;
        public Row Current => _index >= 0 && _index < _rows.Count ? _rows[_index] : null;
        public void Dispose() { }
    }

    public enum SelectionType { ObjectID, OnlyOneObjectID }
    public enum SelectionOption { Normal, OnlyOne, Empty }
    public enum SpatialRelationship { Intersects, Contains, Within, Touches, Overlaps, Crosses, EnvelopeIntersects, IndexIntersects }

    public class QueryFilter
    {
        public string WhereClause { get; set; } = "";
        public string SubFields { get; set; } = "*";
        public string PrefixClause { get; set; } = "";
        public string PostfixClause { get; set; } = "";
        public IReadOnlyList<long> ObjectIDs { get; set; }
        public SpatialReference OutputSpatialReference { get; set; }
    }

    public class SpatialQueryFilter : QueryFilter
    {
        public ArcGIS.Core.Geometry.Geometry FilterGeometry { get; set; }
        public SpatialRelationship SpatialRelationship { get; set; } = SpatialRelationship.Intersects;
    }

    public class Selection : IDisposable
    {
        private readonly Table _table;
        private readonly List<long> _ids;
        public Selection(Table table, IEnumerable<long> objectIds) { _table = table; _ids = objectIds.ToList(); }
        public long GetCount() => _ids.Count;
        public IReadOnlyList<long> GetObjectIDs() => _ids;
        public RowCursor Search(QueryFilter filter = null, bool useRecyclingCursor = true)
        {
            var ids = new HashSet<long>(_ids);
            return new RowCursor(_table.Filter(filter).Where(r => ids.Contains(r.GetObjectID())).ToList());
        }
        public Table GetTable() => _table;
        public void Dispose() { }
    }

    public abstract class Datastore : IDisposable
    {
        public abstract Uri GetPath();
        public virtual void Dispose() { }
    }

    public class FileGeodatabaseConnectionPath
    {
        public FileGeodatabaseConnectionPath(Uri path) { Path = path; }
        public Uri Path { get; }
    }

    public class FeatureDataset : Dataset
    {
        private readonly SpatialReference _sr;
        public FeatureDataset(string name, SpatialReference sr) : base(name) { _sr = sr; }
        public FeatureDatasetDefinition GetDefinition() => new FeatureDatasetDefinition(Name, _sr);
        /// <summary>A dataset of the geodatabase this feature dataset belongs to (the stand-in does not nest them).</summary>
        public T OpenDataset<T>(string name) where T : Dataset => ((Geodatabase)Datastore).OpenDataset<T>(name);
    }

    /// <summary>A geodatabase of the stand-in: the datasets registered under one path, kept for the process.</summary>
    public class Geodatabase : Datastore
    {
        private static readonly Dictionary<string, List<Dataset>> Stores = new Dictionary<string, List<Dataset>>(StringComparer.OrdinalIgnoreCase);
        private readonly Uri _path;
        private readonly List<Dataset> _datasets;

        public Geodatabase(FileGeodatabaseConnectionPath connectionPath)
        {
            _path = connectionPath.Path;
            var key = _path.IsAbsoluteUri ? _path.LocalPath : _path.OriginalString;
            // Nothing on disk is opened. A path seen before, compared without case, gets the same
            // dataset list, and a new path gets an empty one. The real Geodatabase throws when no
            // geodatabase is found at the path.
            if (!Stores.TryGetValue(key, out _datasets)) Stores[key] = _datasets = new List<Dataset>();
        }

        public override Uri GetPath() => _path;

        public void Register(Dataset dataset) { dataset.Datastore = this; _datasets.RemoveAll(d => d.GetName() == dataset.GetName()); _datasets.Add(dataset); }

        public T OpenDataset<T>(string name) where T : Dataset
        {
            var ds = _datasets.OfType<T>().FirstOrDefault(d => string.Equals(d.GetName(), name, StringComparison.OrdinalIgnoreCase));
            if (ds == null) throw new GeodatabaseTableException("Dataset not found: " + name);
            return ds;
        }

        /// <summary>A query table over the query's table (the stand-in reads the one table named in Tables; no join or where clause).</summary>
        public Table OpenQueryTable(QueryTableDescription description) => OpenDataset<Table>(description.QueryDef.Tables.Split(',')[0].Trim());

        public IReadOnlyList<T> GetDefinitions<T>() where T : Definition
        {
            var defs = new List<Definition>();
            foreach (var d in _datasets)
            {
                if (d is FeatureClass fc) defs.Add(fc.GetDefinition());
                else if (d is Table t) defs.Add(t.GetDefinition());
                else if (d is FeatureDataset fd) defs.Add(fd.GetDefinition());
            }
            return defs.OfType<T>().ToList();
        }
    }

    public class QueryDef
    {
        public string Tables { get; set; } = "";
        public string SubFields { get; set; } = "*";
        public string WhereClause { get; set; } = "";
    }

    public class QueryTableDescription
    {
        public QueryTableDescription(QueryDef queryDef) { QueryDef = queryDef; }
        public QueryDef QueryDef { get; }
        public string Name { get; set; }
    }

    public class GeodatabaseException : Exception { public GeodatabaseException(string message) : base(message) { } }
    public class GeodatabaseTableException : GeodatabaseException { public GeodatabaseTableException(string message) : base(message) { } }
}

namespace ArcGIS.Core.Data.Raster
{
    public enum RasterPixelType { U1, U2, U4, U8, S8, U16, S16, U32, S32, F32, F64, CHAR, CSHORT, CINT, CFLOAT, CDOUBLE }

    /// <summary>A raster's properties as the stand-in holds them (no pixels are read).</summary>
    public class Raster : IDisposable
    {
        public Raster(int width, int height, int bandCount, RasterPixelType pixelType, ArcGIS.Core.Geometry.Envelope extent)
        { Width = width; Height = height; BandCount = bandCount; PixelType = pixelType; Extent = extent; }
        private int Width { get; }
        private int Height { get; }
        private int BandCount { get; }
        private RasterPixelType PixelType { get; }
        private ArcGIS.Core.Geometry.Envelope Extent { get; }
        public int GetWidth() => Width;
        public int GetHeight() => Height;
        public int GetBandCount() => BandCount;
        public RasterPixelType GetPixelType() => PixelType;
        public ArcGIS.Core.Geometry.Envelope GetExtent() => Extent;
        public SpatialReference GetSpatialReference() => Extent?.SpatialReference;
        public Tuple<double, double> GetMeanCellSize() => Tuple.Create(Extent.Width / Width, Extent.Height / Height);
        public void Dispose() { }
    }
}
