// Stand-in for the ArcGIS Server REST services: the mobile service Field/Parcels/MapServer/MobileServer,
// the binary protocol the 9.3 cache classes (MobileServiceConnection and the sync agents) post to.
// It serves the same poles as the feature service. The schema it sends, and the features of a
// download, are in the forms the cache engine stand-in of ESRI.ArcGIS.Mobile reads (its
// MapSchema.bin JSON and its server data); the requests and the answers to uploads are in the
// forms the cache classes write and read.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace ArcGISServer
{
    public sealed partial class LocalArcGISServer
    {
        private const string MobileServicePath = "Field/Parcels/MapServer/MobileServer";

        private const byte GetSchema = 0;
        private const byte DownloadFeatures = 9;
        private const byte UploadFeatures = 14;
        private const byte GetFeatureCount = 15;

        /// <summary>The field types of the cache engine, as the requests give them.</summary>
        private const byte TypeInt16 = 0, TypeInt32 = 1, TypeSingle = 2, TypeDouble = 3, TypeString = 4, TypeDate = 5, TypeOid = 6, TypeGeometry = 7, TypeBlob = 8, TypeRaster = 9, TypeGuid = 10, TypeGlobalId = 11;

        private const string Wgs84 = "GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";

        /// <summary>The mobile service of the open server.</summary>
        public string MobileServiceUrl
        {
            get { return RestUrl + "/services/" + MobileServicePath; }
        }

        /// <summary>
        /// Strings as the cache classes write them: the UTF-16 byte count plus one as a 7-bit
        /// encoded number (0 for null), then the bytes.
        /// </summary>
        private sealed class MobileReader : BinaryReader
        {
            public MobileReader(Stream stream) : base(stream, Encoding.Unicode)
            {
            }

            public override string ReadString()
            {
                int length = Read7BitEncodedInt();
                return length == 0 ? null : Encoding.Unicode.GetString(ReadBytes(length - 1));
            }
        }

        private sealed class MobileWriter : BinaryWriter
        {
            public MobileWriter(Stream stream) : base(stream, Encoding.Unicode)
            {
            }

            public override void Write(string value)
            {
                if (value == null)
                {
                    Write((byte)0);
                    return;
                }
                byte[] bytes = Encoding.Unicode.GetBytes(value);
                Write7BitEncodedInt(bytes.Length + 1);
                Write(bytes);
            }
        }

        private byte[] MobileServer(byte[] request)
        {
            lock (_features)
            {
                LoadFeatures();
                using (MobileReader reader = new MobileReader(new MemoryStream(request)))
                using (MemoryStream answer = new MemoryStream())
                using (MobileWriter writer = new MobileWriter(answer))
                {
                    byte code = reader.ReadByte();
                    int version = reader.ReadInt32();
                    if (code == GetSchema)
                    {
                        return Encoding.UTF8.GetBytes(MobileSchema(version));
                    }
                    reader.ReadInt32();
                    reader.ReadString();
                    List<KeyValuePair<string, byte>> fields = null;
                    if (code == DownloadFeatures || code == UploadFeatures)
                    {
                        ReadLayerHeader(reader);
                        fields = ReadFieldMap(reader);
                    }
                    else if (code == GetFeatureCount)
                    {
                        ReadLayerHeader(reader);
                    }
                    else
                    {
                        writer.Write(1);
                        return answer.ToArray();
                    }
                    writer.Write(0);
                    if (code == GetFeatureCount)
                    {
                        double[] area = ReadSpatialFilter(reader);
                        writer.Write(_poles.Count(p => Inside(p, area)));
                    }
                    else if (code == DownloadFeatures)
                    {
                        Download(reader, writer, fields, version);
                    }
                    else
                    {
                        Upload(reader, writer, fields);
                    }
                    writer.Flush();
                    return answer.ToArray();
                }
            }
        }

        /// <summary>
        /// The schema of a cache of the mobile service (the cache engine's JSON): the layer Poles,
        /// its feature id last of the fields.
        /// </summary>
        private static string MobileSchema(int version)
        {
            return "{\"MapName\":\"Parcels\",\"Version\":" + version + ",\"CoordinateSystem\":" + Quote(Wgs84) + ",\"UnitFactoryCode\":9102," +
                "\"FullExtent\":[-117.4,33.9,-117.1,34.1],\"InitialExtent\":[-117.2,34.05,-117.18,34.06]," +
                "\"Workspaces\":[{\"Name\":\"Field\",\"VersionName\":\"\"}]," +
                "\"Layers\":[{\"Id\":0,\"Name\":\"Poles\",\"FeatureClassName\":\"Poles\",\"GeometryType\":1,\"EditingType\":3," +
                "\"Extent\":[-117.4,33.9,-117.1,34.1],\"FidField\":\"OBJECTID\",\"GlobalIdField\":\"GLOBALID\",\"GeometryField\":\"SHAPE\",\"DisplayField\":\"NAME\"," +
                "\"Fields\":[{\"Name\":\"GLOBALID\",\"Type\":11,\"Editable\":false},{\"Name\":\"NAME\",\"Type\":4,\"Length\":20},{\"Name\":\"HEIGHT\",\"Type\":3}," +
                "{\"Name\":\"OBJECTID\",\"Type\":6,\"Editable\":false,\"Nullable\":false}]}]}";
        }

        /// <summary>Version name, workspace (id and name), feature class, definition expression.</summary>
        private static void ReadLayerHeader(MobileReader reader)
        {
            reader.ReadString();
            reader.ReadInt16();
            reader.ReadString();
            reader.ReadString();
            reader.ReadString();
        }

        /// <summary>The layer's columns as the request gives them: name and field type.</summary>
        private static List<KeyValuePair<string, byte>> ReadFieldMap(MobileReader reader)
        {
            int count = reader.ReadInt16();
            List<KeyValuePair<string, byte>> fields = new List<KeyValuePair<string, byte>>();
            for (int i = 0; i < count; i++)
            {
                string name = reader.ReadString();
                fields.Add(new KeyValuePair<string, byte>(name, reader.ReadByte()));
            }
            return fields;
        }

        /// <summary>
        /// The precision (scale and extent), then the filter: its geometry (an envelope is read,
        /// a shape is skipped), relation, where clause and ids. Gives the envelope, null for none.
        /// </summary>
        private static double[] ReadSpatialFilter(MobileReader reader)
        {
            reader.ReadDouble();
            for (int i = 0; i < 4; i++)
            {
                reader.ReadDouble();
            }
            double[] area = null;
            byte tag = reader.ReadByte();
            if (tag == 1)
            {
                area = new[] { reader.ReadDouble(), reader.ReadDouble(), reader.ReadDouble(), reader.ReadDouble() };
            }
            else if (tag == 2)
            {
                reader.ReadBytes(reader.ReadInt32());
            }
            if (tag != 0)
            {
                byte relation = reader.ReadByte();
                if (relation > 9)
                {
                    reader.ReadString();
                }
            }
            reader.ReadString();
            int fids = reader.ReadInt32();
            for (int i = 0; i < fids; i++)
            {
                reader.ReadInt32();
            }
            return area;
        }

        /// <summary>
        /// The poles in the area, and as removed the poles the cache has that the service no longer
        /// has.
        /// </summary>
        private void Download(MobileReader reader, MobileWriter writer, List<KeyValuePair<string, byte>> fields, int version)
        {
            double[] area = ReadSpatialFilter(reader);
            List<int> cached = new List<int>();
            for (int fid = reader.ReadInt32(); fid != -1; fid = reader.ReadInt32())
            {
                reader.ReadUInt32();
                cached.Add(fid);
            }
            if (version < 14)
            {
                writer.Write((byte)0);
            }
            List<Pole> poles = _poles.Where(p => Inside(p, area)).ToList();
            List<int> removed = cached.Where(fid => !_poles.Any(p => p.ObjectId == fid)).ToList();
            writer.Write(poles.Count + removed.Count);
            foreach (int fid in removed)
            {
                writer.Write(fid);
                writer.Write(true);
            }
            foreach (Pole pole in poles)
            {
                writer.Write(pole.ObjectId);
                writer.Write(false);
                foreach (KeyValuePair<string, byte> field in fields.Where(f => f.Value != TypeGeometry))
                {
                    WriteFeatureValue(writer, pole, field);
                }
                // The cache engine's geometry: a point is one part of one x,y pair.
                writer.Write(32);
                writer.Write(1);
                writer.Write(1);
                writer.Write(1);
                writer.Write(2);
                writer.Write(pole.X);
                writer.Write(pole.Y);
            }
        }

        private static void WriteFeatureValue(MobileWriter writer, Pole pole, KeyValuePair<string, byte> field)
        {
            switch (field.Key.ToUpperInvariant())
            {
                case "OBJECTID":
                    writer.Write(true);
                    writer.Write(pole.ObjectId);
                    break;
                case "GLOBALID":
                    writer.Write(true);
                    writer.Write(pole.GlobalId.ToUpperInvariant());
                    break;
                case "NAME":
                    writer.Write(pole.Name != null);
                    if (pole.Name != null)
                    {
                        writer.Write(pole.Name);
                    }
                    break;
                case "HEIGHT":
                    writer.Write(true);
                    writer.Write(pole.Height);
                    break;
                default:
                    writer.Write(false);
                    break;
            }
        }

        /// <summary>
        /// A value of a column as the cache classes send it (see their WriteServerValue).
        /// </summary>
        private static object ReadServerValue(MobileReader reader, byte type)
        {
            switch (type)
            {
                case TypeInt16:
                    short shortValue = reader.ReadInt16();
                    return shortValue == short.MaxValue ? null : (object)shortValue;
                case TypeInt32:
                case TypeOid:
                    int intValue = reader.ReadInt32();
                    return intValue == int.MaxValue ? null : (object)intValue;
                case TypeSingle:
                    float floatValue = reader.ReadSingle();
                    return float.IsNaN(floatValue) ? null : (object)floatValue;
                case TypeDouble:
                case TypeDate:
                    double doubleValue = reader.ReadDouble();
                    return double.IsNaN(doubleValue) ? null : (object)doubleValue;
                case TypeBlob:
                case TypeRaster:
                    return reader.ReadBytes((int)reader.ReadUInt32());
                case TypeGeometry:
                    return ReadPoint(reader.ReadBytes(reader.ReadInt32()));
                default:
                    return reader.ReadString();
            }
        }

        /// <summary>The x and y of a point shape (type 1, then x and y).</summary>
        private static double[] ReadPoint(byte[] shape)
        {
            using (BinaryReader reader = new BinaryReader(new MemoryStream(shape)))
            {
                return reader.ReadInt32() == 1 ? new[] { reader.ReadDouble(), reader.ReadDouble() } : null;
            }
        }

        /// <summary>
        /// The edits of a cache: deleted global ids, modified features (changed columns), added
        /// features (all columns); the answer gives no errors, the deleted global ids, and the
        /// id on the service of each modified and added feature.
        /// </summary>
        private void Upload(MobileReader reader, MobileWriter writer, List<KeyValuePair<string, byte>> fields)
        {
            List<string> deleted = new List<string>();
            int deletedCount = reader.ReadInt32();
            for (int i = 0; i < deletedCount; i++)
            {
                deleted.Add(reader.ReadString());
            }
            Dictionary<string, Dictionary<int, object>> modified = ReadFeatures(reader, fields, true);
            Dictionary<string, Dictionary<int, object>> added = ReadFeatures(reader, fields, false);

            List<KeyValuePair<string, int>> ids = new List<KeyValuePair<string, int>>();
            foreach (KeyValuePair<string, Dictionary<int, object>> feature in modified)
            {
                Pole pole = _poles.FirstOrDefault(p => p.GlobalId == SameGlobalId(feature.Key));
                if (pole != null)
                {
                    Apply(pole, feature.Value, fields);
                    pole.Generation = ++_generation;
                    ids.Add(new KeyValuePair<string, int>(feature.Key, pole.ObjectId));
                }
            }
            foreach (KeyValuePair<string, Dictionary<int, object>> feature in added)
            {
                Pole pole = AddPole(0, 0, null, 0);
                pole.GlobalId = SameGlobalId(feature.Key);
                Apply(pole, feature.Value, fields);
                ids.Add(new KeyValuePair<string, int>(feature.Key, pole.ObjectId));
            }
            foreach (string globalId in deleted)
            {
                _poles.RemoveAll(p => p.GlobalId == SameGlobalId(globalId));
                _removals.Add(new Removal { GlobalId = SameGlobalId(globalId), Generation = ++_generation });
            }

            writer.Write(0);
            writer.Write(deleted.Count);
            foreach (string globalId in deleted)
            {
                writer.Write(globalId);
            }
            writer.Write(ids.Count);
            foreach (KeyValuePair<string, int> id in ids)
            {
                writer.Write(id.Key);
                writer.Write(id.Value);
            }
        }

        /// <summary>
        /// A section of features: their count and, when there are some, the end of their data,
        /// then (at that end) each one's global id and where its data starts. Leaves the reader at
        /// the end of the section.
        /// </summary>
        private static Dictionary<string, Dictionary<int, object>> ReadFeatures(MobileReader reader, List<KeyValuePair<string, byte>> fields, bool changedColumnsOnly)
        {
            Dictionary<string, Dictionary<int, object>> features = new Dictionary<string, Dictionary<int, object>>();
            int count = reader.ReadInt32();
            if (count == 0)
            {
                return features;
            }
            long end = reader.ReadInt64();
            reader.BaseStream.Position = end;
            List<KeyValuePair<string, long>> positions = new List<KeyValuePair<string, long>>();
            for (int i = 0; i < count; i++)
            {
                string globalId = reader.ReadString();
                positions.Add(new KeyValuePair<string, long>(globalId, reader.ReadInt64()));
            }
            long sectionEnd = reader.BaseStream.Position;
            foreach (KeyValuePair<string, long> position in positions)
            {
                reader.BaseStream.Position = position.Value;
                Dictionary<int, object> values = new Dictionary<int, object>();
                if (changedColumnsOnly)
                {
                    for (int column = reader.ReadInt32(); column != -1; column = reader.ReadInt32())
                    {
                        values[column] = ReadServerValue(reader, fields[column].Value);
                    }
                }
                else
                {
                    for (int column = 0; column < fields.Count; column++)
                    {
                        values[column] = ReadServerValue(reader, fields[column].Value);
                    }
                }
                features[position.Key] = values;
            }
            reader.BaseStream.Position = sectionEnd;
            return features;
        }

        private static void Apply(Pole pole, Dictionary<int, object> values, List<KeyValuePair<string, byte>> fields)
        {
            foreach (KeyValuePair<int, object> value in values)
            {
                string name = fields[value.Key].Key.ToUpperInvariant();
                if (fields[value.Key].Value == TypeGeometry && value.Value is double[])
                {
                    pole.X = ((double[])value.Value)[0];
                    pole.Y = ((double[])value.Value)[1];
                }
                else if (name == "NAME")
                {
                    pole.Name = value.Value as string;
                }
                else if (name == "HEIGHT" && value.Value != null)
                {
                    pole.Height = Convert.ToDouble(value.Value);
                }
            }
        }
    }
}
