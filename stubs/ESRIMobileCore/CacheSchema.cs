// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// the schema of a cache, as the cache folder keeps it in MapSchema.bin (JSON text) and as the
// server stand-in sends it when a cache is created.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using Newtonsoft.Json;

namespace ESRI.ArcGIS.Mobile
{
    internal sealed class CacheSchema
    {
        public string MapName = string.Empty;
        /// <summary>The coordinate system as WKT.</summary>
        public string CoordinateSystem = string.Empty;
        public int UnitFactoryCode;
        public double[] FullExtent;
        public double[] InitialExtent;
        public int BackgroundColor = unchecked((int)0xFFFFFFFF);
        public int Version = (int)CacheVersion.Version100;
        public long Checksum;
        public double XOrigin;
        public double YOrigin;
        public double XYScale = 1000;
        public List<WorkspaceSchema> Workspaces = new List<WorkspaceSchema>();
        public List<GeoTransformationData> GeoTransformations = new List<GeoTransformationData>();
        public List<LayerSchema> Layers = new List<LayerSchema>();

        internal const string FileName = "MapSchema.bin";

        internal static CacheSchema Parse(byte[] data)
        {
            CacheSchema schema;
            using (StreamReader reader = new StreamReader(new MemoryStream(data), Encoding.UTF8, true))
            {
                schema = JsonConvert.DeserializeObject<CacheSchema>(reader.ReadToEnd());
            }
            if (schema == null || schema.Layers == null)
            {
                throw new InvalidDataException("The cache schema holds no layers.");
            }
            foreach (LayerSchema layer in schema.Layers)
            {
                layer.Normalize();
            }
            return schema;
        }

        internal byte[] ToBytes()
        {
            return Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(this, Formatting.Indented));
        }

        internal static Envelope ToEnvelope(double[] extent)
        {
            return extent == null || extent.Length < 4 ? new Envelope() : new Envelope(extent[0], extent[1], extent[2], extent[3]);
        }

        internal static double[] FromEnvelope(Envelope extent)
        {
            return extent == null || extent.IsEmpty ? null : new[] { extent.XMin, extent.YMin, extent.XMax, extent.YMax };
        }

