// Stand-in for the ArcGIS Server REST services: the feature service Field/Parcels/FeatureServer
// with its replica operations, answered from the service's own data. The layer 0, Poles (points,
// with attachments), starts with three poles, the first with a photo. Every change on the service
// counts a generation; a replica records the generation it has seen, and a synchronization sends
// it what others changed since, after applying what it sent up.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ArcGISServer
{
    public sealed partial class LocalArcGISServer
    {
        private const string FeatureServicePath = "Field/Parcels/FeatureServer";

        /// <summary>A pole of the feature service: id, name and height.</summary>
        public sealed class Pole
        {
            public int ObjectId { get; internal set; }
            public string GlobalId { get; internal set; }
            public string Name { get; internal set; }
            public double Height { get; internal set; }
            public double X { get; internal set; }
            public double Y { get; internal set; }
            internal long Generation;
            internal string EditedBy;
        }

        private sealed class PoleAttachment
        {
            public int Id;
            public string GlobalId;
            public int ParentObjectId;
            public string Name;
            public string ContentType;
            public byte[] Data;
            public long Generation;
            public string EditedBy;
        }

        private sealed class Removal
        {
            public string GlobalId;
            public long Generation;
            public string RemovedBy;
        }

        private readonly object _features = new object();
        private readonly List<Pole> _poles = new List<Pole>();
        private readonly List<PoleAttachment> _attachments = new List<PoleAttachment>();
        private readonly List<Removal> _removals = new List<Removal>();
        private readonly Dictionary<string, long> _replicas = new Dictionary<string, long>();
        private readonly Dictionary<string, byte[]> _uploads = new Dictionary<string, byte[]>();
        private readonly Dictionary<string, string> _replicaFiles = new Dictionary<string, string>();
        private long _generation;
        private int _lastObjectId;
        private int _lastAttachmentId;
        private bool _featuresLoaded;

        /// <summary>The feature service of the open server.</summary>
        public string FeatureServiceUrl
        {
            get { return RestUrl + "/services/" + FeatureServicePath; }
        }

        /// <summary>The poles the service holds.</summary>
        public IList<Pole> Poles
        {
            get
            {
                lock (_features)
                {
                    LoadFeatures();
                    return _poles.ToList();
                }
            }
        }

        /// <summary>Another user's edit on the service: the pole gets another name.</summary>
        public void RenamePole(int objectId, string name)
        {
            lock (_features)
            {
                LoadFeatures();
                Pole pole = _poles.Single(p => p.ObjectId == objectId);
                pole.Name = name;
                pole.Generation = ++_generation;
                pole.EditedBy = null;
            }
        }

        /// <summary>The replicas registered on the service.</summary>
        public IList<string> Replicas
        {
            get
            {
                lock (_features)
                {
                    return _replicas.Keys.ToList();
                }
            }
        }

        private void LoadFeatures()
        {
            if (_featuresLoaded)
            {
                return;
            }
            _featuresLoaded = true;
            AddPole(-117.195, 34.056, "P-1", 9);
            AddPole(-117.190, 34.058, "P-2", 11);
            AddPole(-117.185, 34.052, "P-3", 10);
            _attachments.Add(new PoleAttachment
            {
                Id = ++_lastAttachmentId,
                GlobalId = NewGlobalId(),
                ParentObjectId = 1,
                Name = "photo.jpg",
                ContentType = "image/jpeg",
                Data = Encoding.ASCII.GetBytes("photo of pole P-1"),
                Generation = ++_generation
            });
        }

        private Pole AddPole(double x, double y, string name, double height)
        {
            Pole pole = new Pole { ObjectId = ++_lastObjectId, GlobalId = NewGlobalId(), Name = name, Height = height, X = x, Y = y, Generation = ++_generation };
            _poles.Add(pole);
            return pole;
        }

        private static string NewGlobalId()
        {
            return "{" + System.Guid.NewGuid().ToString() + "}";
        }

        private static string SameGlobalId(string globalId)
        {
            return "{" + (globalId ?? string.Empty).Trim('{', '}').ToLowerInvariant() + "}";
        }

        private bool TryFeatureService(string path, NameValueCollection parameters, byte[] content, string requestType, out string answer, out byte[] data)
        {
            data = null;
            answer = null;
            lock (_features)
            {
                LoadFeatures();
                string[] parts = path.Split('/');
                if (path.Length == 0)
                {
                    answer = ServiceInfo();
                }
                else if (path == "0")
                {
                    answer = LayerInfo();
                }
                else if (path == "createReplica")
                {
                    answer = CreateReplica(parameters);
                }
                else if (path == "synchronizeReplica")
                {
                    answer = SynchronizeReplica(parameters);
                }
                else if (path == "unRegisterReplica")
                {
                    answer = UnregisterReplica(parameters);
                }
                else if (path == "uploads/upload")
                {
                    answer = Upload(content, requestType);
                }
                else if (parts.Length == 2 && parts[0] == "replicafiles")
                {
                    if (!_replicaFiles.TryGetValue(parts[1], out answer))
                    {
                        answer = Error(404, "Replica file not found.");
                    }
                }
                else if (parts.Length == 4 && parts[0] == "0" && parts[2] == "attachments")
                {
                    PoleAttachment attachment = _attachments.FirstOrDefault(a => a.ParentObjectId.ToString(CultureInfo.InvariantCulture) == parts[1] && a.Id.ToString(CultureInfo.InvariantCulture) == parts[3]);
                    if (attachment == null)
                    {
                        answer = Error(404, "Attachment not found.");
                    }
                    else
                    {
                        data = attachment.Data;
                    }
                }
                else
                {
                    return false;
                }
                return true;
            }
        }

        private string ServiceInfo()
        {
            JObject info = new JObject
            {
                { "currentVersion", 10.22 },
                { "serviceDescription", "Parcels for editing." },
                { "description", "Parcels for editing. Served by the local stand-in." },
                { "hasVersionedData", false },
                { "supportsDisconnectedEditing", true },
                { "syncEnabled", true },
                { "syncCapabilities", new JObject { { "supportsASync", false }, { "supportsRegisteringExistingData", false }, { "supportsSyncDirectionControl", true }, { "supportsPerLayerSync", true } } },
                { "spatialReference", new JObject { { "wkid", 4326 } } },
                { "units", "esriDecimalDegrees" },
                { "initialExtent", Extent(-117.2, 34.05, -117.18, 34.06) },
                { "fullExtent", Extent(-117.4, 33.9, -117.1, 34.1) },
                { "layers", new JArray { new JObject { { "id", 0 }, { "name", "Poles" } } } }
            };
            return info.ToString(Formatting.None);
        }

        private static JObject Extent(double xMin, double yMin, double xMax, double yMax)
        {
            return new JObject { { "xmin", xMin }, { "ymin", yMin }, { "xmax", xMax }, { "ymax", yMax }, { "spatialReference", new JObject { { "wkid", 4326 } } } };
        }

        private static string LayerInfo()
        {
            JObject layer = new JObject
            {
                { "id", 0 },
                { "name", "Poles" },
                { "type", "Feature Layer" },
                { "geometryType", "esriGeometryPoint" },
                { "objectIdField", "OBJECTID" },
                { "globalIdField", "GLOBALID" },
                { "displayField", "NAME" },
                { "hasAttachments", true },
                { "capabilities", "Create,Delete,Query,Update,Editing,Sync" },
                { "extent", Extent(-117.4, 33.9, -117.1, 34.1) },
                { "fields", new JArray
                    {
                        Field("OBJECTID", "esriFieldTypeOID", "Object ID", 0, false),
                        Field("GLOBALID", "esriFieldTypeGlobalID", "Global ID", 38, false),
                        Field("NAME", "esriFieldTypeString", "Name", 20, true),
                        Field("HEIGHT", "esriFieldTypeDouble", "Height (m)", 0, true),
                    }
                },
                { "drawingInfo", new JObject { { "renderer", new JObject { { "type", "simple" }, { "label", "Pole" }, { "symbol", new JObject { { "type", "esriSMS" }, { "style", "esriSMSCircle" }, { "color", new JArray(0, 0, 255, 255) }, { "size", 8 } } } } } } }
            };
            return layer.ToString(Formatting.None);
        }

        private static JObject Field(string name, string type, string alias, int length, bool editable)
        {
            return new JObject { { "name", name }, { "type", type }, { "alias", alias }, { "length", length }, { "editable", editable }, { "nullable", editable } };
        }

        private static JObject ToJson(Pole pole)
        {
            return new JObject
            {
                { "attributes", new JObject { { "OBJECTID", pole.ObjectId }, { "GLOBALID", pole.GlobalId }, { "NAME", pole.Name }, { "HEIGHT", pole.Height } } },
                { "geometry", new JObject { { "x", pole.X }, { "y", pole.Y } } }
            };
        }

        private JObject ToJson(PoleAttachment attachment)
        {
            Pole parent = _poles.FirstOrDefault(p => p.ObjectId == attachment.ParentObjectId);
            return new JObject
            {
                { "id", attachment.Id },
                { "globalId", attachment.GlobalId },
                { "parentGlobalId", parent == null ? null : parent.GlobalId },
                { "parentObjectId", attachment.ParentObjectId },
                { "name", attachment.Name },
                { "contentType", attachment.ContentType },
                { "size", attachment.Data.Length },
                { "url", FeatureServiceUrl + "/0/" + attachment.ParentObjectId.ToString(CultureInfo.InvariantCulture) + "/attachments/" + attachment.Id.ToString(CultureInfo.InvariantCulture) }
            };
        }

        private static bool Inside(Pole pole, double[] area)
        {
            return area == null || (pole.X >= area[0] && pole.Y >= area[1] && pole.X <= area[2] && pole.Y <= area[3]);
        }

        /// <summary>
        /// The replica file's address, for the client to fetch.
        /// </summary>
        private string ReplicaFile(JObject result)
        {
            string name = System.Guid.NewGuid().ToString("N") + ".json";
            _replicaFiles[name] = result.ToString(Formatting.None);
            return new JObject { { "URL", FeatureServiceUrl + "/replicafiles/" + name } }.ToString(Formatting.None);
        }

        /// <summary>
        /// Every replica comes back as the URL of a replica file, whatever transportType asks. A
        /// real feature service puts the replica in the response itself for
        /// esriTransportTypeEmbedded. The layers, syncModel and inSR parameters are not read, so
        /// all poles inside the area go out as layer 0.
        /// </summary>
        private string CreateReplica(NameValueCollection parameters)
        {
            if (!string.IsNullOrEmpty(parameters["replicaOptions"]))
            {
                return Error(400, "Registering existing data is not supported.");
            }
            double[] area = null;
            string geometry = parameters["geometry"];
            if (!string.IsNullOrEmpty(geometry))
            {
                // Only the comma form "xmin,ymin,xmax,ymax" is parsed, taken in the poles' own
                // degrees. A JSON envelope, which a real service accepts, throws in double.Parse,
                // and Answer then replies with status 500.
                area = geometry.Split(',').Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
                if (area.Length != 4)
                {
                    return Error(400, "Invalid geometry.");
                }
            }
            string replicaId = NewGlobalId();
            _replicas[replicaId] = _generation;
            List<Pole> poles = _poles.Where(p => Inside(p, area)).ToList();
            JObject layer = new JObject { { "id", 0 }, { "features", new JArray(poles.Select(ToJson)) } };
            if (string.Equals(parameters["returnAttachments"], "true", StringComparison.OrdinalIgnoreCase))
            {
                layer["attachments"] = new JArray(_attachments.Where(a => poles.Any(p => p.ObjectId == a.ParentObjectId)).Select(ToJson));
            }
            return ReplicaFile(new JObject
            {
                { "replicaName", "Poles replica" },
                { "replicaID", replicaId },
                { "layerServerGens", new JArray { new JObject { { "id", 0 }, { "serverGen", _generation } } } },
                { "layers", new JArray { layer } }
            });
        }

        /// <summary>
        /// Applies the edits sent up, then answers with their results and with what others changed
        /// since the generation the replica gives.
        /// </summary>
        private string SynchronizeReplica(NameValueCollection parameters)
        {
            string replicaId = parameters["replicaID"];
            if (replicaId == null || !_replicas.ContainsKey(replicaId))
            {
                return Error(400, "Replica " + replicaId + " is not registered.");
            }
            JArray syncLayers = string.IsNullOrEmpty(parameters["syncLayers"]) ? new JArray() : JArray.Parse(parameters["syncLayers"]);
            JObject syncLayer = syncLayers.OfType<JObject>().FirstOrDefault(l => (string)l["id"] == "0") ?? new JObject();
            string direction = (string)syncLayer["syncDirection"] ?? "bidirectional";
            long seen = (long?)syncLayer["serverGen"] ?? _replicas[replicaId];

            JArray editResults = new JArray();
            string edits = parameters["edits"];
            if (!string.IsNullOrEmpty(edits) && direction != "download")
            {
                foreach (JObject layerEdits in JArray.Parse(edits).OfType<JObject>().Where(l => l["id"] != null && (int)l["id"] == 0))
                {
                    editResults.Add(ApplyEdits(replicaId, layerEdits));
                }
            }

            JObject downloads = new JObject { { "id", 0 } };
            if (direction != "upload")
            {
                // Every pole changed since the replica's generation is listed under updates, poles
                // added by others included, and adds stays empty. Attachments are only ever sent
                // as adds, never as updates or deletions.
                List<Pole> changed = _poles.Where(p => p.Generation > seen && p.EditedBy != replicaId).ToList();
                downloads["features"] = new JObject
                {
                    { "adds", new JArray() },
                    { "updates", new JArray(changed.Select(ToJson)) },
                    { "deleteIds", new JArray(_removals.Where(r => r.Generation > seen && r.RemovedBy != replicaId).Select(r => r.GlobalId)) }
                };
                downloads["attachments"] = new JObject { { "adds", new JArray(_attachments.Where(a => a.Generation > seen && a.EditedBy != replicaId).Select(ToJson)) }, { "deleteIds", new JArray() } };
            }
            _replicas[replicaId] = _generation;
            return ReplicaFile(new JObject
            {
                { "replicaID", replicaId },
                { "layerServerGens", new JArray { new JObject { { "id", 0 }, { "serverGen", _generation } } } },
                { "editResults", editResults },
                { "edits", new JArray { downloads } }
            });
        }

        private JObject ApplyEdits(string replicaId, JObject layerEdits)
        {
            // Each add, update, delete and attachment is applied on its own. Edits that succeed
            // stay applied when a later one fails, because the rollbackOnFailure parameter is
            // never read.
            JObject features = layerEdits["features"] as JObject ?? new JObject();
            JArray addResults = new JArray(), updateResults = new JArray(), deleteResults = new JArray();
            foreach (JObject add in (features["adds"] as JArray ?? new JArray()).OfType<JObject>())
            {
                JObject attributes = add["attributes"] as JObject ?? new JObject();
                JObject point = add["geometry"] as JObject;
                string globalId = SameGlobalId((string)attributes["GLOBALID"]);
                if (point == null || point["x"] == null)
                {
                    addResults.Add(Result(null, globalId, 1000, "The feature has no point."));
                    continue;
                }
                Pole pole = AddPole((double)point["x"], (double)point["y"], (string)attributes["NAME"], (double?)attributes["HEIGHT"] ?? 0);
                pole.GlobalId = globalId;
                pole.EditedBy = replicaId;
                addResults.Add(Result(pole.ObjectId, globalId, 0, null));
            }
            foreach (JObject update in (features["updates"] as JArray ?? new JArray()).OfType<JObject>())
            {
                JObject attributes = update["attributes"] as JObject ?? new JObject();
                string globalId = SameGlobalId((string)attributes["GLOBALID"]);
                Pole pole = _poles.FirstOrDefault(p => p.GlobalId == globalId);
                if (pole == null)
                {
                    updateResults.Add(Result(null, globalId, 1006, "The feature is not on the service."));
                    continue;
                }
                if (attributes["NAME"] != null)
                {
                    pole.Name = (string)attributes["NAME"];
                }
                if (attributes["HEIGHT"] != null)
                {
                    pole.Height = (double)attributes["HEIGHT"];
                }
                JObject point = update["geometry"] as JObject;
                if (point != null && point["x"] != null)
                {
                    pole.X = (double)point["x"];
                    pole.Y = (double)point["y"];
                }
                pole.Generation = ++_generation;
                pole.EditedBy = replicaId;
                updateResults.Add(Result(pole.ObjectId, globalId, 0, null));
            }
            foreach (JToken deleteId in features["deleteIds"] as JArray ?? new JArray())
            {
                string globalId = SameGlobalId((string)deleteId);
                Pole pole = _poles.FirstOrDefault(p => p.GlobalId == globalId);
                if (pole == null)
                {
                    deleteResults.Add(Result(null, globalId, 1006, "The feature is not on the service."));
                    continue;
                }
                _poles.Remove(pole);
                _attachments.RemoveAll(a => a.ParentObjectId == pole.ObjectId);
                _removals.Add(new Removal { GlobalId = globalId, Generation = ++_generation, RemovedBy = replicaId });
                deleteResults.Add(Result(pole.ObjectId, globalId, 0, null));
            }

            JArray attachmentResults = new JArray();
            JObject attachments = layerEdits["attachments"] as JObject ?? new JObject();
            foreach (JObject add in (attachments["adds"] as JArray ?? new JArray()).OfType<JObject>())
            {
                byte[] upload;
                Pole parent = _poles.FirstOrDefault(p => p.GlobalId == SameGlobalId((string)add["parentGlobalId"]));
                if (parent == null || !_uploads.TryGetValue((string)add["uploadId"] ?? string.Empty, out upload))
                {
                    attachmentResults.Add(Result(null, (string)add["globalId"], 1006, "The attachment's feature or upload is not on the service."));
                    continue;
                }
                PoleAttachment attachment = new PoleAttachment
                {
                    Id = ++_lastAttachmentId,
                    GlobalId = SameGlobalId((string)add["globalId"]),
                    ParentObjectId = parent.ObjectId,
                    Name = (string)add["name"],
                    ContentType = "application/octet-stream",
                    Data = upload,
                    Generation = ++_generation,
                    EditedBy = replicaId
                };
                _attachments.Add(attachment);
                attachmentResults.Add(Result(attachment.Id, attachment.GlobalId, 0, null));
            }
            return new JObject
            {
                { "id", 0 },
                { "addResults", addResults },
                { "updateResults", updateResults },
                { "deleteResults", deleteResults },
                { "attachments", new JObject { { "addResults", attachmentResults } } }
            };
        }

        private static JObject Result(int? objectId, string globalId, int errorCode, string error)
        {
            JObject result = new JObject { { "objectId", objectId }, { "globalId", globalId }, { "success", errorCode == 0 } };
            if (errorCode != 0)
            {
                result["error"] = new JObject { { "code", errorCode }, { "description", error } };
            }
            return result;
        }

        private string UnregisterReplica(NameValueCollection parameters)
        {
            string replicaId = parameters["replicaID"];
            if (replicaId == null || !_replicas.Remove(replicaId))
            {
                return Error(400, "Replica " + replicaId + " is not registered.");
            }
            return "{\"success\":true}";
        }

        /// <summary>
        /// A file sent as multipart form data; its item id is given back for the edits to name.
        /// </summary>
        private string Upload(byte[] content, string requestType)
        {
            string boundaryKey = "boundary=";
            int at = requestType == null ? -1 : requestType.IndexOf(boundaryKey, StringComparison.OrdinalIgnoreCase);
            if (content == null || at < 0)
            {
                return Error(400, "No file was uploaded.");
            }
            string text = Encoding.GetEncoding(28591).GetString(content);
            string boundary = "--" + requestType.Substring(at + boundaryKey.Length).Trim('"');
            foreach (string part in text.Split(new[] { boundary }, StringSplitOptions.RemoveEmptyEntries))
            {
                int headerEnd = part.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                if (headerEnd < 0 || part.IndexOf("filename=", 0, headerEnd, StringComparison.Ordinal) < 0)
                {
                    continue;
                }
                string file = part.Substring(headerEnd + 4);
                if (file.EndsWith("\r\n", StringComparison.Ordinal))
                {
                    file = file.Substring(0, file.Length - 2);
                }
                string itemId = System.Guid.NewGuid().ToString("N");
                _uploads[itemId] = Encoding.GetEncoding(28591).GetBytes(file);
                return new JObject { { "success", true }, { "item", new JObject { { "itemID", itemId } } } }.ToString(Formatting.None);
            }
            return Error(400, "No file was uploaded.");
        }
    }
}
