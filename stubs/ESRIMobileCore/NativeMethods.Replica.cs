// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// the replica entry points the feature service replica manager calls: a cache schema made from the
// layer descriptions of a feature service (REST JSON), and the import of a replica or of the answer
// to a synchronization (JSON: layers with their features and attachments, the results of the edits
// sent up, the edits made on the server, the replica's identity and server generations).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.CoreApi;
using Point = System.Drawing.Point;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ESRI.ArcGIS.Mobile
{
    internal static partial class NativeMethods
    {
        private const int ErrorLayerSchema = 1000;
        private const int ErrorImportFile = 1001;

        private static string StoragePathOf(string path)
        {
            return (path ?? string.Empty).TrimEnd('\\', '/');
        }

        /// <summary>
        /// Writes a cache at the path whose layers are those of the service described in the
        /// files &lt;layersFile&gt;_&lt;id&gt;.json beside it.
        /// </summary>
        internal static void MobileCache_CreateSchema(string storagePath, Envelope extent, Envelope maximumExtent, string layersFile, string coordinateSystem, int unitFactoryCode, int[] layerIds, int layerCount, FromBase64DecoderCallback fromBase64Decoder, UtcToDateTimeCallback utcToDateTime, BitmapDecoderCallback bitmapDecoder, ImportProgressCallback importProgress)
        {
            string path = StoragePathOf(storagePath);
            CacheSchema schema = new CacheSchema
            {
                CoordinateSystem = coordinateSystem ?? string.Empty,
                UnitFactoryCode = unitFactoryCode,
                InitialExtent = CacheSchema.FromEnvelope(extent),
                FullExtent = CacheSchema.FromEnvelope(maximumExtent ?? extent)
            };
            for (int i = 0; i < layerCount; i++)
            {
                string file = Path.Combine(path, layersFile + "_" + layerIds[i].ToString(CultureInfo.InvariantCulture) + ".json");
                try
                {
                    schema.Layers.Add(LayerFromJson(JObject.Parse(File.ReadAllText(file)), layerIds[i], bitmapDecoder));
                }
                catch (Exception e)
                {
                    if (importProgress != null)
                    {
                        importProgress(layerIds[i], -1, 3, 0, ErrorLayerSchema, e.Message, false);
                    }
                    return;
                }
            }
            schema.MapName = schema.Layers.Count > 0 ? schema.Layers[0].Name : string.Empty;
            foreach (LayerSchema layer in schema.Layers)
            {
                layer.Normalize();
            }
            new CoreCache(null).Initialize(path, schema);
        }

        private static LayerSchema LayerFromJson(JObject json, int id, BitmapDecoderCallback bitmapDecoder)
        {
            LayerSchema layer = new LayerSchema
            {
                Id = id,
                Name = (string)json["name"] ?? id.ToString(CultureInfo.InvariantCulture),
                DisplayField = (string)json["displayField"] ?? string.Empty,
                FidField = (string)json["objectIdField"] ?? "OBJECTID",
                GlobalIdField = (string)json["globalIdField"] ?? string.Empty,
                SubtypeField = (string)json["typeIdField"] ?? string.Empty,
                DefinitionExpression = (string)json["definitionExpression"] ?? string.Empty,
                HasAttachments = (bool?)json["hasAttachments"] ?? false,
                MinScale = (double?)json["minScale"] ?? 0,
                MaxScale = (double?)json["maxScale"] ?? 0,
                Extent = ExtentOf(json["extent"] as JObject)
            };
            layer.FeatureClassName = layer.Name;
            switch ((string)json["geometryType"])
            {
                case "esriGeometryMultipoint":
                    layer.GeometryType = (int)GeometryType.Multipoint;
                    break;
                case "esriGeometryPolyline":
                    layer.GeometryType = (int)GeometryType.Polyline;
                    break;
                case "esriGeometryPolygon":
                    layer.GeometryType = (int)GeometryType.Polygon;
                    break;
                default:
                    layer.GeometryType = (int)GeometryType.Point;
                    break;
            }
            string capabilities = (string)json["capabilities"] ?? string.Empty;
            bool editable = capabilities.IndexOf("Create", StringComparison.OrdinalIgnoreCase) >= 0 || capabilities.IndexOf("Update", StringComparison.OrdinalIgnoreCase) >= 0 || capabilities.IndexOf("Editing", StringComparison.OrdinalIgnoreCase) >= 0;
            layer.EditingType = editable ? (int)(EditingType.Editable | EditingType.GeometryEditable) : 0;

            JArray types = json["types"] as JArray ?? new JArray();
            foreach (JObject type in types)
            {
                layer.Subtypes.Add(new CodedValueData { Code = (long?)type["id"] ?? 0, Name = (string)type["name"] ?? string.Empty });
            }
            foreach (JObject fieldJson in (json["fields"] as JArray ?? new JArray()).OfType<JObject>())
            {
                esriFieldType fieldType;
                if (!Enum.TryParse((string)fieldJson["type"], out fieldType) || fieldType == esriFieldType.esriFieldTypeXML)
                {
                    continue;
                }
                if (fieldType == esriFieldType.esriFieldTypeGeometry)
                {
                    layer.GeometryField = (string)fieldJson["name"];
                    continue;
                }
                FieldData field = new FieldData
                {
                    Name = (string)fieldJson["name"],
                    Alias = (string)fieldJson["alias"] ?? string.Empty,
                    Type = (int)fieldType,
                    Length = (int?)fieldJson["length"] ?? 0,
                    Editable = ((bool?)fieldJson["editable"] ?? true) && fieldType != esriFieldType.esriFieldTypeOID && fieldType != esriFieldType.esriFieldTypeGlobalID,
                    Nullable = (bool?)fieldJson["nullable"] ?? true,
                    Default = ValueOf(fieldJson["defaultValue"])
                };
                DomainData domain = DomainFromJson(fieldJson["domain"] as JObject);
                if (types.Count == 0)
                {
                    field.Domains.Add(domain);
                }
                else
                {
                    // Each subtype may give the field another domain and another default.
                    field.SubtypeDefaults = new List<object>();
                    foreach (JObject type in types)
                    {
                        JObject domains = type["domains"] as JObject;
                        JObject subtypeDomain = domains == null ? null : domains[field.Name] as JObject;
                        field.Domains.Add(subtypeDomain == null || (string)subtypeDomain["type"] == "inherited" ? domain : DomainFromJson(subtypeDomain));
                        JObject template = (type["templates"] as JArray ?? new JArray()).OfType<JObject>().FirstOrDefault();
                        JObject attributes = template == null ? null : template.SelectToken("prototype.attributes") as JObject;
                        field.SubtypeDefaults.Add(attributes == null ? field.Default : ValueOf(attributes[field.Name]) ?? field.Default);
                    }
                }
                layer.Fields.Add(field);
            }
            JObject renderer = json.SelectToken("drawingInfo.renderer") as JObject;
            if (renderer != null)
            {
                layer.Renderer = RendererFromJson(renderer, bitmapDecoder);
            }
            return layer;
        }

        private static double[] ExtentOf(JObject json)
        {
            if (json == null || json["xmin"] == null || json["xmin"].Type == JTokenType.Null)
            {
                return null;
            }
            return new[] { (double)json["xmin"], (double)json["ymin"], (double)json["xmax"], (double)json["ymax"] };
        }

        private static object ValueOf(JToken token)
        {
            return token == null || token.Type == JTokenType.Null ? null : ((JValue)token).Value;
        }

        private static DomainData DomainFromJson(JObject json)
        {
            if (json == null)
            {
                return null;
            }
            DomainData domain = new DomainData { Name = (string)json["name"] ?? string.Empty };
            if ((string)json["type"] == "range")
            {
                domain.Type = (int)DomainType.RangeDomain;
                JArray range = json["range"] as JArray;
                domain.MinValue = range == null ? null : ValueOf(range[0]);
                domain.MaxValue = range == null ? null : ValueOf(range[1]);
                return domain;
            }
            foreach (JObject codedValue in (json["codedValues"] as JArray ?? new JArray()).OfType<JObject>())
            {
                domain.CodedValues.Add(new CodedValueData { Code = ValueOf(codedValue["code"]), Name = (string)codedValue["name"] ?? string.Empty });
            }
            return domain;
        }

        private static RendererData RendererFromJson(JObject json, BitmapDecoderCallback bitmapDecoder)
        {
            RendererData renderer = new RendererData();
            switch ((string)json["type"])
            {
                case "uniqueValue":
                    renderer.Type = (int)RendererType.UniqueValue;
                    renderer.FieldDelimiter = (string)json["fieldDelimiter"] ?? ",";
                    foreach (string name in new[] { "field1", "field2", "field3" })
                    {
                        if (!string.IsNullOrEmpty((string)json[name]))
                        {
                            renderer.Fields.Add((string)json[name]);
                        }
                    }
                    foreach (JObject info in (json["uniqueValueInfos"] as JArray ?? new JArray()).OfType<JObject>())
                    {
                        renderer.Keys.Add(new KeyValuePair<string, int>((string)info["value"], renderer.Symbols.Count));
                        renderer.Symbols.Add(SymbolFromJson(info["symbol"] as JObject, (string)info["label"], bitmapDecoder));
                    }
                    if (json["defaultSymbol"] is JObject)
                    {
                        renderer.DefaultSymbol = renderer.Symbols.Count;
                        renderer.Symbols.Add(SymbolFromJson((JObject)json["defaultSymbol"], (string)json["defaultLabel"], bitmapDecoder));
                    }
                    break;
                case "classBreaks":
                    renderer.Type = (int)RendererType.ClassBreak;
                    renderer.Fields.Add((string)json["field"]);
                    renderer.MinValue = (double?)json["minValue"] ?? 0;
                    foreach (JObject info in (json["classBreakInfos"] as JArray ?? new JArray()).OfType<JObject>())
                    {
                        renderer.Breaks.Add((double)info["classMaxValue"]);
                        renderer.Symbols.Add(SymbolFromJson(info["symbol"] as JObject, (string)info["label"], bitmapDecoder));
                    }
                    break;
                default:
                    renderer.Type = (int)RendererType.Simple;
                    renderer.Symbols.Add(SymbolFromJson(json["symbol"] as JObject, (string)json["label"], bitmapDecoder));
                    break;
            }
            return renderer;
        }

        private static int ColorOf(JToken color)
        {
            JArray rgba = color as JArray;
            if (rgba == null || rgba.Count < 3)
            {
                return 0;
            }
            return Color.FromArgb(rgba.Count > 3 ? (int)rgba[3] : 255, (int)rgba[0], (int)rgba[1], (int)rgba[2]).ToArgb();
        }

        /// <summary>
        /// A symbol of the service as paint operations: a fill and its outline, a line, a marker
        /// (with its outline), a picture, a text.
        /// </summary>
        private static SymbolData SymbolFromJson(JObject json, string label, BitmapDecoderCallback bitmapDecoder)
        {
            SymbolData symbol = new SymbolData { Label = label ?? string.Empty };
            if (json == null)
            {
                return symbol;
            }
            JObject outline = json["outline"] as JObject;
            switch ((string)json["type"])
            {
                case "esriSFS":
                    symbol.PaintOps.Add(new PaintOpData { Type = (int)PaintOpType.Fill, Color = ColorOf(json["color"]) });
                    symbol.PaintOps.Add(new PaintOpData { Type = (int)PaintOpType.Stroke, Color = outline == null ? 0 : ColorOf(outline["color"]), Size = outline == null ? 0 : (float?)outline["width"] ?? 1 });
                    break;
                case "esriSLS":
                    symbol.PaintOps.Add(new PaintOpData { Type = (int)PaintOpType.Stroke, Color = ColorOf(json["color"]), Size = (float?)json["width"] ?? 1 });
                    break;
                case "esriSMS":
                    string style = (string)json["style"] ?? string.Empty;
                    symbol.PaintOps.Add(new PaintOpData { Type = (int)(style == "esriSMSSquare" ? PaintOpType.RectangleMarker : PaintOpType.EllipseMarker), Color = ColorOf(json["color"]), Size = (float?)json["size"] ?? 8 });
                    break;
                case "esriPMS":
                    PaintOpData picture = new PaintOpData { Type = (int)PaintOpType.ImageMarker, Size = (float?)json["width"] ?? 16 };
                    symbol.PaintOps.Add(picture);
                    string imageData = (string)json["imageData"];
                    if (!string.IsNullOrEmpty(imageData) && bitmapDecoder != null)
                    {
                        IntPtr handle = CoreHandles.New(picture);
                        try
                        {
                            bitmapDecoder(handle, imageData);
                        }
                        finally
                        {
                            CoreHandles.Release(handle);
                        }
                    }
                    break;
                case "esriTS":
                    JObject font = json["font"] as JObject;
                    symbol.PaintOps.Add(new PaintOpData
                    {
                        Type = (int)PaintOpType.Text,
                        Color = ColorOf(json["color"]),
                        Size = font == null ? 10 : (float?)font["size"] ?? 10,
                        FaceName = font == null ? "Arial" : (string)font["family"] ?? "Arial",
                        Bold = font != null && (string)font["weight"] == "bold",
                        Italic = font != null && (string)font["style"] == "italic",
                        Underline = font != null && (string)font["decoration"] == "underline",
                        Strikeout = font != null && (string)font["decoration"] == "line-through"
                    });
                    break;
            }
            return symbol;
        }

        /// <summary>
        /// The picture of a marker, as 24-bit rows; pixels of the transparent color are left out.
        /// </summary>
        internal static void MobileCache_SetImageMarkerBitmap(IntPtr paintopSchemaHandle, IntPtr scan0, Size size, int stride, int transColor)
        {
            PaintOpData paintOp = CoreHandles.Of<PaintOpData>(paintopSchemaHandle);
            using (Bitmap source = new Bitmap(size.Width, size.Height, stride, PixelFormat.Format24bppRgb, scan0))
            using (Bitmap image = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb))
            using (MemoryStream stream = new MemoryStream())
            {
                using (Graphics graphics = Graphics.FromImage(image))
                using (ImageAttributes attributes = new ImageAttributes())
                {
                    Color transparent = Color.FromArgb(transColor);
                    attributes.SetColorKey(transparent, transparent);
                    graphics.DrawImage(source, new Rectangle(Point.Empty, size), 0, 0, size.Width, size.Height, GraphicsUnit.Pixel, attributes);
                }
                image.Save(stream, ImageFormat.Png);
                paintOp.Image = stream.ToArray();
            }
        }

        /// <summary>
        /// The bytes of a blob value read from the import, stored under a key the attribute takes.
        /// </summary>
        internal static void MobileCache_SetAttributeData(IntPtr featureSourceSyncHandle, byte[] data, int dataCount, ref long attributeKey)
        {
            attributeKey = CoreBlobs.Store(data.Take(dataCount).ToArray());
        }

        #region Import

        private sealed class Import
        {
            internal CoreCache Cache;
            internal FromBase64DecoderCallback FromBase64;
            internal UtcToDateTimeCallback UtcToDateTime;
            internal AttachmentAddedCallback AttachmentAdded;
            internal ImportProgressCallback Progress;

            internal void Report(int layerId, int featureId, esriOperationType operation, esriImportSync direction, bool isAttachment)
            {
                if (Progress != null)
                {
                    Progress(layerId, featureId, (int)operation, (int)direction, 0, null, isAttachment);
                }
            }

            internal void ReportError(int layerId, int featureId, esriImportSync direction, int code, string message, bool isAttachment)
            {
                if (Progress != null)
                {
                    Progress(layerId, featureId, (int)esriOperationType.esriOperationTypeAdd, (int)direction, code, message, isAttachment);
                }
            }
        }

        /// <summary>
        /// Brings a replica (or the answer to a synchronization) into the open cache. The layers
        /// given are those synchronized download only, whose local edits were not sent.
        /// </summary>
        internal static bool MobileCache_ImportFromJson(IntPtr mobileCacheHandle, string importFile, int[] layerIds, int layerCount, FromBase64DecoderCallback fromBase64Decoder, UtcToDateTimeCallback utcToDateTime, AttachmentAddedCallback attachmentAdded, ReplicaInfoChangedCallback replicaInfoChanged, ImportProgressCallback importProgress)
        {
            Import import = new Import { Cache = CacheOf(mobileCacheHandle), FromBase64 = fromBase64Decoder, UtcToDateTime = utcToDateTime, AttachmentAdded = attachmentAdded, Progress = importProgress };
            JObject json;
            try
            {
                json = JObject.Parse(File.ReadAllText(importFile));
            }
            catch (Exception e)
            {
                if (importProgress != null)
                {
                    importProgress(-1, -1, (int)esriOperationType.esriOperationTypeError, 0, ErrorImportFile, e.Message, false);
                }
                return false;
            }
            HashSet<int> downloadOnly = new HashSet<int>((layerIds ?? new int[0]).Take(layerCount));
            import.Cache.InTransaction(delegate
            {
                foreach (JObject result in (json["editResults"] as JArray ?? new JArray()).OfType<JObject>())
                {
                    CoreLayer layer = import.Cache.Layer((int)result["id"]);
                    if (layer != null && !downloadOnly.Contains(layer.Schema.Id))
                    {
                        CommitUploaded(import, layer, result);
                    }
                }
                foreach (JObject layerJson in (json["layers"] as JArray ?? new JArray()).OfType<JObject>())
                {
                    CoreLayer layer = import.Cache.Layer((int)layerJson["id"]);
                    if (layer != null)
                    {
                        ImportFeatures(import, layer, layerJson["features"] as JArray, null, null);
                        ImportAttachments(import, layer, layerJson["attachments"] as JArray, null);
                    }
                }
                foreach (JObject edits in (json["edits"] as JArray ?? new JArray()).OfType<JObject>())
                {
                    CoreLayer layer = import.Cache.Layer((int)edits["id"]);
                    if (layer == null)
                    {
                        continue;
                    }
                    JObject features = edits["features"] as JObject ?? new JObject();
                    ImportFeatures(import, layer, features["adds"] as JArray, features["updates"] as JArray, features["deleteIds"] as JArray);
                    JObject attachments = edits["attachments"] as JObject ?? new JObject();
                    ImportAttachments(import, layer, attachments["adds"] as JArray, attachments["deleteIds"] as JArray);
                }
                return true;
            });
            if (replicaInfoChanged != null && json["replicaID"] != null)
            {
                // The checksum of the device and the replica's area are the caller's to fill in.
                string layerServerGens = (json["layerServerGens"] ?? new JArray()).ToString(Formatting.None);
                replicaInfoChanged("{\"checksum\":{0},\"parentReplicaID\":" + JsonConvert.ToString((string)json["parentReplicaID"] ?? (string)json["replicaID"]) + ",\"replicaID\":" + JsonConvert.ToString((string)json["replicaID"]) + ",\"geometry\":{1},\"layerServerGens\":" + layerServerGens + "}");
            }
            return true;
        }

        /// <summary>
        /// The server's answer to the edits sent up: added features take the ids it gave them,
        /// the edits it took become unedited, and those it refused are reported.
        /// </summary>
        private static void CommitUploaded(Import import, CoreLayer layer, JObject result)
        {
            int id = layer.Schema.Id;
            foreach (string kind in new[] { "addResults", "updateResults", "deleteResults" })
            {
                esriOperationType operation = kind == "addResults" ? esriOperationType.esriOperationTypeAdd : kind == "updateResults" ? esriOperationType.esriOperationTypeUpdate : esriOperationType.esriOperationTypeDelete;
                foreach (JObject item in (result[kind] as JArray ?? new JArray()).OfType<JObject>())
                {
                    CoreFeature local = FindEdited(layer, (string)item["globalId"]);
                    int localFid = local == null ? -1 : local.Fid;
                    if (!((bool?)item["success"] ?? false))
                    {
                        JObject error = item["error"] as JObject;
                        import.ReportError(id, localFid, esriImportSync.esriImportSyncUploaded, error == null ? 1005 : (int?)error["code"] ?? 1005, error == null ? null : (string)error["description"], false);
                        continue;
                    }
                    if (local == null)
                    {
                        continue;
                    }
                    int serverFid = (int?)item["objectId"] ?? localFid;
                    layer.Commit(new[] { localFid }, new[] { serverFid }, 1);
                    import.Report(id, serverFid, operation, esriImportSync.esriImportSyncUploaded, false);
                }
            }
            JObject attachments = result["attachments"] as JObject;
            if (attachments == null)
            {
                return;
            }
            foreach (JObject item in (attachments["addResults"] as JArray ?? new JArray()).OfType<JObject>())
            {
                if ((bool?)item["success"] ?? false)
                {
                    int attachmentId = (int?)item["objectId"] ?? -1;
                    layer.CommitAttachments(new[] { attachmentId }, 1);
                    import.Report(id, attachmentId, esriOperationType.esriOperationTypeAdd, esriImportSync.esriImportSyncUploaded, true);
                }
            }
        }

        private static CoreFeature FindEdited(CoreLayer layer, string globalId)
        {
            if (string.IsNullOrEmpty(globalId) || layer.Schema.GlobalIdIndex < 0)
            {
                return null;
            }
            string stored = (string)CoreValues.ToStored(NativeFieldType.GlobalID, globalId);
            foreach (EditState state in new[] { EditState.Added, EditState.Modified, EditState.Deleted })
            {
                CoreFeature feature = layer.Select(state, null, null, null).FirstOrDefault(f => Equals(CoreValues.ToStored(NativeFieldType.GlobalID, f.Values[layer.Schema.GlobalIdIndex]), stored));
                if (feature != null)
                {
                    return feature;
                }
            }
            return null;
        }

        private static int FidOfGlobalId(CoreLayer layer, string globalId)
        {
            if (layer.Schema.GlobalIdIndex < 0)
            {
                return -1;
            }
            string stored = (string)CoreValues.ToStored(NativeFieldType.GlobalID, globalId);
            string where = "\"" + layer.Schema.GlobalIdField.Replace("\"", "\"\"") + "\" = @w";
            CoreFeature feature = layer.Select(EditState.Original, null, where, null, stored).FirstOrDefault();
            return feature == null ? -1 : feature.Fid;
        }

        private static void ImportFeatures(Import import, CoreLayer layer, JArray adds, JArray updates, JArray deleteIds)
        {
            int id = layer.Schema.Id;
            foreach (JArray list in new[] { adds, updates })
            {
                foreach (JObject featureJson in (list ?? new JArray()).OfType<JObject>())
                {
                    CoreFeature feature = FeatureFromJson(import, layer, featureJson);
                    if (feature == null)
                    {
                        continue;
                    }
                    bool existed = layer.StateOf(feature.Fid) != EditState.NotDefined;
                    layer.SaveOriginal(feature);
                    import.Report(id, feature.Fid, existed ? esriOperationType.esriOperationTypeUpdate : esriOperationType.esriOperationTypeAdd, esriImportSync.esriImportSyncDownloaded, false);
                }
            }
            foreach (JToken globalId in deleteIds ?? new JArray())
            {
                int fid = FidOfGlobalId(layer, (string)globalId);
                if (fid >= 0 && layer.RemoveUnedited(null, null, new[] { fid }).Length > 0)
                {
                    import.Report(id, fid, esriOperationType.esriOperationTypeDelete, esriImportSync.esriImportSyncDownloaded, false);
                }
            }
        }

        private static CoreFeature FeatureFromJson(Import import, CoreLayer layer, JObject json)
        {
            JObject attributes = json["attributes"] as JObject ?? new JObject();
            JToken fidToken = attributes.Properties().FirstOrDefault(p => string.Equals(p.Name, layer.Schema.FidField, StringComparison.OrdinalIgnoreCase))?.Value;
            if (fidToken == null || fidToken.Type == JTokenType.Null)
            {
                return null;
            }
            CoreFeature feature = new CoreFeature(layer, (int)fidToken);
            IntPtr layerHandle = CoreHandles.New(layer);
            try
            {
                foreach (JProperty property in attributes.Properties())
                {
                    int index = layer.Schema.IndexOf(property.Name);
                    if (index < 0 || index == layer.Schema.FidIndex || property.Value.Type == JTokenType.Null)
                    {
                        continue;
                    }
                    feature.Values[index] = AttributeFromJson(import, layerHandle, layer.Schema.Fields[index].NativeType, property.Value);
                }
            }
            finally
            {
                CoreHandles.Release(layerHandle);
            }
            feature.Geometry = GeometryFromJson(json["geometry"] as JObject, (GeometryType)layer.Schema.GeometryType);
            return feature;
        }

        private static object AttributeFromJson(Import import, IntPtr layerHandle, NativeFieldType type, JToken value)
        {
            switch (type)
            {
                case NativeFieldType.Date:
                case NativeFieldType.DateTime:
                    double oaDate = 0;
                    if (import.UtcToDateTime != null)
                    {
                        import.UtcToDateTime((long)value, ref oaDate);
                    }
                    return DateTime.FromOADate(oaDate);
                case NativeFieldType.Blob:
                case NativeFieldType.Raster:
                    long key = 0;
                    if (import.FromBase64 == null)
                    {
                        return DBNull.Value;
                    }
                    import.FromBase64(layerHandle, (string)value, ref key);
                    return CoreValues.FromStored(type, CoreBlobs.Take(key));
                default:
                    return CoreValues.FromStored(type, ((JValue)value).Value);
            }
        }

        /// <summary>
        /// A geometry in the service's JSON (x and y, points, paths or rings).
        /// </summary>
        internal static CoreGeometry GeometryFromJson(JObject json, GeometryType type)
        {
            if (json == null)
            {
                return null;
            }
            CoreGeometry geometry = new CoreGeometry { Type = type };
            if (json["x"] != null && json["x"].Type != JTokenType.Null)
            {
                geometry.Parts = new[] { 1 };
                geometry.Xy = new[] { (double)json["x"], (double)json["y"] };
                return geometry;
            }
            JArray parts = json["points"] != null ? new JArray(json["points"]) : (json["paths"] ?? json["rings"]) as JArray;
            if (parts == null)
            {
                return null;
            }
            List<int> sizes = new List<int>();
            List<double> xy = new List<double>();
            foreach (JArray part in parts.OfType<JArray>())
            {
                sizes.Add(part.Count);
                foreach (JArray point in part.OfType<JArray>())
                {
                    xy.Add((double)point[0]);
                    xy.Add((double)point[1]);
                }
            }
            geometry.Parts = sizes.ToArray();
            geometry.Xy = xy.ToArray();
            return geometry;
        }

        private static void ImportAttachments(Import import, CoreLayer layer, JArray adds, JArray deleteIds)
        {
            int id = layer.Schema.Id;
            foreach (JObject attachment in (adds ?? new JArray()).OfType<JObject>())
            {
                string globalId = (string)attachment["globalId"];
                string parentGlobalId = (string)attachment["parentGlobalId"];
                int featureId = (int?)attachment["parentObjectId"] ?? FidOfGlobalId(layer, parentGlobalId);
                int attachmentId = (int)attachment["id"];
                string name = (string)attachment["name"] ?? string.Empty;
                string url = (string)attachment["url"];
                layer.SaveAttachment(attachmentId, featureId, (string)attachment["contentType"], name, (int?)attachment["size"] ?? 0, globalId, parentGlobalId, url, 0);
                import.Report(id, attachmentId, esriOperationType.esriOperationTypeAdd, esriImportSync.esriImportSyncDownloaded, true);
                if (import.AttachmentAdded != null && !string.IsNullOrEmpty(url))
                {
                    import.AttachmentAdded(url, globalId, attachmentId, layer.Schema.Name, featureId, name);
                }
            }
            foreach (JToken globalId in deleteIds ?? new JArray())
            {
                string stored = (string)CoreValues.ToStored(NativeFieldType.GlobalID, (string)globalId);
                CoreAttachment attachment = layer.SelectAttachments(EditState.Original, null).FirstOrDefault(a => Equals(CoreValues.ToStored(NativeFieldType.GlobalID, a.Values[5]), stored));
                if (attachment != null)
                {
                    layer.RemoveAttachments(new[] { attachment.Id }, 1);
                    import.Report(id, attachment.Id, esriOperationType.esriOperationTypeDelete, esriImportSync.esriImportSyncDownloaded, true);
                }
            }
        }

        #endregion
    }
}
