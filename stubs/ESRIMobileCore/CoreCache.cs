// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// the cache engine. A cache folder holds MapSchema.bin (the schema, see CacheSchema) and
// MobileCache.db, a SQLite database with, for each layer, its features (current versions with
// their edit state), the original versions of edited features and the attachments.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.FeatureCaching;

namespace ESRI.ArcGIS.Mobile
{
    internal sealed class CoreCache
    {
        internal const string DatabaseName = "MobileCache.db";

        internal readonly NativeMethods.AttachmentDeleteHandler AttachmentDeleted;
        internal string StoragePath;
        internal CacheSchema Schema;
        internal SQLiteConnection Connection;
        internal readonly List<CoreLayer> Layers = new List<CoreLayer>();

        internal CoreCache(NativeMethods.AttachmentDeleteHandler attachmentDeleted)
        {
            AttachmentDeleted = attachmentDeleted;
        }

        internal bool IsOpen
        {
            get { return Connection != null; }
        }

        /// <summary>
        /// Writes a new cache: the schema file and an empty database.
        /// </summary>
        internal void Initialize(string storagePath, CacheSchema schema)
        {
            Directory.CreateDirectory(storagePath);
            File.WriteAllBytes(Path.Combine(storagePath, CacheSchema.FileName), schema.ToBytes());
            string database = Path.Combine(storagePath, DatabaseName);
            if (File.Exists(database))
            {
                File.Delete(database);
            }
            Open(storagePath);
            Close();
        }

