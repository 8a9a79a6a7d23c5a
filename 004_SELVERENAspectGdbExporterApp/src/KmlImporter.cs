/*
 * Reads a KML or KMZ file on a background worker and stores each placemark in project storage as a
 * spatial feature, under a feature type matched by name and geometry type and styled from the KML
 * styles. Control runs from DoInBackground through the two Import overloads to ImportRoot, which
 * walks folders and documents recursively (top-level children in parallel); each placemark passes
 * through GetOrCreatePartType, then ImportPlacemark, which converts its coordinates and widens the
 * running bounds. The cached storage lists, the feature-type search and the bounds are shared
 * between the parallel workers and guarded by one lock. Files whose hint names the exporter carry
 * type names, catalog ids and record keys packed in NCName-safe base64, so records that are
 * already stored are modified rather than added again. The padded bounds are returned as the
 * worker's result.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.Exceptions;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Location;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common;
using SharpKml.Base;
using SharpKml.Dom;
using SharpKml.Engine;
using DataStorage = SELVEREN.Aspect.DataStorage;
using Envelope = ESRI.ArcGIS.Client.Geometry.Envelope;
using Feature = SharpKml.Dom.Feature;
using Geometry = SharpKml.Dom.Geometry;
using CoordinateCollection = ESRI.ArcGIS.Mobile.Geometries.CoordinateCollection;
using GeometryType = ESRI.ArcGIS.Mobile.Geometries.GeometryType;
using Point = SharpKml.Dom.Point;
using Polygon = SharpKml.Dom.Polygon;
using SpatialReference = ESRI.ArcGIS.Client.Geometry.SpatialReference;
using Style = SharpKml.Dom.Style;

namespace SELVEREN.Aspect.GdbExporterApp
{
    /// <summary>
    /// Background worker that imports one KML or KMZ file; DirectoryName, Filename, Errors,
    /// Dispatcher and the Report methods come from the BackgroundIoBase base class.
    /// </summary>
    public class KmlImporter : BackgroundIoBase
    {
        /// <summary>
        /// Raised once for each placemark that is stored or modified, through the dispatcher when
        /// one is set; placemarks skipped as duplicates or failed conversions do not raise it.
        /// </summary>
        public event EventHandler<ImportedProjectPartArgs> PartImported;
        /// <summary>
        /// Raised only when a feature type is newly added to storage, not when an existing one is
        /// matched and modified.
        /// </summary>
        public event EventHandler<PartTypeImportedEventArgs> PartTypeImported;
      

        /// <summary>
        /// Destination for feature types, symbols, features, labels and attributes, and the source
        /// of the existing lists used for matching.
        /// </summary>
        private readonly IProjectStorage _projectStorage;
        /// <summary>
        /// Guards the lazily loaded lists, the feature-type search and add, and _bounds, since the
        /// top-level features of a folder or document are imported in parallel.
        /// </summary>
        private readonly object _locker = new object();
        
        // Aspect export data
        private bool _aspectExport;
        /// <summary>
        /// Text of the hint after its first 'V'; set only for exporter files.
        /// </summary>
        private string _aspectExporterVersion;
        /// <summary>
        /// Features already in storage, loaded on the first placemark and used for duplicate and
        /// key matching.
        /// </summary>
        private IList<SpatialFeature> _existingParts;
        /// <summary>
        /// Feature types known so far: loaded from storage on first use, and each newly created
        /// type is appended so that later placemarks reuse it.
        /// </summary>
        private IList<SpatialFeatureType> _existingPartTypes;

        /// <summary>
        /// Counters for progress: top-level features begun and finished.
        /// </summary>
        private int _totalFeatures;
        private int _totalImported;
         
        /// <summary>
        /// Full path of the input file, used to resolve relative icon paths beside a plain KML
        /// file.
        /// </summary>
        private string _filepath;
        private bool _isKmz;
        /// <summary>
        /// Open archive of a KMZ input, kept so that relative icon paths can be read from inside
        /// it.
        /// </summary>
        private KmzFile _kmzFile;
        
        /// <summary>
        /// Extent of every converted coordinate, in converted map units; null until the first
        /// coordinate arrives.
        /// </summary>
        private Envelope _bounds;

        public KmlImporter(IProjectStorage projectStorage)
        {
            _projectStorage = projectStorage;
        }

        /// <summary>
        /// Worker entry point: imports DirectoryName joined with Filename, then hands back a
        /// dictionary whose "Bounds" entry is the padded extent, or null when no coordinate was
        /// converted.
        /// </summary>
        protected override void DoInBackground(BackgroundIoArgs e)
        {
            if (string.IsNullOrWhiteSpace(DirectoryName) || string.IsNullOrWhiteSpace(Filename))
            {
                ReportError(new BackgroundIoErrorArgs("Invalid filename " + DirectoryName + Filename, BackgroundIoErrorArgs.GENERIC_ERROR));
                return;
            }

            Import(Path.Combine(DirectoryName, Filename));
            var bounds = GetFinalizedBounds();

            var results = new Dictionary<string, object> { { "Bounds", bounds } };
            e.DoWorkEventArgs.Result = results;
        }

        /// <summary>
        /// Pads the raw extent by 20% of its size on each side, then widens either axis to at least
        /// 380 units about its centre. Example: X from 1000 to 1100 (width 100) pads to 980..1120
        /// (width 140), which is below 380, so it becomes 860..1240 around centre 1050.
        /// </summary>
        private Envelope GetFinalizedBounds()
        {
            if (_bounds == null)
            {
                return null;
            }

            Envelope envelope = new Envelope(_bounds.XMin - _bounds.Width * 0.2d,
                                             _bounds.YMin - _bounds.Height * 0.2d,
                                             _bounds.XMax + _bounds.Width * 0.2d,
                                             _bounds.YMax + _bounds.Height * 0.2d);

            
            // Also covers a single point, whose zero-size extent would otherwise give a degenerate
            // envelope.
            if (envelope.Width < 380)
            {
                var cX = (envelope.XMin + envelope.XMax) / 2.0;
                envelope.XMin = cX - 190;
                envelope.XMax = cX + 190;
            }

            if (envelope.Height < 380)
            {
                var cY = (envelope.YMin + envelope.YMax) / 2.0;
                envelope.YMin = cY - 190;
                envelope.YMax = cY + 190;
            }

            return envelope;
        }

        /// <summary>
        /// Public entry that also works without the worker; the file extension alone, compared
        /// without regard to case, picks KMZ, and any other extension is parsed as plain KML.
        /// </summary>
        public void Import(string filepath)
        {
            if (string.IsNullOrWhiteSpace(filepath))
            {
                ReportError(new BackgroundIoErrorArgs("Empty filepath", BackgroundIoErrorArgs.GENERIC_ERROR));
                return;
            }
            // Kept before parsing because relative icon paths are resolved against this file's
            // directory.
            _filepath = Path.GetFullPath(filepath);

            // The stream stays open for the whole import, because the KMZ archive is opened over
            // it and icons are read from it while the import runs.
            using (FileStream fileStream = File.OpenRead(filepath))
            {
                string fileExtension = Path.GetExtension(filepath);
                if (string.Compare(fileExtension, ".kmz", StringComparison.OrdinalIgnoreCase) == 0)
                {
                    Import(fileStream, KmlImportType.Kmz);
                }
                else
                {
                    Import(fileStream, KmlImportType.Kml);
                }
            }
        }

        /// <summary>
        /// Parses the stream, imports the root and reports progress at 0, 5 and 100, with
        /// per-feature progress in between; the final status depends on whether any error was
        /// recorded.
        /// </summary>
        private void Import(Stream stream, KmlImportType importType)
        {
            // Set before anything else, because RetrieveCustomImageFromUri reads it to decide
            // where relative icon paths live.
            _isKmz = importType == KmlImportType.Kmz;
            
            
            if (stream == null)
            {
                ReportError(new BackgroundIoErrorArgs("Invalid input", BackgroundIoErrorArgs.GENERIC_ERROR));
                return;
            }

            ReportProgress(0);
            ReportStatus("Beginning import...");

            Parser parser = null;
            if (importType == KmlImportType.Kml)
            {
                parser = new Parser();
                parser.Parse(stream);
            }
            else if (importType == KmlImportType.Kmz)
            {
                // For KMZ, the archive's main KML text is extracted and parsed as a string; the
                // archive object stays in _kmzFile for icon lookups.
                _kmzFile = KmzFile.Open(stream);
                parser = new Parser();
                string xml = _kmzFile.ReadKml();
                parser.ParseString(xml, true);

            }

            if (parser != null)
            {
                ReportProgress(5);

                // Only a <kml> root element is imported; any other root element is reported as an
                // error.
                if (parser.Root is Kml)
                {
                    var kml = (Kml)parser.Root;
                    ImportRoot(kml);
                }
                else
                {
                    ReportError(new BackgroundIoErrorArgs("Unsupported KML root", BackgroundIoErrorArgs.GENERIC_ERROR));
                }
            }
            else
            {
                ReportError(new BackgroundIoErrorArgs("Unknown error parsing KML.",ErrorSeverity.Fatal));
            }

            ReportProgress(100);
            
            if (Errors != null && Errors.Count > 0)
            {
                ReportStatus("Import completed with errors.");
            }
            else
            {
                ReportStatus("Import completed.");
            }
        }

        #region KML Import

        /// <summary>
        /// Detects exporter output from the root hint, then dispatches on the root feature:
        /// children of a Folder or Document are imported in parallel, a lone Placemark directly,
        /// and anything else raises a warning.
        /// </summary>
        private void ImportRoot(Kml kml)
        {
            _aspectExport = kml.Hint != null && kml.Hint.Contains("EvvaBexKmlExporter");
            if (_aspectExport)
            {
                // If the hint holds no 'V', IndexOf returns -1 and Substring(0) keeps the whole
                // hint.
                _aspectExporterVersion = kml.Hint.Substring(kml.Hint.IndexOf("V") + 1);
            }

            if (kml.Feature is Folder)
            {
                var folder = (Folder)kml.Feature;
                // Each child runs ImportFeature on a thread-pool thread, so everything below must
                // take _locker before touching shared state.
                Parallel.ForEach(folder.Features, ImportFeature);
            }
            else if (kml.Feature is Document)
            {
                var document = (Document)kml.Feature;
                Parallel.ForEach(document.Features, ImportFeature);
            }
            else if (kml.Feature is Placemark)
            {
                Placemark placemark = (Placemark)kml.Feature;
                // A lone placemark takes its type name from its own name and its style from its
                // first inline style.
                SpatialFeatureType partType = GetOrCreatePartType(placemark.Name, placemark, placemark.Styles.FirstOrDefault() as Style);
                ImportPlacemark(placemark, partType);
            }
            else
            {
                ReportStatus("Warning: Unsupported KML Feature found: " + kml.Feature.Name + " [" + kml.Feature.GetType().Name + "]");
            }
        }

        /// <summary>
        /// Imports one top-level feature (a document, placemark or folder, recursing as needed) and
        /// updates progress. Nested features do not count; only these top-level ones do.
        /// </summary>
        private void ImportFeature(Feature feature)
        {
            _totalFeatures++;

            if (feature is Document)
            {
                ImportDocument((Document)feature);
            }
            else if (feature is Placemark)
            {
                SpatialFeatureType partType = GetOrCreatePartType(feature.Name, (Placemark)feature, feature.Styles.FirstOrDefault() as Style);
                ImportPlacemark((Placemark)feature, partType);
            }
            else if (feature is Folder)
            {
                ImportFolder((Folder)feature);
            }
            else
            {
                ReportStatus("Warning: Unsupported KML Feature found: " + feature.Name + " [" + feature.GetType().Name + "]");
            }

            _totalImported++;

            // Example: with 4 features begun and 3 finished, progress is (3 / 4) * 100 = 75.
            ReportProgress((int)(((double)_totalImported / _totalFeatures) * 100.0));
        }

        /// <summary>
        /// Imports the placemarks and folders directly inside a document; nested documents are
        /// reached only through folders. Each placemark's type is built from the document's shared
        /// styles.
        /// </summary>
        private void ImportDocument(Document document)
        {
            if (document == null || document.Features == null)
            {
                ReportError(new BackgroundIoErrorArgs("Invalid or empty document feature found", BackgroundIoErrorArgs.GENERIC_ERROR));
                return;
            }

// ReSharper disable PossibleNullReferenceException
            foreach (Feature feature in document.Features)
            {
                if (feature is Placemark)
                {
                    Style design = null;
                    // In an Aspect export the document's first style is its part type's; a placemark's own style
                    // only adds a label colour and its id names no part type.
                    if (!_aspectExport && feature.StyleUrl != null && document.Styles != null)
                    {
                        // A style matches when the placemark's style URL contains its id, so
                        // "#roads" matches a style with id "roads"; the first match in document
                        // order wins.
                        foreach (StyleSelector style in document.Styles)
                        {
                            if (feature.StyleUrl.ToString().Contains(style.Id))
                            {
                                design = style as Style;
                                break;
                            }
                        }
                    }
                    if (design == null)
                    {
                        // Fallback when no URL matched or the file is exporter output: the
                        // document's first shared style, which may be null if that selector is not
                        // a plain Style.
                        design = document.Styles.FirstOrDefault() as Style;
                    }
                    SpatialFeatureType partType = GetOrCreatePartType(feature.Name, (Placemark)feature, design);

                    ImportPlacemark((Placemark)feature, partType);
                }
                else if (feature is Folder)
                {
                    ImportFolder((Folder)feature);
                }
                else
                {
                    ReportError(new BackgroundIoErrorArgs("Warning: Unsupported KML Feature found: " + feature.Name + " [" + feature.GetType().Name + "]", BackgroundIoErrorArgs.GENERIC_ERROR));
                }
            }
// ReSharper restore PossibleNullReferenceException
        }

        /// <summary>
        /// Imports the children of a folder recursively, in order on the calling thread. Placemarks
        /// here use their own first inline style, not a document's styles.
        /// </summary>
        private void ImportFolder(Folder feature)
        {
            foreach (Feature feat in feature.Features)
            {
                if (feat is Document)
                {
                    ImportDocument((Document)feat);
                }
                else if (feat is Placemark)
                {
                    SpatialFeatureType partType = GetOrCreatePartType(feat.Name, (Placemark)feat, feat.Styles.FirstOrDefault() as Style);
                    ImportPlacemark((Placemark)feat, partType);
                }
                else if (feat is Folder)
                {
                    ImportFolder((Folder)feat);
                }
                else
                {
                    ReportError(new BackgroundIoErrorArgs("Warning: Unsupported KML Feature found: " + feat.Name + " [" + feat.GetType().Name + "]", BackgroundIoErrorArgs.GENERIC_ERROR));
                }
            }
        }

        /// <summary>
        /// Splits an exporter style id into a feature-type name and catalog id. The decoded bytes
        /// hold a 4-byte little-endian name length, that many UTF-8 name bytes, then the GUID
        /// bytes; with a name length of 5, bytes 4..8 are the name and bytes from 9 on form the
        /// GUID.
        /// </summary>
        private void DecomposeStyleId(string styleId, out String name, out Guid catalogId)
        {
            byte[] decoded = XmlNcNameSafeBase64Decode(styleId);
            int nameLength = EndianAwareBitConverter.ToInt32(decoded, 0, Endianness.Little);
            int remainder = decoded.Length - (4 + nameLength);

            name = Encoding.UTF8.GetString(decoded, 4, nameLength);
            // The Guid constructor accepts exactly 16 bytes, so the decoded id must end with
            // exactly 16 bytes after the name.
            catalogId = new Guid(decoded.Skip(4 + nameLength).ToArray());
        }

        /// <summary>
        /// Finds or creates the feature type for a placemark. The name and catalog id come from the
        /// style id in exporter files, otherwise from the placemark name with an empty catalog id.
        /// Matching uses name plus geometry type, and a matched stored type replaces the freshly
        /// built one. When a style is available a new symbol is stored and its key set on the type,
        /// which is then added or modified. Returns null when the geometry type cannot be
        /// determined.
        /// </summary>
        private SpatialFeatureType GetOrCreatePartType(string name, Placemark feature, Style style)
        {
            lock (_locker)
            {
                if (_existingPartTypes == null)
                {
                    // First caller loads the list; the lock makes parallel callers wait rather
                    // than load it twice.
                    _existingPartTypes = _projectStorage.GetFeatureLayerList();
                }
            }
            // Decided from the KML geometry before any matching, so "Roads" as a line and "Roads"
            // as a polygon become two types.
            GeometryType geometryType = DetermineGeometryType(feature.Geometry);

            if (geometryType == GeometryType.Null)
            {
                ReportError(new BackgroundIoErrorArgs("Failed to determine geometry type for " + name, BackgroundIoErrorArgs.GENERIC_ERROR));
                return null;
            }

            SpatialFeatureType partType;
            if (_aspectExport)
            {
                string decomposedName;
                Guid catalogId;
                // With no style, the placemark's style URL without its leading '#' is decoded as
                // the id instead.
                DecomposeStyleId(style != null ? style.Id : feature.StyleUrl.ToString().TrimStart('#'), out decomposedName, out catalogId);
                partType = new SpatialFeatureType(decomposedName, geometryType, catalogId);
            }
            else
            {
                partType = new SpatialFeatureType(name, geometryType, Guid.Empty);
            } 

            bool exists = false;
            // Search, symbol creation and storage writes share one lock, so two parallel
            // placemarks with the same new name cannot both add it; the second finds the first in
            // _existingPartTypes.
            lock (_locker)
            {
                foreach (SpatialFeatureType pt in _existingPartTypes)
                {
                    if (pt.Name == partType.Name && pt.GeometryType == geometryType)
                    {
                        partType = pt;
                        exists = true;
                        break;
                    }
                }
                if (style == null)
                {
                    // Document and folder callers may pass null; the placemark's own inline style
                    // is tried before giving up on symbology.
                    style = feature.Styles.FirstOrDefault() as Style;
                }
                if (style != null)
                {
                    // A new symbol is built and stored for every styled placemark, even when the
                    // type already exists; the type then points at the latest one.
                    SymbolSettings symbol = SymbolSettings.New();

                    if (style.Icon != null)
                    {
                        // Any failure while reading the icon, including an unsupported URI, a
                        // missing file or a failed download, falls back to the built-in circle
                        // icon and only posts a status message, so the type is still created.
                        try
                        {
                            Uri iconUri = style.Icon.Icon.Href;
                            var customIcon = RetrieveCustomImageFromUri(iconUri);
                            symbol.UserDefinedImage = new StorableImage(customIcon, StorableImageFormat.Png);
                            symbol.SymbolType = SymbolType.UserDefined;

                        }
                        catch (Exception)
                        {
                            if (style.Icon.Icon != null && style.Icon.Icon.Href != null)
                            {
                                ReportStatus(string.Format("Error retrieving custom icon: {0}", style.Icon.Icon.Href.ToString()));
                            }
                            else
                            {
                                ReportStatus("Error retrieving custom icon: Missing Uri.");
                            }
                            // just default to the small circle icon
                            symbol.SymbolType = SymbolType.CircleIcon;
                            symbol.IconIndex = 79;
                        }
                    }

                    if (style.Line != null)
                    {
                        if (style.Line.Color != null)
                        {
                            symbol.BorderColor = ConvertToHexColor(style.Line.Color.Value);

                            if (style.Line.Width != null)
                            {
                                // The cast truncates a fractional width: 2.7 becomes 2. Width is
                                // applied only when the line also has a colour.
                                symbol.BorderThickness = (int) style.Line.Width.Value;
                            }
                        }
                    }

                    if (style.Polygon != null)
                    {
                        if (style.Polygon.Color != null)
                        {
                            symbol.Fill = ConvertToHexColor(style.Polygon.Color.Value);
                        }
                    }

                    _projectStorage.Add(symbol);
                    // Set before the add or modify below, so the stored type carries the new
                    // symbol key.
                    partType.SymbolSettingsKey = symbol.Key;
                }
                try
                {
                    if (!exists)
                    {
                        _projectStorage.Add(partType);
                        // Appended so that later placemarks in this run match the new type instead
                        // of adding it again.
                        _existingPartTypes.Add(partType);
                        NotifyPartTypeCreated(partType);
                    }
                    else
                    {
                        _projectStorage.Modify(partType);
                    }
                }
                catch (Exception ex)
                {
                    ReportError(new BackgroundIoErrorArgs("Failed to add " + partType.Name + " to database", ex, BackgroundIoErrorArgs.GENERIC_ERROR));
                }
            }

            return partType;
        }

        /// <summary>
        /// Loads an icon image. A relative path is read from the KMZ archive or from beside the KML
        /// file; an absolute file URI is read from disk; any scheme containing "http", which also
        /// covers https, is downloaded; anything else throws, which the caller turns into the
        /// circle icon.
        /// </summary>
        private System.Drawing.Image RetrieveCustomImageFromUri(Uri imageUri)
        {
            System.Drawing.Image image;
            if (!imageUri.IsAbsoluteUri)
            {
                if (_isKmz)
                {
                    byte[] bitmap = _kmzFile.ReadFile(imageUri.ToString());
                    // The memory stream is left open because an image loaded from a stream needs
                    // that stream for its lifetime.
                    var ms = new MemoryStream(bitmap);
                    image = System.Drawing.Image.FromStream(ms);
                }
                else
                {
                    string path = Path.GetDirectoryName(_filepath);
                    path = Path.Combine(path, imageUri.ToString());
                    image = System.Drawing.Image.FromFile(path);
                }
            }
            else if (imageUri.IsFile)
            {
                image = System.Drawing.Image.FromFile(imageUri.LocalPath);
            }
            else if (imageUri.Scheme.Contains("http")) // Quick check
            {
                var httpRequest = System.Net.WebRequest.Create(imageUri);
                using (var httpResponse = httpRequest.GetResponse())
                using (var responseStream = httpResponse.GetResponseStream())
                {
                    // The image needs its stream for its whole life: it reads a copy, as a kmz icon does.
                    var ms = new MemoryStream();
                    responseStream.CopyTo(ms);
                    image = System.Drawing.Image.FromStream(ms);
                }
            }
            else
            {
                throw new Exception("Unsupported Uri for custom icon.");
            }
            
            return image;
        }

        /// <summary>
        /// Converts a KML colour to a hex string from its red, green and blue channels only; the
        /// alpha channel is not copied. If the conversion throws, a random colour is returned so
        /// that styling never fails the import.
        /// </summary>
        private string ConvertToHexColor(Color32 color)
        {
            try
            {
                var hexColorString = ColorHelper.ToHexColorString(new System.Windows.Media.Color()
                {
                    R = color.Red,
                    G = color.Green,
                    B = color.Blue
                });
                return hexColorString;
            }
            catch (Exception)
            {
                return ColorHelper.GetRandomColorAsHexString();
            }
        }

        /// <summary>
        /// Runs on the calling worker thread while the import lock is held.
        /// </summary>
        private void NotifyPartTypeCreated(SpatialFeatureType partType)
        {
            if (PartTypeImported != null)
            {
                PartTypeImported(this, new PartTypeImportedEventArgs(partType));
            }
        }

        /// <summary>
        /// Converts and stores one placemark with its label, description and extended data, then
        /// raises PartImported. Exact duplicates of a stored feature are skipped silently. In
        /// exporter files the packed identifier decides between adding a new record and modifying
        /// the stored one. A feature too large for storage is reported as a warning and skipped.
        /// </summary>
        private void ImportPlacemark(Placemark feature, SpatialFeatureType partType)
        {
            try
            {
                lock (_locker)
                {
                    if (_existingParts == null)
                    {
                        _existingParts = _projectStorage.GetFeatureList();
                    }
                }

                // A null feature type here means GetOrCreatePartType could not classify the
                // geometry.
                if (partType == null || feature == null)
                {
                    ReportError(new BackgroundIoErrorArgs("Could not import placemark", ErrorSeverity.Fatal));
                    return;
                }

                var geometry = ConvertToEsriGeometry(feature, partType);
                if (geometry == null)
                {
                    ReportStatus("Warning: Failed to convert geometry for object type " + partType.Name + ", name: " + feature.Name);
                    return;
                }

                // A duplicate is a stored feature of the same type name and geometry type whose
                // geometry is equivalent to this one; such placemarks are not written or
                // announced.
                if (_existingParts.Any(n => n.Geometry.EquivalentTo(geometry) && n.FeatureType.Name == partType.Name && n.FeatureType.GeometryType == partType.GeometryType)) // prevent a duplicate
                    return;

                // The empty key marks the part as new; it is replaced by the key from Add, or by
                // the unpacked key when the record already exists.
                var part = new SpatialFeature(partType, DataStorage.Key.Empty, geometry);
                // add part to geodatabase
                bool exists = false;

                if (_aspectExport)
                {
                    // Exporter output must carry a "PackedIdentifier" data entry; First throws
                    // when it is absent.
                    Data identifierData = feature.ExtendedData.Data.First(n => n.Name == "PackedIdentifier");
                    int keyId;
                    Guid clientId;

                    UnpackIdentifier(identifierData.Value, out keyId, out clientId);

                    // A record counts as existing only when both the numeric id and the client id
                    // match a stored feature.
                    exists = _existingParts.Any(n => n.Key.Id == keyId && n.Key.ClientId == clientId);

                    if (exists)
                        part.Key = new DataStorage.Key(keyId, clientId);
                }

                FeatureLabel label = new FeatureLabel();
                // Labels come from the placemark name for exporter files and for points; other
                // geometries from foreign files get no label text, so no label is added.
                if (_aspectExport || geometry.GeometryType == GeometryType.Point)
                    label.Text = feature.Name;

                if (!exists)
                {
                    // The part must be added first, because the label and the attributes below are
                    // tied to the key that Add returns.
                    var key = _projectStorage.Add(part);
                    part.Key = key;

                    if (label.Text != null)
                    {
                        _projectStorage.Add(part, label);
                    }
                }
                else
                {
                    _projectStorage.Modify(part);
                    label.FeatureKey = part.Key;
                    _projectStorage.Modify(label);
                }

                // The KML description becomes a multi-line comments attribute named "Description".
                if (feature.Description != null)
                {
                    StringAttribute attribute = new StringAttribute("Description", feature.Description.Text);
                    attribute.AttributeType = AttributeType.Comments;
                    attribute.IsMultiLine = true;
                    part.SaveAttribute(_projectStorage, attribute);
                }

                // Each extended data entry except the packed identifier becomes a comments
                // attribute named by its display name; an attribute whose name is already stored
                // for this part is modified rather than added again.
                if (feature.ExtendedData != null && feature.ExtendedData.Data != null && part.Key != null)
                {
                    IList<FeatureAttribute> attributes = _projectStorage.GetAttributeListForFeature(part.Key);
                    foreach (var data in feature.ExtendedData.Data)
                    {
                        if (data.Name != "PackedIdentifier")
                        {
                            StringAttribute attribute =
                                new StringAttribute(data.DisplayName, data.Value) { AttributeType = AttributeType.Comments };

                            // Only the attribute named "Comments" is multi-line; other data values
                            // stay single-line.
                            if (attribute.Name == "Comments")
                            {
                                attribute.IsMultiLine = true;
                            }

                            FeatureAttribute existing = attributes.FirstOrDefault(n => n.Name == attribute.Name);
                            if (existing != null)
                            {
                                attribute.PartKey = part.Key;
                                _projectStorage.Modify(attribute);
                            }
                            else
                            {
                                part.SaveAttribute(_projectStorage, attribute);
                            }
                        }
                    }
                }

                NotifyProjectPartImported(partType, part);
            }
            catch (FeatureTooLargeException ftle)
            {
                ReportStatus(String.Format("Warning: Ignoring feature in excess of 8000 bytes ({0}).", ftle.Feature.FeatureType.Name));
            }
        }

        /// <summary>
        /// Chooses the converter from the type's geometry type rather than from the KML element.
        /// For polygon types, a KML polygon is converted directly and anything else is treated as a
        /// MultiGeometry; a geometry that does not match gives null through the as-cast.
        /// </summary>
        private ESRI.ArcGIS.Mobile.Geometries.Geometry ConvertToEsriGeometry(Placemark feature, SpatialFeatureType partType)
        {
            ESRI.ArcGIS.Mobile.Geometries.Geometry geometry;
            GeometryType geometryType = partType.GeometryType;

            switch (geometryType)
            {
                case GeometryType.Point:
                    geometry = ConvertToEsriGeometry(feature.Geometry as Point);
                    break;

                case GeometryType.Polyline:
                    geometry = ConvertToEsriGeometry(feature.Geometry as LineString);
                    break;

                case GeometryType.Polygon:
                    if (feature.Geometry is Polygon)
                    {
                        geometry = ConvertToEsriGeometry(feature.Geometry as Polygon);
                    }
                    else
                    {
                        geometry = ConvertToEsriGeometry(feature.Geometry as MultipleGeometry);
                    }
                    break;

                default:
                    ReportError(new BackgroundIoErrorArgs("Unsupported geometry " + feature.Name + " [" + feature.GetType().Name + "] " + partType.Name, BackgroundIoErrorArgs.GENERIC_ERROR));
                    return null;
            }

            return geometry;
        }

/// <summary>
/// Raises PartImported. When a dispatcher is set, Invoke blocks the worker until the handler has
/// run on the dispatcher's thread, so handlers may touch UI objects.
/// </summary>
private void NotifyProjectPartImported(SpatialFeatureType partType, SpatialFeature spatialFeature)
        {
            if (PartImported != null)
            {
                if (Dispatcher != null)
                {
                   // The priority form (Send, as Invoke(Action) uses) is the one Mono's WindowsBase also has.
                   Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, new Action(() => 
                        PartImported(this, new ImportedProjectPartArgs(partType, spatialFeature))));
                }
                else
                {
                    PartImported(this, new ImportedProjectPartArgs(partType, spatialFeature));
                }
            }
        }

        /// <summary>
        /// Converts a MultiGeometry. With two or more children, the rings of every polygon child
        /// are gathered as parts of one polygon and other children are dropped with a single
        /// warning. With exactly one child, that child is converted by its own type, recursing into
        /// a nested MultiGeometry. Returns null for an empty container or when no polygon part
        /// results.
        /// </summary>
        private ESRI.ArcGIS.Mobile.Geometries.Geometry ConvertToEsriGeometry(MultipleGeometry multipleGeometry)
        {
            if (multipleGeometry == null ||
                multipleGeometry.Geometry == null ||
                multipleGeometry.Geometry.Count() == 0) return null;

            // Check if the geometries in are all *similar*
            // then create a single polygon and add to that
            if (multipleGeometry.Geometry.Count() > 1)
            {
                var convertedGeom = new ESRI.ArcGIS.Mobile.Geometries.Polygon();
                var isProblem = false;
                foreach (var subGeometry in multipleGeometry.Geometry)
                {
                    if (subGeometry is Polygon)
                    {
                        var singlePolygon = ConvertToEsriGeometry(subGeometry as Polygon);
                        if (singlePolygon != null && singlePolygon.PartCount > 0)
                        {
                            foreach (CoordinateCollection part in singlePolygon.Parts)
                            {
                                convertedGeom.AddPart(part);
                            }
                        }
                    }
                    else
                        isProblem = true;
                }
                if (isProblem)
                {
                    ReportStatus(string.Format("Warning: Ignoring non-polygon component in MultiGeometry tag"));
                }

                // Example: two polygon children with one ring each give a two-part polygon;
                // children that are all lines give zero parts, so null.
                return convertedGeom.PartCount == 0 ? null : convertedGeom;
            }

            // maybe it is another multi - return first element
            var subGeom = multipleGeometry.Geometry.First();
            if (subGeom is Polygon)
            {
                return ConvertToEsriGeometry(subGeom as Polygon);
            }
            if (subGeom is MultipleGeometry)
            {
                return ConvertToEsriGeometry(subGeom as MultipleGeometry);
            }
            if (subGeom is LineString)
            {
                return ConvertToEsriGeometry(subGeom as LineString);
            }
            if (subGeom is Point)
            {
                return ConvertToEsriGeometry(subGeom as Point);
            }

            ReportError(new BackgroundIoErrorArgs("Unknown geometry type.", BackgroundIoErrorArgs.GENERIC_ERROR));
            return null;
        }

        /// <summary>
        /// Converts a KML polygon: the outer ring becomes the first part and each non-empty inner
        /// ring becomes a hole. Each outer-ring coordinate is converted from latitude and longitude
        /// and widens the bounds. Hole coordinates are converted the same way but are not passed to
        /// UpdateBounds.
        /// </summary>
        private ESRI.ArcGIS.Mobile.Geometries.Polygon ConvertToEsriGeometry(Polygon polygon)
        {
            if (polygon == null || polygon.OuterBoundary == null)
            {
                return null;
            }

            var part = new CoordinateCollection();

            foreach (var coord in polygon.OuterBoundary.LinearRing.Coordinates)
            {
                var esriCoord = new ESRI.ArcGIS.Mobile.Geometries.Coordinate(
                                                                             LatLongConverter.ConvertToCoordinate(coord.Latitude, coord.Longitude));
                part.Add(esriCoord);
                UpdateBounds(esriCoord);
            }
            ESRI.ArcGIS.Mobile.Geometries.Polygon result = new ESRI.ArcGIS.Mobile.Geometries.Polygon(part);
            if (polygon.InnerBoundary != null)
            {
                foreach (var hole in polygon.InnerBoundary)
                {
                    if (hole.LinearRing != null)
                    {
                        var coords2 = new CoordinateCollection();
                        foreach (var coord in hole.LinearRing.Coordinates)
                        {
                            coords2.Add(new ESRI.ArcGIS.Mobile.Geometries.Coordinate(
                                                                                     LatLongConverter.ConvertToCoordinate(coord.Latitude, coord.Longitude)));
                        }
                        // Rings with no coordinates are skipped rather than added as empty holes.
                        if (coords2.Count > 0)
                        {
                            result.AddHole(coords2);
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Converts a line string into a single-part polyline, converting each coordinate from
        /// latitude and longitude and widening the bounds with it.
        /// </summary>
        private ESRI.ArcGIS.Mobile.Geometries.Polyline ConvertToEsriGeometry(LineString lineString)
        {
            var part = new CoordinateCollection();

            foreach (var coord in lineString.Coordinates)
            {
                var esriCoord = new ESRI.ArcGIS.Mobile.Geometries.Coordinate(
                                                                             LatLongConverter.ConvertToCoordinate(coord.Latitude, coord.Longitude));
                part.Add(esriCoord);
                UpdateBounds(esriCoord);
            }

            var line = new ESRI.ArcGIS.Mobile.Geometries.Polyline(part);
            return line;
        }

        /// <summary>
        /// Converts a KML point through its WGS84 latitude and longitude, widens the bounds, and
        /// returns null for a missing point.
        /// </summary>
        private ESRI.ArcGIS.Mobile.Geometries.Point ConvertToEsriGeometry(Point point)
        {
            if (point == null)
            {
                return null;
            }

            var newPoint =
                LatLongConverter.ConvertToPoint(
                                                new LatLongConverter.Wgs84Coordinate(point.Coordinate.Latitude, point.Coordinate.Longitude));

            UpdateBounds(newPoint.Coordinate);
            return newPoint;
        }

        /// <summary>
        /// Widens the shared extent to include one coordinate, under the lock because parallel
        /// workers call it. The first coordinate creates a zero-size envelope with spatial
        /// reference 102100. Example: starting from (10, 20), the point (5, 30) gives XMin 5 and
        /// YMax 30.
        /// </summary>
        private void UpdateBounds(ESRI.ArcGIS.Mobile.Geometries.Coordinate coord)
        {
            lock (_locker)
            {
                if (_bounds != null)
                {
                    // The else-if is sound because XMin never exceeds XMax, so a coordinate cannot
                    // be both below the minimum and above the maximum.
                    if (coord.X < _bounds.XMin)
                    {
                        _bounds.XMin = coord.X;
                    }
                    else if (coord.X > _bounds.XMax)
                    {
                        _bounds.XMax = coord.X;
                    }

                    if (coord.Y < _bounds.YMin)
                    {
                        _bounds.YMin = coord.Y;
                    }
                    else if (coord.Y > _bounds.YMax)
                    {
                        _bounds.YMax = coord.Y;
                    }
                }
                else
                {
                    _bounds = new Envelope(coord.X, coord.Y, coord.X, coord.Y);
                    _bounds.SpatialReference = new SpatialReference(102100);
                }
            }
        }

        /// <summary>
        /// Maps a KML geometry to a storage geometry type. Every MultiGeometry counts as a polygon
        /// whatever it contains, and unknown or null geometry gives GeometryType.Null, which makes
        /// GetOrCreatePartType fail.
        /// </summary>
        private static GeometryType DetermineGeometryType(Geometry kmlGeometry)
        {
            GeometryType partTypeDefiningGeometryType;
            if (kmlGeometry is Polygon)
            {
                partTypeDefiningGeometryType = GeometryType.Polygon;
            }
            else if (kmlGeometry is MultipleGeometry)
            {
                partTypeDefiningGeometryType = GeometryType.Polygon;
            }
            else if (kmlGeometry is LineString)
            {
                partTypeDefiningGeometryType = GeometryType.Polyline;
            }
            else if (kmlGeometry is Point)
            {
                partTypeDefiningGeometryType = GeometryType.Point;
            }
            else
            {
                partTypeDefiningGeometryType = GeometryType.Null;
            }

            return partTypeDefiningGeometryType;
        }

        /// <summary>
        /// Unpacks an exporter record key: a 4-byte little-endian id followed by the GUID bytes, so
        /// the decoded value must be exactly 20 bytes long for the Guid constructor to accept the
        /// tail.
        /// </summary>
        private static void UnpackIdentifier(string packed, out int id, out Guid clientId)
        {
            byte[] bytes = XmlNcNameSafeBase64Decode(packed);
            int remainder = bytes.Length - 4;

            id = EndianAwareBitConverter.ToInt32(bytes, 0, Endianness.Little);
            clientId = new Guid(bytes.Skip(4).ToArray());
        }

        /// <summary>
        /// Base64 form usable as an XML NCName: the '_' prefix keeps the first character from being
        /// a digit, '+' or '/', and '+', '/' and '=' become '-', '.' and '_', which NCNames allow.
        /// </summary>
        private static string XmlNcNameSafeBase64Encode(byte[] data)
        {
            string str = Convert.ToBase64String(data);

            str = '_' + str;

            str = str.Replace('+', '-');
            str = str.Replace('/', '.');
            str = str.Replace('=', '_');

            return str;
        }

        /// <summary>
        /// Inverse of the encoding: drops the one-character prefix, then maps '-', '.' and '_'
        /// back; this works because standard base64 only uses '=' as trailing padding.
        /// </summary>
        private static byte[] XmlNcNameSafeBase64Decode(string data)
        {
            data = data.Remove(0, 1);

            data = data.Replace('-', '+');
            data = data.Replace('.', '/');
            data = data.Replace('_', '=');

            return Convert.FromBase64String(data);
        }
        #endregion
    }
}
