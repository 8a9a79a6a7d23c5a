/*
 * Turns a stored project into a KML or KMZ file. DoInBackground settles the target directory and
 * file name, prepares an icon folder when loose icons are wanted, and then calls ExportProject.
 * ExportProject builds one top-level Folder and runs ExportObjectType for every feature layer in
 * parallel. Each worker fills a Document for its layer with a shared style and one Placemark per
 * feature, carrying geometry converted to WGS84, measurements and attribute values, plus a
 * separate coverage Document for geometry stored in feature attributes. Workers share one
 * ThreadSafeKmlArgs, whose lock guards document lookup and progress, and icon bytes bound for a
 * KMZ collect in a locked dictionary that is read only after all workers finish.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Media;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Projects.Csv;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common;
using SELVEREN.Common.Logging;
using SharpKml.Base;
using SharpKml.Dom;
using SharpKml.Dom.Atom;
using SharpKml.Dom.Styles;
using SharpKml.Engine;
using ColorMode = SharpKml.Dom.Styles.ColorMode;
using CoordinateCollection = SharpKml.Dom.CoordinateCollection;
using Geometry = SharpKml.Dom.Geometry;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;
using Polygon = ESRI.ArcGIS.Mobile.Geometries.Polygon;
using Polyline = ESRI.ArcGIS.Mobile.Geometries.Polyline;

namespace SELVEREN.Aspect.GdbExporterApp
{
    /// <summary>
    /// Kml export utility
    /// </summary>
    public class KmlExporter : ProjectExporter
    {
        /// <summary>
        /// Writes exported kml data to a thread safe structure
        /// </summary>
        private class ThreadSafeKmlArgs
        {
            /// <summary>
            /// The single top-level folder that every worker adds its documents to; it is also the
            /// lock object for both document lookup and the progress counter, so those two never
            /// interleave.
            /// </summary>
            private readonly Folder _projectFolder;
            /// <summary>
            /// Progress callback; it receives a whole percentage each time SubTotal is assigned.
            /// </summary>
            private readonly Action<int> _reportProgress;

            /// <summary>
            /// Creates a new instance
            /// </summary>
            /// <param name="projectFolder">Folder to write results to</param>
            /// <param name="totalTypes">Total number of feature types to be written (for progress reporting)</param>
            /// <param name="reportProgress">Function to call to report progress</param>
            public ThreadSafeKmlArgs(Folder projectFolder, int totalTypes, Action<int> reportProgress)
            {
                TotalTypes = totalTypes;
                _projectFolder = projectFolder;
                _reportProgress = reportProgress;
            }

            /// <summary>
            /// Gets a matching document from the project folder or creates a new document with the provided id if none exists
            /// </summary>
            /// <returns>The Kml document for this id</returns>
            public Document GetDocument(string id)
            {
                // Lookup and creation happen under one lock, so two workers asking for the same id
                // get one shared Document rather than two with equal ids. Two layer names that
                // reduce to the same NCName are one such case.
                lock (_projectFolder)
                {
                    var document = _projectFolder.FindFeature(id) as Document;
                    if (document == null)
                    {
                        document = new Document
                        {
                            Id = id,
                        };
                        _projectFolder.AddFeature(document);
                    }
                    return document;
                }
            }

            /// <summary>
            /// Count of finished layers; it is read and written only under the folder lock.
            /// </summary>
            private int _subtotal;

            /// <summary>
            /// Gets the number of types complete
            /// </summary>
            public int SubTotal
            {
                get
                {
                    lock (_projectFolder)
                    {
                        return _subtotal;
                    }
                }
                set
                {
                    lock (_projectFolder)
                    {
                        _subtotal = value;
                        // Example: with 3 of 8 layers done, 3/8 = 0.375, times 100 is 37.5, and
                        // the cast truncates it to 37. Layers skipped in ExportObjectType never
                        // increment the count, so it can stay below 100 until the plain-KML path
                        // reports 100 itself.
                        _reportProgress((int)((((double)_subtotal) / TotalTypes) * 100));
                    }
                }
            }

            /// <summary>
            /// Gets the total number of types to be written by the async operation
            /// </summary>
            public int TotalTypes { get; private set; }
        }

        /// <summary>
        /// Spatial reference of the stored geometries; every converter calls ToWgs84 on it so the
        /// KML receives WGS84 coordinates.
        /// </summary>
        private readonly SpatialReference _spatialReference = SpatialReference.Create(102100);
        /// <summary>
        /// Source of project info, layers, features, labels, attributes and symbol settings.
        /// </summary>
        private readonly IProjectStorage _projectStorage;

        /// <summary>
        /// Gets or sets a value indicating whether to package the results into a kmz (zip) archive. 
        /// If false, results are written to a .kml
        /// </summary>
        public bool ExportAsKmz { get; set; }

        /// <summary>
        /// Gets or sets a value that indicates whether to include icons in the kmz
        /// </summary>
        public bool IncludeIcons { get; set; }

        /// <summary>
        /// Initializes a new instance
        /// </summary>
        public KmlExporter(IProjectStorage projectStorage)
        {
            _projectStorage = projectStorage;
        }

        /// <summary>
        /// Extra entries for the KMZ archive, keyed by their path inside the archive. AddKmzFile
        /// fills it from the parallel workers, and ExportProject copies it into the archive after
        /// the parallel loop returns.
        /// </summary>
        private Dictionary<string, byte[]> _kmzFiles = new Dictionary<string, byte[]>();

        /// <summary>
        /// Performs the actual Kml export operation
        /// </summary>
        protected override void DoInBackground(BackgroundIoArgs e)
        {
            // Falls back to the directory carried in the args when DirectoryName is blank or
            // missing on disk. If the args hold a different directory, DirectoryName takes it and
            // the whole method runs again; if they hold the same one, execution continues below
            // with it.
            if (string.IsNullOrWhiteSpace(DirectoryName) || !Directory.Exists(DirectoryName))
            {
                if (string.IsNullOrWhiteSpace(e.Directory))
                {
                    var directoryEx = new DirectoryNotFoundException("Could not determine the export directory");
                    ReportError(new BackgroundIoErrorArgs(directoryEx.Message, directoryEx, BackgroundIoErrorArgs.GENERIC_ERROR));
                    return;
                }
                if (e.Directory != DirectoryName)
                {
                    DirectoryName = e.Directory;
                    DoInBackground(e);
                    return;
                }
            }

            // Reached when DirectoryName was valid or already equals e.Directory; a blank name is
            // still rejected here.
            if (string.IsNullOrWhiteSpace(DirectoryName))
            {
                var directoryEx = new DirectoryNotFoundException("Could not determine the export directory");
                ReportError(new BackgroundIoErrorArgs(directoryEx.Message, directoryEx, BackgroundIoErrorArgs.GENERIC_ERROR));
                return;
            }

            // The default name is the project name in file-safe form; no extension is added here.
            if (string.IsNullOrWhiteSpace(Filename))
            {
                // set to default
                Filename = _projectStorage.GetProjectInfo().Name.ToFileSafeString();
            }

            string exportDir = DirectoryName;            
            // Loose icons in a plain KML need a folder beside the file, so the export goes into
            // DirectoryName plus the file name without extension, with an Images subfolder. In KMZ
            // mode the icons go into the archive and the file stays directly in DirectoryName.
            if (IncludeIcons && !ExportAsKmz)
            {
                // create a directory for the icons
                var projectDir = Path.GetFileNameWithoutExtension(Filename);
                // Path.GetFileNameWithoutExtension returns an empty string for a name like ".kml",
                // so the project name is used instead.
                if (string.IsNullOrWhiteSpace(projectDir))
                {
                    projectDir = _projectStorage.GetProjectInfo().Name.ToFileSafeString();
                }
                exportDir = Path.Combine(DirectoryName, projectDir);
                if (Directory.Exists(exportDir))
                {
                    // With Overwrite, the existing project folder and everything in it, old icons
                    // included, is deleted recursively. Without it, the export stops with an error
                    // before anything is written.
                    if (Overwrite)
                    {
                        Directory.Delete(exportDir, true);
                    }
                    else
                    {
                        var fileExistsEx = new IOException("File already exists: " + exportDir);
                        ReportError(new BackgroundIoErrorArgs(fileExistsEx.Message, fileExistsEx, BackgroundIoErrorArgs.GENERIC_ERROR));
                        return;
                    }
                }

                // create project directory and images subfolder
                Directory.CreateDirectory(exportDir);
                var iconDir = Path.Combine(exportDir, "Images");
                if (!Directory.Exists(iconDir))
                {
                    Directory.CreateDirectory(iconDir);
                }
            }
            // Example: DirectoryName C:\Out, Filename Site.kml, icons on and not KMZ gives
            // C:\Out\Site\Site.kml, with icons under C:\Out\Site\Images.
            var exportFilePath = Path.Combine(exportDir, Filename);
            // An existing target file is deleted only when Overwrite is set; otherwise the error
            // is reported and nothing is exported.
            if (File.Exists(exportFilePath))
            {
                if (Overwrite)
                {
                    File.Delete(exportFilePath);
                }
                else
                {
                    var fileExistsEx = new IOException("File already exists: " + exportFilePath);
                    ReportError(new BackgroundIoErrorArgs(fileExistsEx.Message, fileExistsEx, BackgroundIoErrorArgs.GENERIC_ERROR));
                    return;
                }
            }

            ExportProject(exportFilePath, ExportAsKmz);
            
            // Errors reported during the export, such as missing symbol settings, change only the
            // final status text; the file has already been written by then.
            if (Errors != null && Errors.Count > 0)
            {
                ReportStatus("Completed with errors");
            }
            else
            {
                ReportStatus("Export complete");
            }
        }

        private void ExportProject(string exportFilePath, bool exportAsKmz)
        {
            ReportStatus("Beginning export to " + exportFilePath);

            // Root of the KML tree; each exported layer adds its own Document to it through
            // ThreadSafeKmlArgs.GetDocument.
            var projectFolder = new Folder();

            // write project info
            var projectInfo = _projectStorage.GetProjectInfo();
            projectFolder.Name = projectInfo.Name;
            projectFolder.Description = new Description {Text = projectInfo.Notes};
            projectFolder.Address = projectInfo.Location;
            projectFolder.Visibility = true;
            // The project name also serves as the Atom author name.
            projectFolder.AtomAuthor = new Author {Name = projectInfo.Name};

            // gather feature data
            var featureTypes = _projectStorage.GetFeatureLayerList();
            // The total passed here counts every layer in the list, including the ones
            // ExportObjectType will skip.
            var args = new ThreadSafeKmlArgs(projectFolder, featureTypes.Count, ReportProgress);

            ReportStatus("Gathering data...");
            
            // The localInit hands every worker the same args object rather than a per-thread copy,
            // so all shared state goes through its lock. The body returns that object unchanged,
            // and the localFinally has nothing to merge. An exception thrown by a worker surfaces
            // from Parallel.ForEach as an AggregateException.
            Parallel.ForEach(
                featureTypes,
                () => args,
                ExportObjectType,
                kmlArgs =>
                    {
                        /* No clean up needed. */
                    }
                );

            // Reached only after all layers are processed, so the folder tree and _kmzFiles are
            // complete and no worker touches them any more.
            ReportStatus("Writing to file");

            var kml = new Kml();
            kml.Hint = "EvvaBexKmlExporterV1.0";
            kml.Feature = projectFolder;

            // For a KMZ, the KML document and any icon bytes collected in _kmzFiles are written as
            // one archive. For plain KML, only the document is written, because the icons were
            // already saved as files beside it.
            if (exportAsKmz)
            {
                var kmlFile = KmlFile.Create(kml, true);
                var kmzFile = KmzFile.Create(kmlFile);
                foreach(var file in _kmzFiles)
                {
                    kmzFile.AddFile(file.Key, file.Value);
                }
                kmzFile.Save(exportFilePath);
            }
            else
            {
                // The writer from File.CreateText is used only for its underlying stream;
                // disposing the writer closes the file.
                using (var stream = File.CreateText(exportFilePath))
                {
                    var kmlFile = KmlFile.Create(kml, true);
                    kmlFile.Save(stream.BaseStream);
                    ReportProgress(100);
                }
            }
        }

        /// <summary>
        /// Parallel loop body for one layer; it returns the same shared args it was given. The
        /// order is: skip checks, the layer Document and shared style, one placemark per feature,
        /// the progress increment, then attached geometry.
        /// </summary>
        private ThreadSafeKmlArgs ExportObjectType(SpatialFeatureType partType, ParallelLoopState parallelLoopState, ThreadSafeKmlArgs args)
        {
            // After cancellation the remaining layers are left out; layers already written stay in
            // the folder.
            if (CancelPending)
            {
                return args;
            }

            // see if we should bother with this part type at all
            if (ExportPartTypeList != null && !ExportPartTypeList.Contains(partType.Name))
            {
                // Reached for a layer not in ExportPartTypeList, where a null list lets every
                // layer through. Only attached geometry is exported for such a layer, and only
                // when ExportCoverageList names it; SubTotal is not advanced either way.
                if (ExportCoverageList != null && ExportCoverageList.Contains(partType.Name))
                {
                    // not exporting type, but there may be attached parts we need to export
                    ExportAttachedGeometry(partType, args);
                }
                return args;
            }

            // create KML folder for this part type
            var folder = args.GetDocument(GetNcNameSafeString(partType.Name));
            // The Document id is the NCName-safe form of the layer name, while the displayed name
            // keeps the original text. For example, "Fire Hydrant #2" gets the id
            // "Fire_Hydrant__2" and keeps its name.
            folder.Name = partType.Name;

            // add a style that we can place on everything
            var features = _projectStorage.GetFeatureListByType(partType.LayerKey);
            
            // A layer with no settings key, or whose settings cannot be loaded, gets a notice and
            // fresh default settings, so the export carries on.
            var symbolSettings = partType.SymbolSettingsKey != Key.Empty ? _projectStorage.GetSymbolSettings(partType.SymbolSettingsKey) : null;

            if(symbolSettings == null)
            {
                ReportError(new BackgroundIoErrorArgs("Could not determine symbol settings for " + partType.Name, BackgroundIoErrorSeverity.Notify));
                symbolSettings = SymbolSettings.New();
            }

            // One style serves the whole layer. Its id is packed from the layer name and catalog
            // id, so it is a valid XML NCName and differs between layers. Every placemark below
            // points at it unless the placemark has a colored label.
            var style = GetStyleFromSymbolSettings(symbolSettings, CreatePackedStyleId(partType), partType.GeometryType);

            folder.AddStyle(style);

            foreach (var feature in features)
            {
                // The placemark is added to the layer Document first and filled in afterwards;
                // only this worker touches this Document.
                var placemark = new Placemark {};
                folder.AddFeature(placemark);
                var featureLabel = _projectStorage.GetFeatureLabel(feature.Key);
                if (featureLabel != null)
                {
                    placemark.Name = featureLabel.Text;
                }

                string styleId;
                // A colored label needs its own style, because KML keeps label color on the style.
                // The layer style is deep-cloned, given a LabelStyle and a per-feature id made of
                // the file-safe label text plus the feature key id, and added to the same
                // Document. If cloning throws, the layer style object itself is changed and added
                // again.
                if (featureLabel != null && !string.IsNullOrWhiteSpace(featureLabel.Color))
                {
                    Style placemarkStyle;

                    // attempt to clone the style w/ the label
                    try
                    {
                        placemarkStyle = KmlExtensions.DeepClone(style);
                    }
                    catch (Exception)
                    {
                        placemarkStyle = style;
                    }

                    // create a label with the color associated with this feature label
                    placemarkStyle.Label = new LabelStyle();
                    var label = ColorHelper.GetColorFromHexString(featureLabel.Color);
                    // ColorHelper yields an ARGB color, while Color32 takes alpha, blue, green,
                    // red, matching KML's aabbggrr order. For example, A=0x80, R=0x11, G=0x22,
                    // B=0x33 becomes Color32(0x80, 0x33, 0x22, 0x11).
                    placemarkStyle.Label.Color = new Color32(label.A, label.B, label.G, label.R);
                    placemarkStyle.Id = featureLabel.Text.ToFileSafeString() + feature.Key.Id;
                    folder.AddStyle(placemarkStyle);
                    styleId = "#" + placemarkStyle.Id;
                }
                else
                {
                    styleId = "#" + style.Id;
                }
                // Style references are same-document fragments ("#id"), so the referenced style
                // must sit in the same Document as the placemark.
                placemark.StyleUrl = new Uri(styleId, UriKind.Relative);

                // The layer's declared geometry type, not the runtime type of each feature's
                // geometry, picks the converter and the measurements.
                switch (partType.GeometryType)
                {
                    case GeometryType.Point:
                        placemark.Geometry = ConvertToPointGeometry(feature.Geometry as Point);
                        break;
                    case GeometryType.Multipoint:
                        placemark.Geometry = ConvertToMultiGeometry(feature.Geometry as Multipoint);
                        break;
                    case GeometryType.Polyline:
                        placemark.Geometry = ConvertToLineGeometry(feature.Geometry as Polyline);

                        // add length
                        var length = ((Polyline)feature.Geometry).GetLength(MeasureUnit.FeetAndInches);
                        // Length is measured in MeasureUnit.FeetAndInches and shown with at most
                        // two decimals: 12.345 becomes "12.35 ft" and 40 becomes "40 ft".
                        var lengthString = length.ToString("0.##") + " ft";

                        if (placemark.ExtendedData == null)
                        {
                            placemark.ExtendedData = new ExtendedData();
                        }
                        
                        placemark.ExtendedData.AddData(new Data
                                                           {
                                                               DisplayName = "Length",
                                                               Name = "Length",
                                                               Value = lengthString
                                                           });

                        break;
                    case GeometryType.Polygon:
                        placemark.Geometry = ConvertPolygonGeometryToKml(feature.Geometry as Polygon);

                        // add area
                        var area = ((Polygon) feature.Geometry).GetArea(MeasureUnit.FeetAndInches).ToString("0.###") + " ft²";
                        // The polygon case always starts a fresh ExtendedData. Area keeps up to
                        // three decimals, so 1234.5678 becomes "1234.568 ft²".
                        placemark.ExtendedData = new ExtendedData();
                            placemark.ExtendedData.AddData(new Data
                                                               {
                                                                   DisplayName = "Area",
                                                                   Name = "Area",
                                                                   Value = area
                                                               });
                        break;
                    default:
                        // Any other geometry type aborts this worker and, through
                        // Parallel.ForEach, the whole export.
                        throw new ArgumentOutOfRangeException();
                }

                // Point and Multipoint placemarks reach this point without ExtendedData.
                if (placemark.ExtendedData == null)
                {
                    placemark.ExtendedData = new ExtendedData();
                }
                // The packed identifier ties an exported placemark back to its stored feature key;
                // no DisplayName is set for it.
                placemark.ExtendedData.AddData(new Data
                                                   {
                                                              Name = "PackedIdentifier",
                                                              Value = CreatePackedIdentifier(feature)
                                                          });

                // Each attribute becomes an ExtendedData entry whose Name is the file-safe
                // attribute name and whose DisplayName is the original name.
                var attributes = _projectStorage.GetAttributeListForFeature(feature.Key);
                foreach (var attribute in attributes)
                {
                    var extendedData = placemark.ExtendedData;
                    switch (attribute.DataType)
                    {
                        // String values are always written, with null turned into an empty string.
                        case AttributeDataType.String:
                            var stringAttribute = (StringAttribute) attribute;
                            extendedData.AddData(new Data
                                                     {
                                                         DisplayName = stringAttribute.Name,
                                                         Value = string.IsNullOrEmpty(stringAttribute.Value) ? "" : stringAttribute.Value,
                                                         Name = stringAttribute.Name.ToFileSafeString()
                                                     });
                            break;
                        case AttributeDataType.Integer:
                            var integerAttribute = (IntegerAttribute) attribute;
                            // Integer, double and date values are written only when present.
                            // Numbers use the invariant culture, so the decimal separator is a
                            // period whatever the machine settings: 3.5 becomes "3.5".
                            if (integerAttribute.Value != null)
                            {
                                var val = integerAttribute.Value.Value;
                                extendedData.AddData(new Data
                                {
                                    DisplayName = integerAttribute.Name,
                                    Value = val.ToString(CultureInfo.InvariantCulture),
                                    Name = integerAttribute.Name.ToFileSafeString()
                                });
                            }
                            break;
                        case AttributeDataType.Double:
                            var doubleAttribute = (DoubleAttribute) attribute;
                            if(doubleAttribute.Value != null)
                            {
                                var val = doubleAttribute.Value.Value;
                                extendedData.AddData(new Data
                                {
                                    DisplayName = doubleAttribute.Name,
                                    Value = val.ToString(CultureInfo.InvariantCulture),
                                    Name = doubleAttribute.Name.ToFileSafeString()
                                });
                            }
                            break;
                        case AttributeDataType.DateTime:
                            var dateAttribute = (DateTimeAttribute) attribute;
                            if(dateAttribute.Value != null)
                            {
                                // Dates use ToLongDateString, which follows the current culture
                                // and drops the time of day.
                                var val = dateAttribute.Value.Value;
                                extendedData.AddData(new Data
                                {
                                    DisplayName = dateAttribute.Name,
                                    Value = val.ToLongDateString(),
                                    Name = dateAttribute.Name.ToFileSafeString()
                                });
                            }
                            break;
                        // These types produce no entry. Any value outside the listed ones throws
                        // and stops the export.
                        case AttributeDataType.Boolean:
                        case AttributeDataType.List:
                        case AttributeDataType.Geometry:
                        case AttributeDataType.Image:
                        case AttributeDataType.Jpeg:
                        case AttributeDataType.Bmp:
                        case AttributeDataType.Gif:
                        case AttributeDataType.Png:
                        case AttributeDataType.Note:
                            break;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                }
            }

            // Counted once per exported layer, before its attached geometry; the setter recomputes
            // and reports the percentage.
            args.SubTotal++;

            // Attached geometry goes into a separate "_Coverage" Document after the layer's own
            // features.
            ExportAttachedGeometry(partType, args);

            return args;
        }

        /// <summary>
        /// Packs the feature key's Id bytes in little-endian order, followed by the ClientId bytes,
        /// into an NCName-safe Base64 string, so a given key always yields the same value.
        /// </summary>
        private static string CreatePackedIdentifier(SpatialFeature part)
        {
            var bytes = part.Key.Id.GetBytes(Endianness.Little).Append(part.Key.ClientId.ToByteArray());
            return XmlNcNameSafeBase64Encode(bytes.ToArray());
        }

        /// <summary>
        /// Builds the style id from a little-endian length prefix of the name, the UTF-8 name bytes
        /// and the catalog id bytes, encoded as NCName-safe Base64. The length prefix marks where
        /// the name ends and the id bytes begin.
        /// </summary>
        private string CreatePackedStyleId(SpatialFeatureType partType)
        {
            var guidBytes = partType.CatalogId.ToByteArray();
            var nameBytes = Encoding.UTF8.GetBytes(partType.Name);
            var bytes = nameBytes.Length.GetBytes(Endianness.Little).Append(nameBytes).Append(guidBytes);
            return XmlNcNameSafeBase64Encode(bytes.ToArray());
        }

        /// <summary>
        /// Builds one KML style and uses the given id verbatim, so callers pass ids that are unique
        /// in their Document. When IncludeIcons is on, it can also write icon files or KMZ entries
        /// as a side effect.
        /// </summary>
        private Style GetStyleFromSymbolSettings(SymbolSettings symbolSettings, string id, GeometryType geometryType)
        {
            System.Windows.Media.Color fillColor;
            // A missing fill picks a random color, so the same layer can come out in a different
            // color on each export.
            if (symbolSettings.Fill != null)
            {
                fillColor = ColorHelper.GetColorFromHexString(symbolSettings.Fill);
            }
            else
            {
                fillColor = ColorHelper.GetRandomColor();
            }
            var style = new Style {Id = id};

            // deal with the polygon type
            if (geometryType == GeometryType.Polygon)
            {
                style.Polygon = new PolygonStyle();
                // Transparency is a percentage. Values 1 to 99 replace the fill alpha: 30 gives
                // 0.30 × 255 = 76.5, floor 76, and alpha 255 − 76 = 179. At 0 or 100, the fill
                // color's own alpha is used unchanged.
                if (symbolSettings.Transparency != 0 && symbolSettings.Transparency != 100)
                {
                    var percentAlpha = symbolSettings.Transparency/100d;
                    var intTransparency = (byte) (255 - Math.Floor(percentAlpha*255));
                    style.Polygon.Color = new Color32(intTransparency, fillColor.B, fillColor.G, fillColor.R);
                }
                else
                {
                    style.Polygon.Color = new Color32(fillColor.A, fillColor.B, fillColor.G, fillColor.R);
                }
                // An outline is drawn only for a border thickness of 1 or more; the fill is always
                // on.
                bool outline = symbolSettings.BorderThickness >= 1;
                style.Polygon.Outline = outline;
                style.Polygon.Fill = true;
            }

            if (geometryType == GeometryType.Polygon || geometryType == GeometryType.Polyline)
            {
                // Polygons and polylines both get a line style. A missing border color falls back
                // to white, and the width is the border thickness as is.
                var borderColor = symbolSettings.BorderColor != null ? ColorHelper.GetColorFromHexString(symbolSettings.BorderColor) : Colors.White;
                style.Line = new LineStyle();
                style.Line.Color = new Color32(borderColor.A, borderColor.B, borderColor.G, borderColor.R);
                style.Line.Width = symbolSettings.BorderThickness;
            }

            // A point icon is tinted with the fill color in normal color mode at scale 1; its
            // image link depends on the symbol type.
            if (geometryType == GeometryType.Point)
            {
                style.Icon = new IconStyle();
                style.Icon.Color = new Color32(fillColor.A, fillColor.B, fillColor.G, fillColor.R);
                style.Icon.ColorMode = ColorMode.Normal;

                style.Icon.Scale = 1;
                // Simple symbols map to hosted shape images by shape. A shape not listed leaves
                // the icon without an image link but still scales it.
                if (symbolSettings.SymbolType == SymbolType.Simple)
                {
                    // use sample google provided images
                    switch (symbolSettings.SimpleSymbolType)
                    {
                        case SimpleSymbolType.Circle:
                            style.Icon.Icon =
                                new IconStyle.IconLink(
                                    new Uri("http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png"));
                            break;
                        case SimpleSymbolType.Square:
                            style.Icon.Icon =
                                new IconStyle.IconLink(
                                    new Uri("http://maps.google.com/mapfiles/kml/shapes/placemark_square.png"));
                            break;
                        case SimpleSymbolType.Triangle:
                            style.Icon.Icon =
                                new IconStyle.IconLink(new Uri("http://maps.google.com/mapfiles/kml/shapes/triangle.png"));
                            break;
                        case SimpleSymbolType.Diamond:
                            style.Icon.Icon =
                                new IconStyle.IconLink(new Uri("http://maps.google.com/mapfiles/kml/shapes/open-diamond.png"));
                            break;
                    }
                    ScaleIconToSymbolSize(style.Icon, symbolSettings.SymbolSize); 
                }
                else if(symbolSettings.SymbolType == SymbolType.Icon)
                {
                    // use sample google provided circle icon
                    style.Icon.Icon =
                                new IconStyle.IconLink(
                                    new Uri("http://maps.google.com/mapfiles/kml/paddle/wht-circle.png"));

                    // save the image file
                    if (IncludeIcons)
                    {
                        // Loads the extra-large default-style icon at the settings' index from the
                        // icon pack. A null image leaves the hosted circle image and its tint in
                        // place.
                        var iconPack = new IconPackReader(Locations.IconPackZipFile);
                        var image = iconPack.GetIcon(IconType.Default, IconSize.ExtraLarge, symbolSettings.IconIndex);
                        if (image != null)
                        {
                            // check if file exists
                            string filename = id;
                            // The file name is the style id with its extension replaced by .bmp,
                            // placed in the Images folder under DirectoryName and the file name
                            // without extension, which is the folder DoInBackground created.
                            filename = Path.ChangeExtension(filename, ".bmp");
                            var projectDir = Path.GetFileNameWithoutExtension(Filename) ?? string.Empty;
                            var imageFileRelativePath = Path.Combine("Images", filename);
                            filename = Path.Combine(DirectoryName, projectDir, imageFileRelativePath);
                            int exists = 2;
                            // Passing "2.bmp" to Path.ChangeExtension inserts a counter before the
                            // extension, so X.bmp becomes X.2.bmp and then X.2.3.bmp, until a name
                            // is free.
                            while (File.Exists(filename))
                            {
                                filename = Path.ChangeExtension(filename, exists + ".bmp");
                                exists++;
                            }

                            try
                            {
                                // In KMZ mode the image goes into _kmzFiles under its relative
                                // path, and nothing is written to disk.
                                if (ExportAsKmz)
                                {
                                    AddKmzFile(imageFileRelativePath, image);
                                }
                                else
                                {
                                    image.Save(filename, ImageFormat.Bmp);
                                }
                            }
                            catch (Exception exc)
                            {
                                // The retry writes to the same target as the first attempt.
                                Thread.Sleep(200);
                                // After the pause the save is tried once more; a second failure is
                                // not caught here and leaves the worker.
                                SELVEREN.Common.Logging.ErrorLogger.Warn("Failed to save icon during kml export", exc);
                                if (ExportAsKmz)
                                {
                                    AddKmzFile(imageFileRelativePath, image);
                                }
                                else
                                {
                                    image.Save(filename, ImageFormat.Bmp);
                                }
                            }
                
                        
                            // set image
                            style.Icon.Icon = new IconStyle.IconLink(new Uri(imageFileRelativePath, UriKind.Relative));

                            // unset color and color mode
                            style.Icon.Color = null;
                            // A pack icon carries its own colors, so the tint and color mode are
                            // cleared, and the link points at the relative Images path.
                            style.Icon.ColorMode = null;

                            // scale it to the symbol size
                            ScaleIconToSymbolSize(style.Icon, symbolSettings.SymbolSize);
                        }
                    }
                }
                else
                {
                    // use transparent image
                    style.Icon.Icon =
                                new IconStyle.IconLink(
                                    new Uri("http://maps.google.com/mapfiles/kml/paddle/wht-blank.png"));

                    // unset color and color mode
                    style.Icon.Color = null;
                    // The blank paddle image is cleared of tint. With IncludeIcons on, the user's
                    // own image replaces it whenever one is exported.
                    style.Icon.ColorMode = null;

                    // save the image file
                    if (IncludeIcons)
                    {
                        // An empty result means there is no user image, and the blank link stays.
                        // Otherwise the returned path gets a ".\" prefix, so Images\X.png becomes
                        // .\Images\X.png.
                        var exportedImageFile = ExportCustomImageToFile(symbolSettings, id);
                        if (!string.IsNullOrEmpty(exportedImageFile))
                        {
                            // set image
                            style.Icon.Icon = new IconStyle.IconLink(new Uri(Path.Combine(".\\", exportedImageFile), UriKind.Relative));
                            ScaleIconToSymbolSize(style.Icon, symbolSettings.SymbolSize);
                        }
                    }

                }
            }

            return style;
        }

        /// <summary>
        /// Maps the size to a KML scale: Small 0.8, Medium 0.6, Large 1, ExtraLarge 1.5. Any other
        /// value leaves the scale already set.
        /// </summary>
        private void ScaleIconToSymbolSize(IconStyle icon, IconSize symbolSize)
        {
            switch (symbolSize)
            {
                case IconSize.Small:
                    icon.Scale = .8;
                    break;
                case IconSize.Medium:
                    icon.Scale = .6;
                    break;
                case IconSize.Large:
                    icon.Scale = 1;
                    break;
                case IconSize.ExtraLarge:
                    icon.Scale = 1.5;
                    break;
            }
        }

        /// <summary>
        /// Saves the settings' user-defined image, or adds it to the KMZ, and returns its path
        /// relative to the KML; it returns an empty string when there is no image. The name comes
        /// from objectTypeName, here a style id, or from a random name when that is null.
        /// </summary>
        private string ExportCustomImageToFile(SymbolSettings symbolSettings, string objectTypeName)
        {
            if (objectTypeName == null)
            {
                objectTypeName = Path.GetRandomFileName();
            }

            if(symbolSettings.UserDefinedImage == null)
            {
                return string.Empty;
            }

            var image = symbolSettings.UserDefinedImage.Image;
            string fileExtension;
            // The extension follows the stored image format; an unknown format throws.
            switch (symbolSettings.UserDefinedImage.StorableImageFormat)
            {
                case StorableImageFormat.Bmp:
                    fileExtension = ".bmp";
                    break;
                case StorableImageFormat.Gif:
                    fileExtension = ".gif";
                    break;
                case StorableImageFormat.Jpg:
                    fileExtension = ".jpg";
                    break;
                case StorableImageFormat.Png:
                    fileExtension = ".png";
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }

            // check if file exists
            var filename = objectTypeName;
            filename = Path.ChangeExtension(filename, fileExtension);
            var projectDir = Path.GetFileNameWithoutExtension(Filename) ?? string.Empty;
            var imageFileRelativePath = Path.Combine("Images", filename);
            filename = Path.Combine(DirectoryName, projectDir, imageFileRelativePath);
            // Uses the same counter scheme as for pack icons: X.png, then X.2.png, then X.2.3.png.
            int exists = 2;
            while(File.Exists(filename))
            {
                filename = Path.ChangeExtension(filename, exists + fileExtension);
                exists++;
            }
            
            try
            {
                if (ExportAsKmz)
                {
                    AddKmzFile(imageFileRelativePath, image);
                }
                else
                {
                    // Plain KML saves the image in its stored format; the KMZ path goes through
                    // AddKmzFile.
                    image.Save(filename, symbolSettings.UserDefinedImage.ImageFormat);
                }
            }
            catch (System.Runtime.InteropServices.ExternalException exc)
            {
                // trying to export to an exisiting image path that is used elsewhere
                // sleep then try
                SELVEREN.Common.Logging.ErrorLogger.Error("Error saving image for export " + filename, exc);
                // ExternalException is what GDI+ raises when a save fails. After logging and a
                // short pause, the save is retried once. A second failure is reported as a notice
                // and rethrown, which aborts the export.
                Thread.Sleep(100);
                try
                {
                    if (ExportAsKmz)
                    {
                        AddKmzFile(imageFileRelativePath, image);
                    }
                    else
                    {
                        image.Save(filename, symbolSettings.UserDefinedImage.ImageFormat);
                    }
                }
                catch (Exception exc2)
                {
                    ReportError(new BackgroundIoErrorArgs("Failed to save icon for " + objectTypeName, exc2, BackgroundIoErrorSeverity.Notify));
                    throw;
                }
            }

            // We need a relative path here so kmz files know how to find their own images. 
            // KML handles a relative path as a relative path inside a kmz file. 
            // but requires a single "./" on a kml file when you open it in the same folder
            var relativeFileName = ExportAsKmz ? imageFileRelativePath : Path.Combine("Images", Path.GetFileName(filename));
            // For plain KML the returned name includes any counter added above, for example
            // Images\X.2.png.
            return relativeFileName;
        }

        /// <summary>
        /// One shell gives one KML polygon with that shell's holes. Several shells give a
        /// MultipleGeometry with one polygon per shell. No shells but some parts give one hole-less
        /// polygon per part. Anything else, like a null input, gives null.
        /// </summary>
        private Geometry ConvertPolygonGeometryToKml(Polygon esriPolygon)
        {
            if (esriPolygon == null)
            {
                return null;
            }

            if (esriPolygon.ShellCount == 1)
            {
                return ConvertPolygonGeometryToKml(esriPolygon.GetShell(0), esriPolygon.GetHoles(0));
            }

            if (esriPolygon.ShellCount > 1)
            {
                var geometry = new MultipleGeometry();
                for (int i = 0; i < esriPolygon.ShellCount; i++)
                {
                    geometry.AddGeometry(ConvertPolygonGeometryToKml(esriPolygon.GetShell(i), esriPolygon.GetHoles(i)));
                }
                return geometry;
            }

            if(esriPolygon.PartCount > 0)
            {
                var geometry = new MultipleGeometry();
                for (int i = 0; i < esriPolygon.PartCount; i++)
                {
                    geometry.AddGeometry(ConvertPolygonGeometryToKml(esriPolygon.GetPart(i), null));
                }
                return geometry;
            }

            return null;
        }

        /// <summary>
        /// Outer ring coordinates are converted one at a time, while each hole is converted as a
        /// whole collection. Vector takes latitude then longitude, so Y goes first.
        /// </summary>
        private SharpKml.Dom.Polygon ConvertPolygonGeometryToKml(IEnumerable<Coordinate> shell, IEnumerable<ESRI.ArcGIS.Mobile.Geometries.CoordinateCollection> holes)
        {
            var polygon = new SharpKml.Dom.Polygon
                              {
                                  OuterBoundary =
                                      new OuterBoundary
                                          {
                                              LinearRing =
                                                  new LinearRing
                                                      {
                                                          Coordinates =
                                                              new CoordinateCollection()
                                                      }
                                          }
                              };

            foreach (var coordinate in shell)
            {
                var wgs = _spatialReference.ToWgs84(coordinate);
                polygon.OuterBoundary.LinearRing.Coordinates.Add(new Vector(wgs.Y, wgs.X));
            }

            // Null holes, as passed for raw parts, mean the polygon has no inner boundaries.
            if (holes != null)
            {
                foreach (var hole in holes)
                {
                    var innerBoundary = new InnerBoundary();
                    polygon.AddInnerBoundary(innerBoundary);
                    innerBoundary.LinearRing = new LinearRing {Coordinates = new CoordinateCollection()};

                    var wgs = _spatialReference.ToWgs84(hole);
                    foreach (var coordinate in wgs)
                    {
                        innerBoundary.LinearRing.Coordinates.Add(new Vector(coordinate.Y, coordinate.X));
                    }
                }
            }
            return polygon;
        }

        /// <summary>
        /// All parts are appended into one LineString, so parts of 3 and 2 points become one
        /// 5-point line.
        /// </summary>
        private LineString ConvertToLineGeometry(Polyline polyline)
        {
            if (polyline == null)
            {
                return null;
            }

            var places = new LineString();
            if (places.Coordinates == null)
            {
                places.Coordinates = new CoordinateCollection();
            }
            foreach (var part in polyline.Parts)
            {
                var wgs = _spatialReference.ToWgs84(part);

                foreach (var coordinate in wgs)
                {
                    places.Coordinates.Add(new Vector(coordinate.Y, coordinate.X));
                } 
            }
            
            return places;
        }

        /// <summary>
        /// Each coordinate becomes its own KML point inside one MultipleGeometry.
        /// </summary>
        private Geometry ConvertToMultiGeometry(Multipoint multipoint)
        {
            var geometry = new MultipleGeometry();
            foreach (var part in multipoint.Coordinates)
            {
                var sub = new SharpKml.Dom.Point();
                var org = _spatialReference.ToWgs84(part);
                sub.Coordinate = new Vector(org.Y, org.X);
                geometry.AddGeometry(sub);
            }
            return geometry;
        }

        /// <summary>
        /// Returns null for a null input, which includes a non-Point geometry passed through "as";
        /// otherwise it returns one converted coordinate.
        /// </summary>
        private SharpKml.Dom.Point ConvertToPointGeometry(Point geometry)
        {
            if (geometry == null)
            {
                return null;
            }

            var feature = new SharpKml.Dom.Point();
            var org = _spatialReference.ToWgs84(geometry.Coordinate);
            feature.Coordinate = new Vector(org.Y, org.X);
            return feature;
        }

        /// <summary>
        /// Reads the layer's features again and turns each geometry attribute into a placemark in a
        /// "_Coverage" Document. It runs for exported layers after their features, and for
        /// coverage-only layers on its own.
        /// </summary>
        private void ExportAttachedGeometry(SpatialFeatureType partType, ThreadSafeKmlArgs args)
        {
            // handle exporting attached geometry
            // for the attached geometry, this is odd, because it technically belongs to the type rather than the individual feature
            // but it seems nicer to export the most specific version of a feature we have
            var features = _projectStorage.GetFeatureListByType(partType.LayerKey);

            // create the list of attached geometry placemarks
            var attachedPlacemarks = new List<Feature>();
            // Ends up holding the geometry type of the last attached geometry seen, and that type
            // alone shapes the shared coverage style; it stays Polygon if there is none.
            var coverageGeometryType = GeometryType.Polygon;
            foreach (var feature in features)
            {
                // add attached geometry
                var geometryAttributes = _projectStorage.GetAttributeListForFeature<GeometryAttribute>(feature.Key);

                if (geometryAttributes != null)
                {
                    foreach (var attribute in geometryAttributes)
                    {
                        // Label Position geometry attributes are skipped.
                        if (attribute.Name == "Label Position") continue;


                        var placemark = new Placemark {ExtendedData = new ExtendedData()};
                        placemark.Name = partType.Name + " " + attribute.Name;
                        coverageGeometryType = attribute.GeometryType;

                        // set symbol settings, if applicable
                        var symbolSettings = attribute.SymbolSettingsKey == Key.Empty
                                                 ? null
                                                 : _projectStorage.GetSymbolSettings(attribute.SymbolSettingsKey);
                        // The per-attribute style uses the feature key id as its id and sits
                        // inline on the placemark. The StyleUrl set here is replaced later, when
                        // the placemark joins the coverage Document.
                        if (symbolSettings != null)
                        {
                            var styleId = feature.Key.Id.ToString(CultureInfo.InvariantCulture);
                            placemark.AddStyle(GetStyleFromSymbolSettings(symbolSettings, styleId,
                                                                          attribute.GeometryType));

                            placemark.StyleUrl = new Uri("#" + styleId, UriKind.Relative);
                        }

                        // Geometry types not listed leave the placemark without geometry.
                        switch (attribute.GeometryType)
                        {
                            case GeometryType.Point:
                                placemark.Geometry = ConvertToPointGeometry(attribute.Value as Point);
                                break;
                            case GeometryType.Multipoint:
                                placemark.Geometry = ConvertToMultiGeometry(attribute.Value as Multipoint);
                                break;
                            case GeometryType.Polyline:
                                placemark.Geometry = ConvertToLineGeometry(attribute.Value as Polyline);
                                break;
                            case GeometryType.Polygon:
                                // Polygon coverage gets area and perimeter with up to two
                                // decimals; these entries carry only a DisplayName.
                                placemark.Geometry = ConvertPolygonGeometryToKml(attribute.Value as Polygon);

                                // add perimeter and area
                                var area = ((Polygon) attribute.Value).GetArea(MeasureUnit.FeetAndInches).ToString("0.##") + " ft²";
                                placemark.ExtendedData.AddData(new Data
                                {
                                    DisplayName = "Area",
                                    Value = area
                                });

                                var perimeter = ((Polygon)attribute.Value).GetPerimeter(MeasureUnit.FeetAndInches).ToString("0.##") + " ft";
                                placemark.ExtendedData.AddData(new Data
                                {
                                    DisplayName = "Perimeter",
                                    Value = perimeter
                                });
                                break;
                        }

                        attachedPlacemarks.Add(placemark);

                        // The parent feature's label text is recorded so a coverage item can be
                        // tied to its feature.
                        var label = _projectStorage.GetFeatureLabel(feature.Key);
                        if (label != null)
                        {
                            placemark.ExtendedData.AddData(new Data
                                                           {
                                                               DisplayName = "Parent",
                                                               Name = "Parent",
                                                               Value = label.Text
                                                           });
                        }
                    }
                }
            }

            // add attached geometry placemarks to a new document
            if (attachedPlacemarks.Count > 0)
            {
                // This Document is created only when at least one attached geometry exists, so
                // layers without any get no coverage Document.
                var coverageFolder = args.GetDocument(GetNcNameSafeString(partType.Name) + "_Coverage");
                coverageFolder.Name = partType.Name + " Coverage";

                // make symbol from feature type settings
                var symbolSettings = SymbolSettings.New();
                // The type's own settings replace the fresh defaults when the type has a settings
                // key.
                if (partType.SymbolSettingsKey != Key.Empty)
                {
                    symbolSettings = _projectStorage.GetSymbolSettings(partType.SymbolSettingsKey) ?? symbolSettings;
                }
                // The style id is the folder's display name, for example "Fire Hydrant #2
                // Coverage", and every coverage placemark of the layer points at it.
                var style = GetStyleFromSymbolSettings(symbolSettings, coverageFolder.Name,
                                                       coverageGeometryType);
                coverageFolder.AddStyle(style);

                foreach (var attachedPlaceMark in attachedPlacemarks)
                {
                    coverageFolder.AddFeature(attachedPlaceMark);
                    attachedPlaceMark.StyleUrl = new Uri("#" + style.Id, UriKind.Relative);
                }
            }
        }

        /// <summary>
        /// Encodes the specified string using Base64 encoding that is Xml NCNAME compliant
        /// </summary>
        /// <param name="data">Data to be encoded</param>
        /// <returns>Encoded string</returns>
        private static string XmlNcNameSafeBase64Encode(byte[] data)
        {
            // Example: bytes FB FF give "+/8=", then "_+/8=", then "_-.8_". Standard Base64 never
            // produces '-', '.' or '_', so each replacement can be reversed.
            var ncNameData = Convert.ToBase64String(data);

            // prefix with '_' so the name never starts with a digit
            ncNameData = '_' + ncNameData;

            ncNameData = ncNameData.Replace('+', '-');
            ncNameData = ncNameData.Replace('/', '.');
            ncNameData = ncNameData.Replace('=', '_');

            return ncNameData;
        }

        /// <summary>
        /// Decodes a string into a byte[]
        /// </summary>
        /// <param name="data">Data to be decoded</param>
        /// <returns>Decoded array of bytes</returns>
        private static byte[] XmlNcNameSafeBase64Decode(string data)
        {
            // remove the '_' prefix
            data = data.Remove(0, 1);

            // Reverses the encode replacements. Once the prefix is gone, '_' can only be padding,
            // so "-.8_" becomes "+/8=" and decodes to FB FF.
            data = data.Replace('-', '+');
            data = data.Replace('.', '/');
            data = data.Replace('_', '=');

            return Convert.FromBase64String(data);
        }

        /// <summary>
        /// Any character other than a letter, digit, '.' or '_' becomes '_' and the length is kept,
        /// so "Fire Hydrant #2" becomes "Fire_Hydrant__2". Char.IsLetterOrDigit also accepts
        /// non-ASCII letters, and different names can yield the same result.
        /// </summary>
        private static string GetNcNameSafeString(string name)
        {
            // ensure it only contains letters, digits, . (period) or _ (underscore)
            var ncName = new StringBuilder(name.Length);
            foreach (var c in name)
            {
                    if (Char.IsLetterOrDigit(c) || c == '.' || c == '_')
                {
                    ncName.Append(c);
                }
                    else
                    {
                        ncName.Append('_');
                    }
                }

            return ncName.ToString();
        }

        // Serializes the bitmap into the kmz's files. _kmzFiles is shared by the parallel workers,
        // so writes take its lock; a repeated relative path replaces the earlier entry.
        private void AddKmzFile(string relativePath, Image image)
        {
            // Encoding happens outside the lock, so only the dictionary write is serialized.
            var bin = SerializeImage(image);
            lock (_kmzFiles)
            {
                _kmzFiles[relativePath] = bin;
            }
        }

        /// <summary>
        /// Encodes the image as BMP into memory and returns the stream's underlying buffer.
        /// </summary>
        private static byte[] SerializeImage(Image image)
        {
            var stream = new MemoryStream();
            image.Save(stream, ImageFormat.Bmp);
            return stream.GetBuffer();
        }
    }
}