        internal OpenResult Open(string storagePath)
        {
            string schemaFile = Path.Combine(storagePath ?? string.Empty, CacheSchema.FileName);
            if (!File.Exists(schemaFile))
            {
                return OpenResult.FileNotFound;
            }
            CacheSchema schema;
            try
            {
                schema = CacheSchema.Parse(File.ReadAllBytes(schemaFile));
            }
            catch (Exception)
            {
                return OpenResult.Failure;
            }
            if (schema.Version < (int)NativeMethods.GetMinimumImplementedVersion() || schema.Version > (int)NativeMethods.GetMaximumImplementedVersion())
            {
                return OpenResult.InvalidVersion;
            }
            SQLiteConnection connection = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = Path.Combine(storagePath, DatabaseName) }.ToString());
            try
            {
                connection.Open();
            }
            catch (Exception)
            {
                connection.Dispose();
                return OpenResult.Failure;
            }
            StoragePath = storagePath;
            Schema = schema;
            Connection = connection;
            Execute("CREATE TABLE IF NOT EXISTS Meta (Name TEXT PRIMARY KEY, Value BLOB)");
            Layers.Clear();
            foreach (LayerSchema layer in schema.Layers)
            {
                CoreLayer coreLayer = new CoreLayer(this, layer);
                coreLayer.CreateTables();
                Layers.Add(coreLayer);
            }
            return OpenResult.Success;
        }

        internal void Close()
        {
            lock (Sync)
            {
                if (Connection != null)
                {
                    Connection.Dispose();
                    Connection = null;
                }
                Layers.Clear();
            }
        }

        /// <summary>
        /// Writes the schema back, after a change to what it holds (a version name).
        /// </summary>
        internal void SaveSchema()
        {
            File.WriteAllBytes(Path.Combine(StoragePath, CacheSchema.FileName), Schema.ToBytes());
        }

        internal bool IsEmpty
        {
            get { return Layers.All(layer => layer.Count(EditState.Current) == 0); }
        }

        internal CoreLayer Layer(int id)
        {
            return Layers.FirstOrDefault(layer => layer.Schema.Id == id);
        }

        internal CoreLayer Layer(string name)
        {
            return Layers.FirstOrDefault(layer => string.Equals(layer.Schema.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        #region SQL

        internal SQLiteCommand Command(string sql, params object[] values)
        {
            SQLiteCommand command = Connection.CreateCommand();
            command.CommandText = sql;
            for (int i = 0; i < values.Length; i++)
            {
                command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            }
            return command;
        }

        /// <summary>
        /// The cache is used from the transaction thread of the classes and from the caller's;
        /// one statement (or transaction) at a time holds the database.
        /// </summary>
        internal readonly object Sync = new object();

        internal int Execute(string sql, params object[] values)
        {
            lock (Sync)
            using (SQLiteCommand command = Command(sql, values))
            {
                return command.ExecuteNonQuery();
            }
        }

        internal object Scalar(string sql, params object[] values)
        {
            lock (Sync)
            using (SQLiteCommand command = Command(sql, values))
            {
                object value = command.ExecuteScalar();
                return value == DBNull.Value ? null : value;
            }
        }

        internal byte[] GetMeta(string name)
        {
            return Scalar("SELECT Value FROM Meta WHERE Name = @p0", name) as byte[];
        }

        internal void SetMeta(string name, byte[] value)
        {
            if (value == null)
            {
                Execute("DELETE FROM Meta WHERE Name = @p0", name);
            }
            else
            {
                Execute("INSERT OR REPLACE INTO Meta (Name, Value) VALUES (@p0, @p1)", name, value);
            }
        }

        /// <summary>
        /// Runs the work in one database transaction.
        /// </summary>
        internal T InTransaction<T>(Func<T> work)
        {
            lock (Sync)
            using (SQLiteTransaction transaction = Connection.BeginTransaction())
            {
                T result = work();
                transaction.Commit();
                return result;
            }
        }

        #endregion
    }

    /// <summary>
    /// A geometry as the core holds it: the part sizes and the x,y pairs.
    /// </summary>
    internal sealed class CoreGeometry
    {
        internal GeometryType Type;
        internal int[] Parts = new int[0];
        internal double[] Xy = new double[0];

        internal int PointCount
        {
            get { return Xy.Length / 2; }
        }

        internal Envelope Extent
        {
            get
            {
                Envelope extent = new Envelope();
                for (int i = 0; i + 1 < Xy.Length; i += 2)
                {
                    extent.Union(new Coordinate(Xy[i], Xy[i + 1]));
                }
                return extent;
            }
        }

        internal byte[] ToBytes()
        {
            using (MemoryStream stream = new MemoryStream())
            using (BinaryWriter writer = new BinaryWriter(stream))
            {
                writer.Write((int)Type);
                writer.Write(Parts.Length);
                foreach (int part in Parts)
                {
                    writer.Write(part);
                }
                writer.Write(Xy.Length);
                foreach (double value in Xy)
                {
                    writer.Write(value);
                }
                writer.Flush();
                return stream.ToArray();
            }
        }

        internal static CoreGeometry FromBytes(byte[] data)
        {
            if (data == null || data.Length < 12)
            {
                return null;
            }
            using (BinaryReader reader = new BinaryReader(new MemoryStream(data)))
            {
                CoreGeometry geometry = new CoreGeometry { Type = (GeometryType)reader.ReadInt32() };
                geometry.Parts = new int[reader.ReadInt32()];
                for (int i = 0; i < geometry.Parts.Length; i++)
                {
                    geometry.Parts[i] = reader.ReadInt32();
                }
                geometry.Xy = new double[reader.ReadInt32()];
                for (int i = 0; i < geometry.Xy.Length; i++)
                {
                    geometry.Xy[i] = reader.ReadDouble();
                }
                return geometry;
            }
        }

        internal CoreGeometry Clone()
        {
            return new CoreGeometry { Type = Type, Parts = (int[])Parts.Clone(), Xy = (double[])Xy.Clone() };
        }
    }

    /// <summary>
    /// A value with the field type it was made for.
    /// </summary>
    internal sealed class CoreAttribute
    {
        internal NativeFieldType Type;
        internal object Value;
    }

    /// <summary>
    /// A feature read from a layer, or one being built or changed (a mutable feature).
    /// </summary>
    internal sealed class CoreFeature
    {
        internal CoreLayer Layer;
        internal int Fid;
        internal EditState State = EditState.NotDefined;
        internal object[] Values;
        internal CoreGeometry Geometry;
        internal bool GeometryChanged;
        internal bool[] Changed;

        internal CoreFeature(CoreLayer layer, int fid)
        {
            Layer = layer;
            Fid = fid;
            Values = new object[layer.Schema.Fields.Count];
            Changed = new bool[Values.Length];
            for (int i = 0; i < Values.Length; i++)
            {
                Values[i] = DBNull.Value;
            }
            int fidIndex = layer.Schema.FidIndex;
            if (fidIndex >= 0)
            {
                Values[fidIndex] = fid;
            }
        }

        internal CoreFeature Copy()
        {
            CoreFeature copy = new CoreFeature(Layer, Fid) { State = State, Geometry = Geometry == null ? null : Geometry.Clone() };
            Array.Copy(Values, copy.Values, Values.Length);
            return copy;
        }

        /// <summary>
        /// A checksum of the values and the geometry, to tell whether a feature changed.
        /// </summary>
        internal uint Checksum
        {
            get
            {
                uint hash = 2166136261;
                StringBuilder text = new StringBuilder();
                foreach (object value in Values)
                {
                    text.Append(Convert.ToString(value, CultureInfo.InvariantCulture)).Append('\u0001');
                }
                foreach (byte b in Encoding.UTF8.GetBytes(text.ToString()).Concat(Geometry == null ? new byte[0] : Geometry.ToBytes()))
                {
                    hash = (hash ^ b) * 16777619;
                }
                return hash;
            }
        }
    }

    internal sealed class CoreFeatureReader
    {
        internal CoreLayer Layer;
        internal List<CoreFeature> Features;
        internal int Position = -1;

        internal CoreFeature Current
        {
            get { return Position >= 0 && Position < Features.Count ? Features[Position] : null; }
        }
    }

    /// <summary>
    /// Edits gathered by a reader or a table and written to the layer at once.
    /// </summary>
    internal sealed class CoreFeatureWriter
    {
        internal CoreLayer Layer;
        internal readonly List<KeyValuePair<EditState, CoreFeature>> Edits = new List<KeyValuePair<EditState, CoreFeature>>();
    }

    internal sealed class CoreAttachment
    {
        internal int Id;
        internal int FeatureId;
        internal object[] Values;
    }

    internal sealed class CoreAttachmentReader
    {
        internal List<CoreAttachment> Attachments;
        internal int Position = -1;
    }

    /// <summary>
    /// Pieces of data stored under a key (a blob of a feature being built), until an attribute
    /// takes them.
    /// </summary>
    internal static class CoreBlobs
    {
        private static readonly Dictionary<long, byte[]> Blobs = new Dictionary<long, byte[]>();
        private static long _last;

        internal static long Store(byte[] data)
        {
            lock (Blobs)
            {
                Blobs[++_last] = data;
                return _last;
            }
        }

        internal static byte[] Take(long key)
        {
            lock (Blobs)
            {
                byte[] data;
                if (Blobs.TryGetValue(key, out data))
                {
                    Blobs.Remove(key);
                }
                return data;
            }
        }
    }

    internal static class CoreValues
    {
        private const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";

        /// <summary>
        /// The value as the database column keeps it.
        /// </summary>
        internal static object ToStored(NativeFieldType type, object value)
        {
            if (value == null || value == DBNull.Value)
            {
                return DBNull.Value;
            }
            switch (type)
            {
                case NativeFieldType.Int16:
                case NativeFieldType.Int32:
                case NativeFieldType.Oid:
                    return Convert.ToInt64(value, CultureInfo.InvariantCulture);
                case NativeFieldType.Single:
                case NativeFieldType.Double:
                    return Convert.ToDouble(value, CultureInfo.InvariantCulture);
                case NativeFieldType.Date:
                case NativeFieldType.DateTime:
                    DateTime date = value is double ? DateTime.FromOADate((double)value) : Convert.ToDateTime(value, CultureInfo.InvariantCulture);
                    return date.ToString(DateFormat, CultureInfo.InvariantCulture);
                case NativeFieldType.Guid:
                case NativeFieldType.GlobalID:
                    string text = value.ToString().Trim('{', '}').ToUpperInvariant();
                    return "{" + text + "}";
                case NativeFieldType.Blob:
                    return value as byte[] ?? (object)DBNull.Value;
                case NativeFieldType.Raster:
                    Bitmap bitmap = value as Bitmap;
                    if (bitmap == null)
                    {
                        return value as byte[] ?? (object)DBNull.Value;
                    }
                    using (MemoryStream stream = new MemoryStream())
                    {
                        bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                        return stream.ToArray();
                    }
                default:
                    return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// The value as the callers read it, from what the column keeps.
        /// </summary>
        internal static object FromStored(NativeFieldType type, object value)
        {
            if (value == null || value == DBNull.Value)
            {
                return DBNull.Value;
            }
            switch (type)
            {
                case NativeFieldType.Int16:
                    return Convert.ToInt16(value, CultureInfo.InvariantCulture);
                case NativeFieldType.Int32:
                case NativeFieldType.Oid:
                    return Convert.ToInt32(value, CultureInfo.InvariantCulture);
                case NativeFieldType.Single:
                    return Convert.ToSingle(value, CultureInfo.InvariantCulture);
                case NativeFieldType.Double:
                    return Convert.ToDouble(value, CultureInfo.InvariantCulture);
                case NativeFieldType.Date:
                case NativeFieldType.DateTime:
                    string text = value as string;
                    if (text != null)
                    {
                        return DateTime.ParseExact(text, DateFormat, CultureInfo.InvariantCulture);
                    }
                    return Convert.ToDateTime(value, CultureInfo.InvariantCulture);
                case NativeFieldType.Guid:
                    return new Guid(value.ToString());
                case NativeFieldType.GlobalID:
                    return new GlobalId(value.ToString());
                case NativeFieldType.Blob:
                    return value as byte[] ?? (object)DBNull.Value;
                case NativeFieldType.Raster:
                    byte[] data = value as byte[];
                    return data == null ? (object)DBNull.Value : new Bitmap(new MemoryStream(data));
                default:
                    return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        internal static string SqlType(NativeFieldType type)
        {
            switch (type)
            {
                case NativeFieldType.Int16:
                case NativeFieldType.Int32:
                case NativeFieldType.Oid:
                    return "INTEGER";
                case NativeFieldType.Single:
                case NativeFieldType.Double:
                    return "REAL";
                case NativeFieldType.Blob:
                case NativeFieldType.Raster:
                    return "BLOB";
                default:
                    return "TEXT";
            }
        }
    }
}
