// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// the features of a server's answer as the sync agents hand them to the cache engine, and as the
// engine writes them into a data package.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace ESRI.ArcGIS.Mobile
{
    internal static class CoreServerData
    {
        /// <summary>
        /// From the start index: a count (Int32), then for each feature its id (Int32), whether it
        /// is removed (Boolean) and, when it is not, for each field in order whether it has a value
        /// (Boolean) and the value (Int16, Int32, Single or Double as the field's type says, a date
        /// as an OLE Automation Double, text, guids and global ids as strings, blobs as a length and
        /// bytes), then the geometry as a length (0 for none) and the core's geometry bytes. Strings
        /// are written as the cache classes write them to the server: their UTF-16 byte count plus
        /// one as a 7-bit encoded number (0 for null), then the bytes. The
        /// ids of removed features go to the list given; the other features are returned.
        /// </summary>
        internal static List<CoreFeature> ReadFeatures(CoreLayer layer, byte[] data, int start, List<int> removed)
        {
            List<CoreFeature> features = new List<CoreFeature>();
            using (ServerReader reader = new ServerReader(new MemoryStream(data, start, data.Length - start)))
            {
                int count = reader.ReadInt32();
                for (int i = 0; i < count; i++)
                {
                    int fid = reader.ReadInt32();
                    if (reader.ReadBoolean())
                    {
                        removed.Add(fid);
                        continue;
                    }
                    CoreFeature feature = new CoreFeature(layer, fid);
                    for (int f = 0; f < layer.Schema.Fields.Count; f++)
                    {
                        if (reader.ReadBoolean())
                        {
                            feature.Values[f] = ReadValue(reader, layer.Schema.Fields[f].NativeType);
                        }
                    }
                    int length = reader.ReadInt32();
                    feature.Geometry = length == 0 ? null : CoreGeometry.FromBytes(reader.ReadBytes(length));
                    features.Add(feature);
                }
            }
            return features;
        }

        /// <summary>
        /// Writes features, then the ids of removed ones, in the form ReadFeatures reads.
        /// </summary>
        internal static void WriteFeatures(Stream stream, CoreLayer layer, IEnumerable<CoreFeature> features, IEnumerable<int> removed)
        {
            List<CoreFeature> kept = features.ToList();
            List<int> removedIds = removed.ToList();
            // Strings as the cache classes write them to the server.
            BinaryWriter writer = new FeatureCaching.Synchronization.ServerBinaryWriter(stream, FeatureCaching.CacheVersion.Version100);
            writer.Write(kept.Count + removedIds.Count);
            foreach (CoreFeature feature in kept)
            {
                writer.Write(feature.Fid);
                writer.Write(false);
                for (int f = 0; f < layer.Schema.Fields.Count; f++)
                {
                    object value = f == layer.Schema.FidIndex ? feature.Fid : feature.Values[f];
                    writer.Write(value != null && value != DBNull.Value);
                    if (value != null && value != DBNull.Value)
                    {
                        WriteValue(writer, layer.Schema.Fields[f].NativeType, value);
                    }
                }
                byte[] geometry = feature.Geometry == null ? new byte[0] : feature.Geometry.ToBytes();
                writer.Write(geometry.Length);
                writer.Write(geometry);
            }
            foreach (int fid in removedIds)
            {
                writer.Write(fid);
                writer.Write(true);
            }
            writer.Flush();
        }

        private static void WriteValue(BinaryWriter writer, NativeFieldType type, object value)
        {
            switch (type)
            {
                case NativeFieldType.Int16:
                    writer.Write(Convert.ToInt16(value, CultureInfo.InvariantCulture));
                    break;
                case NativeFieldType.Int32:
                case NativeFieldType.Oid:
                    writer.Write(Convert.ToInt32(value, CultureInfo.InvariantCulture));
                    break;
                case NativeFieldType.Single:
                    writer.Write(Convert.ToSingle(value, CultureInfo.InvariantCulture));
                    break;
                case NativeFieldType.Double:
                    writer.Write(Convert.ToDouble(value, CultureInfo.InvariantCulture));
                    break;
                case NativeFieldType.Date:
                case NativeFieldType.DateTime:
                    writer.Write(Convert.ToDateTime(value, CultureInfo.InvariantCulture).ToOADate());
                    break;
                case NativeFieldType.Blob:
                case NativeFieldType.Raster:
                    byte[] data = (byte[])CoreValues.ToStored(type, value);
                    writer.Write(data.Length);
                    writer.Write(data);
                    break;
                default:
                    writer.Write((string)CoreValues.ToStored(type, value));
                    break;
            }
        }

        private sealed class ServerReader : BinaryReader
        {
            public ServerReader(Stream stream)
                : base(stream, Encoding.Unicode)
            {
            }

            public override string ReadString()
            {
                int length = Read7BitEncodedInt();
                return length == 0 ? null : Encoding.Unicode.GetString(ReadBytes(length - 1));
            }
        }

        private static object ReadValue(BinaryReader reader, NativeFieldType type)
        {
            switch (type)
            {
                case NativeFieldType.Int16:
                    return reader.ReadInt16();
                case NativeFieldType.Int32:
                case NativeFieldType.Oid:
                    return reader.ReadInt32();
                case NativeFieldType.Single:
                    return reader.ReadSingle();
                case NativeFieldType.Double:
                    return reader.ReadDouble();
                case NativeFieldType.Date:
                case NativeFieldType.DateTime:
                    return DateTime.FromOADate(reader.ReadDouble());
                case NativeFieldType.Blob:
                case NativeFieldType.Raster:
                    return CoreValues.FromStored(type, reader.ReadBytes(reader.ReadInt32()));
                default:
                    return CoreValues.FromStored(type, reader.ReadString());
            }
        }
    }
}