        internal static void Copy(double[] extent, Envelope target)
        {
            if (target == null)
            {
                return;
            }
            Envelope source = ToEnvelope(extent);
            if (source.IsEmpty)
            {
                target.SetEmpty();
            }
            else
            {
                target.Initialize(source);
            }
        }
    }

    internal sealed class WorkspaceSchema
    {
        public string Name = string.Empty;
        public string VersionName = string.Empty;
        public string FactoryId = string.Empty;
        public string ConnectionString = string.Empty;
        public Dictionary<string, string> Properties = new Dictionary<string, string>();
    }

    internal sealed class GeoTransformationData
    {
        public string Name = string.Empty;
        public int Type;
        public bool Forward = true;
        public double[] Parameters = new double[0];
    }

    internal sealed class LayerSchema
    {
        public int Id;
        public string Name = string.Empty;
        public string FeatureClassName = string.Empty;
        public int LayerType;
        public int GeometryType = (int)Geometries.GeometryType.Point;
        public int EditingType = 3;
        public bool IsVersioned;
        public string VersionName = string.Empty;
        public short Transparency;
        public bool Visible = true;
        public double MinScale;
        public double MaxScale;
        public double[] Extent;
        public string DefinitionExpression = string.Empty;
        public string DisplayField = string.Empty;
        public string FidField = "OBJECTID";
        public string GlobalIdField = string.Empty;
        public string GeometryField = "SHAPE";
        public string SubtypeField = string.Empty;
        public int WorkspaceId;
        public bool HasAttachments;
        public List<FieldData> Fields = new List<FieldData>();
        public List<CodedValueData> Subtypes = new List<CodedValueData>();
        public RendererData Renderer;
        public List<string> LabelGroups = new List<string>();
        /// <summary>A raster layer's size in pixels at its own resolution.</summary>
        public int RasterWidth;
        public int RasterHeight;

        /// <summary>
        /// Fills what a schema may leave out (the feature id field) and puts the feature id last
        /// of the fields, where the 9.3 classes read it (the 10.x ones find it by name).
        /// </summary>
        internal void Normalize()
        {
            if (Fields == null)
            {
                Fields = new List<FieldData>();
            }
            int fidIndex = IndexOf(FidField);
            FieldData fid = fidIndex < 0 ? new FieldData { Name = FidField, Type = (int)NativeFieldType.Oid, Editable = false, Nullable = false } : Fields[fidIndex];
            if (fidIndex >= 0)
            {
                Fields.RemoveAt(fidIndex);
            }
            Fields.Add(fid);
            if (Subtypes == null)
            {
                Subtypes = new List<CodedValueData>();
            }
            if (Renderer != null)
            {
                Renderer.Layer = this;
            }
        }

        internal int IndexOf(string fieldName)
        {
            if (string.IsNullOrEmpty(fieldName))
            {
                return -1;
            }
            return Fields.FindIndex(f => string.Equals(f.Name, fieldName, StringComparison.OrdinalIgnoreCase));
        }

        internal int FidIndex
        {
            get { return IndexOf(FidField); }
        }

        internal int GlobalIdIndex
        {
            get { return IndexOf(GlobalIdField); }
        }

        internal int SubtypeIndex
        {
            get { return IndexOf(SubtypeField); }
        }
    }

    internal sealed class FieldData
    {
        public string Name = string.Empty;
        public string Alias = string.Empty;
        public int Type = (int)NativeFieldType.String;
        public bool Editable = true;
        public bool Nullable = true;
        public int Length;
        public object Default;
        /// <summary>Defaults by subtype, in the order of the subtypes.</summary>
        public List<object> SubtypeDefaults;
        /// <summary>Domains by subtype, in the order of the subtypes (one when there are none).</summary>
        public List<DomainData> Domains = new List<DomainData>();

        internal NativeFieldType NativeType
        {
            get { return (NativeFieldType)Type; }
        }
    }

    internal sealed class DomainData
    {
        public string Name = string.Empty;
        public int Type = (int)DomainType.CodedDomain;
        public List<CodedValueData> CodedValues = new List<CodedValueData>();
        public object MinValue;
        public object MaxValue;
    }

    internal sealed class CodedValueData
    {
        public object Code;
        public string Name = string.Empty;
    }

    internal sealed class RendererData
    {
        public int Type = (int)RendererType.Simple;
        public List<SymbolData> Symbols = new List<SymbolData>();
        public List<string> Fields = new List<string>();
        public string FieldDelimiter = ",";
        /// <summary>Unique values: the key of each value and the index of its symbol.</summary>
        public List<KeyValuePair<string, int>> Keys = new List<KeyValuePair<string, int>>();
        public int DefaultSymbol = -1;
        /// <summary>Class breaks: the lowest value and the upper value of each class.</summary>
        public double MinValue;
        public List<double> Breaks = new List<double>();

        /// <summary>The layer the renderer draws, whose fields it names.</summary>
        [JsonIgnore]
        internal LayerSchema Layer;
    }

    internal sealed class SymbolData
    {
        public string Label = string.Empty;
        public List<PaintOpData> PaintOps = new List<PaintOpData>();
    }

    internal sealed class PaintOpData
    {
        public int Type = (int)PaintOpType.Fill;
        public int Color = unchecked((int)0xFF000000);
        public float Size = 1;
        public string FaceName = "Arial";
        public bool Bold;
        public bool Italic;
        public bool Underline;
        public bool Strikeout;
        /// <summary>A marker's picture as PNG bytes.</summary>
        public byte[] Image;
        public int AnchorX;
        public int AnchorY;
    }
}
