/*
 * Writes every feature layer of a project storage into a folder of ESRI shapefiles, one file per
 * layer, each zipped with its sidecar files. ExportProject chooses the output folder and runs
 * ExportPartType in parallel over the layers. ExportPartType sends each layer to the point,
 * multipoint, polyline or polygon exporter, which converts the ESRI mobile geometries to
 * DotSpatial ones, copies each feature's data tags into attribute columns, saves the file with one
 * fixed projection and zips it. Polygons kept in a feature's "Coverage" data tag go to a separate
 * "<layer> Coverage" shapefile. The parallel workers share the output folder, a list of used file
 * names guarded by a lock, and an atomic progress counter.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Topology;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using Ionic.Zip;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Projects.Csv;
using AttributeDataType = SELVEREN.Aspect.Features.Attributes.AttributeDataType;
using Coordinate = DotSpatial.Topology.Coordinate;
using FeatureType = SELVEREN.Aspect.Features.FeatureType;
using Geometry = ESRI.ArcGIS.Mobile.Geometries.Geometry;
using GeometryType = ESRI.ArcGIS.Mobile.Geometries.GeometryType;
using LineString = DotSpatial.Topology.LineString;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;
using Polygon = ESRI.ArcGIS.Mobile.Geometries.Polygon;

namespace SELVEREN.Aspect.GdbExporterApp
{
    /// <summary>
    /// Runs as a background I/O job: DoInBackground calls ExportProject with the inherited
    /// DirectoryName and Overwrite, and the inherited Filename, ExportPartTypeList,
    /// ExportCoverageList and CancelPending settings steer what gets written.
    /// </summary>
    public class ShapeFileExporter : ProjectExporter
    {
        /// <summary>
        /// Output folder chosen once by ExportProject before the parallel loop starts; every
        /// per-layer exporter builds its .shp path from this field, while the folderPath argument
        /// is only checked for being blank.
        /// </summary>
        private string _folderPath;
        private readonly IProjectStorage _projectStorage;
        /// <summary>
        /// Denominator for progress, set to the number of layers before the loop;
        /// CheckForInvalidArgs raises a zero to one when cancelling.
        /// </summary>
        private int _totalPartTypes;
        /// <summary>
        /// Count of finished layers, changed only through Interlocked.Increment because several
        /// workers finish at once.
        /// </summary>
        private int _partTypesExported;
        /// <summary>
        /// File-safe base names already handed out during the current export, so two layers whose
        /// names map to the same safe string still get separate files.
        /// </summary>
        private List<string> _partTypeNamesExported;

        /// <summary>
        /// Projection stamped on every saved shapefile, built from the ESRI spatial reference with
        /// that id; being private and readonly, the same instance also serves as the lock object
        /// guarding _partTypeNamesExported.
        /// </summary>
        private readonly ProjectionInfo _projectionInfo =
            ProjectionInfo.FromEsriString(SpatialReference.Create(102100).CoordinateSystemString);

        public ShapeFileExporter(IProjectStorage projectStorage)
        {
            _projectStorage = projectStorage;
        }

        /// <summary>
        /// Folder choice, traced for a project named "Site": with no Filename and an existing
        /// "Site" folder, overwrite deletes it, otherwise "Site - 2", "Site - 3" and so on are
        /// tried until one is free. With a Filename, an existing folder is an error unless
        /// overwrite is set, and then the folder is reused rather than deleted.
        /// </summary>
        public void ExportProject(string directoryPath, bool overwrite)
        {
            if (_projectStorage == null)
            {
                // Missing storage is thrown as an exception rather than sent through ReportError
                // like the other failures.
                throw new NullReferenceException("IProjectStorage object cannot be null when exporting to shape file");
            }

            var projInfo = _projectStorage.GetProjectInfo();
            if (string.IsNullOrWhiteSpace(Filename))
            {
                _folderPath = Path.Combine(directoryPath, projInfo.Name);
                if (Directory.Exists(_folderPath))
                {
                    if (overwrite)
                    {
                        // Recursive delete removes the whole folder, including files that did not
                        // come from an earlier export.
                        Directory.Delete(_folderPath, true);
                    }
                    else
                    {
                        // Numbering starts at 2, so the first alternative is "<name> - 2".
                        var i = 2;
                        while (Directory.Exists(_folderPath))
                        {
                            _folderPath = Path.Combine(directoryPath, $"{projInfo.Name} - {i++}");
                        }
                    }
                }
            }
            else
            {
                _folderPath = Path.Combine(directoryPath, Filename);
                if (Directory.Exists(_folderPath) && !overwrite)
                {
                    ReportError(new BackgroundIoErrorArgs($"File already exists: {_folderPath}", ErrorType.FileAlreadyExists));
                    // Nothing is written or reported as progress in this case; the job simply ends
                    // after the error.
                    return;
                }
            }

            ReportStatus($"Beginning export to {_folderPath}");
            // CreateDirectory does nothing when the folder already exists, which the
            // Filename-with-overwrite path relies on.
            Directory.CreateDirectory(_folderPath);
            var featureTypeList = _projectStorage.GetFeatureLayerList();

            // Every layer counts toward the total, but layers filtered out by ExportPartTypeList
            // or skipped by cancellation never bump the counter, so progress may stop short until
            // the final ReportProgress(100).
            _totalPartTypes = featureTypeList.Count;
            _partTypesExported = 0;

            // The list is replaced under the same lock that GetFilenameFromPartTypeName takes, so
            // no worker sees a half-swapped reference.
            lock (_projectionInfo)
            {
                _partTypeNamesExported = new List<string>();
            }
            // Each layer runs on a thread-pool worker; ForEach returns only after all have
            // finished, so the lines below see every file written. An exception thrown inside a
            // worker comes out of ForEach wrapped in an AggregateException.
            Parallel.ForEach(featureTypeList, ExportPartType);

            ReportProgress(100);
            ReportStatus("Finished export");
            // Clearing afterwards means names are kept unique only within one run; a later run
            // reuses them and overwrites the files.
            _partTypeNamesExported.Clear();
        }

        /// <summary>
        /// Per-layer worker: quits on cancellation, applies the export filter, dispatches on the
        /// layer's geometry type, then records one finished layer for progress.
        /// </summary>
        private void ExportPartType(SpatialFeatureType partType, ParallelLoopState loopState, long index)
        {
            if (CancelPending)
            {
                return;
            }

            // A null ExportPartTypeList means every layer is exported; otherwise only layers whose
            // Name matches an entry exactly.
            if (ExportPartTypeList != null && !ExportPartTypeList.Any(projectPartType =>
            {
                return partType.Name == projectPartType;
            }))
            {
                // Layers left out of the main export still get their coverage file, subject only
                // to ExportCoverageList.
                ExportAttachedGeometryForPartType(_projectStorage, partType, _folderPath);
                ReportStatus($"Not exporting {partType.Name}");
                return;
            }

            ReportStatus($"Exporting {partType.Name}");

            switch (partType.GeometryType)
            {
                case GeometryType.Point:
                    ExportPointShapeFile(partType, _projectStorage, _folderPath);
                    break;

                case GeometryType.Multipoint:
                    ExportMultiPointShapeFile(partType, _projectStorage, _folderPath);
                    break;

                case GeometryType.Polyline:
                    ExportPolyLineShapeFile(partType, _projectStorage, _folderPath);
                    break;

                case GeometryType.Polygon:
                    ExportPolygonShapeFile(partType, _projectStorage, _folderPath);
                    break;

                default:
                    ReportError(
                        new BackgroundIoErrorArgs(
                            $"Part type geometry for {partType.Name} is not valid for export",
                            ErrorType.Unknown));
                    break;
            }

            // Reached for every dispatched layer, including the unsupported-geometry case, so
            // progress advances even when nothing was written.
            ReportPartTypeExportComplete();
        }

        /// <summary>
        /// Builds a polygon shapefile named "&lt;layer&gt; Coverage" from each feature's "Coverage"
        /// data tag. Polygon values are added without attributes, because no feature is passed to
        /// AddFeatureAndAttributesToShapeFile. Other geometry types only produce errors, but they
        /// still count as found, so the file can be saved with no features.
        /// </summary>
        public void ExportAttachedGeometryForPartType(IProjectStorage projectStorage, SpatialFeatureType partType, string folderPath)
        {
            // A null ExportCoverageList means coverage is written for every layer.
            if (ExportCoverageList != null && !ExportCoverageList.Contains(partType.Name))
                return;

            var esriFeatureList = projectStorage.GetFeatureListByType(partType.LayerKey);
            if (esriFeatureList == null) return;

            // The file name is reserved here even if no coverage turns up, so a later layer that
            // wants the same name gets a numbered one.
            var shapeFile = new PolygonShapefile
            {
                Filename = Path.Combine(folderPath, GetFilenameFromPartTypeName(partType.Name + " Coverage") + ".shp")
            };
            var attachedGeometryWasFound = false;
            foreach (var esriFeature in esriFeatureList)
            {
                var geometryAttribute = esriFeature.GetDataTag<GeometryAttribute>(projectStorage, "Coverage");

                // Features without a "Coverage" tag are skipped and do not cause a file to be
                // written.
                if (geometryAttribute == null) continue;

                attachedGeometryWasFound = true;
                var geometry = geometryAttribute.Value;
                
                switch (geometryAttribute.GeometryType)
                {
                    case GeometryType.Point:
                        var esriPoint = geometry as Point;
                        if (esriPoint != null)
                        {
                            ReportError(new BackgroundIoErrorArgs("Attached geometry of type Point is not currently supported", ErrorType.Unknown));
                        }
                        else
                        {
                            ReportError(new BackgroundIoErrorArgs(
                                $"The attached geometry was not an esri point as expected. Part type: {partType.Name} Part id: {esriFeature.Key.Id}",
                                ErrorType.Unknown));
                        }
                        break;

                    case GeometryType.Multipoint:
                        var esriMultiPoint = geometry as Multipoint;
                        if (esriMultiPoint != null)
                        {
                            ReportError(new BackgroundIoErrorArgs("Attached geometry of type MultiPoint is not currently supported", ErrorType.Unknown));
                        }
                        else
                        {
                            ReportError(new BackgroundIoErrorArgs(
                                $"The attached geometry was not an esri multi point as expected.  Part type: {partType.Name} Part id: {esriFeature.Key.Id}",
                                ErrorType.Unknown));
                        }
                        break;
                    case GeometryType.Polyline:
                        var esriPolyLine = geometry as Polyline;
                        if (esriPolyLine != null)
                        {
                            ReportError(new BackgroundIoErrorArgs("Attached geometry of type PolyLine is not currently supported", ErrorType.Unknown));
                        }
                        else
                        {
                            ReportError(new BackgroundIoErrorArgs(
                                $"The attached geometry was not an esri multi point as expected.  Part type: {partType.Name} Part id: {esriFeature.Key.Id}",
                                ErrorType.Unknown));
                        }
                        break;
                    case GeometryType.Polygon:
                        var esriPolygon = geometry as Polygon;
                        if (esriPolygon != null)
                        {
                            // More than one shell becomes a MultiPolygon with one polygon per
                            // shell; otherwise shell 0, with its holes, becomes a single polygon.
                            if (esriPolygon.ShellCount > 1)
                            {
                                AddFeatureAndAttributesToShapeFile(projectStorage, null, shapeFile,
                                    ConvertEsriPolygonToDotSpatialMultiPolygon(esriPolygon));
                            }
                            else
                            {
                                AddFeatureAndAttributesToShapeFile(projectStorage, null, shapeFile,
                                    ConvertEsriPolygonToDotSpatialPolygon(esriPolygon, 0));
                            }
                        }
                        else
                        {
                            ReportError(new BackgroundIoErrorArgs(
                                $"The attached geometry was not an esri polygon as expected. Part type: {partType.Name} Part id: {esriFeature.Key.Id}",
                                ErrorType.Unknown));
                        }
                        break;
                    default:
                        // Any other geometry type throws, and from inside the parallel loop this
                        // aborts ExportProject.
                        throw new ArgumentOutOfRangeException();
                }
            }
            if (attachedGeometryWasFound)
            {
                ReportStatus($"Exporting {partType.Name} attached geometry");
                // The extent is recomputed after all features are added so the saved header bounds
                // cover them.
                shapeFile.UpdateExtent();
                shapeFile.Projection = _projectionInfo;
                shapeFile.SaveAs(shapeFile.Filename,true);
                ZipShapeFiles(shapeFile.Filename);
            }
        }

        /// <summary>
        /// Reserves a unique base name under the lock so that the check and the add happen as one
        /// step across workers. Example: if "Roads" is taken it becomes "Roads 2"; if that is also
        /// taken the suffix is added again, giving "Roads 2 3", because the loop appends to the
        /// already-suffixed name.
        /// </summary>
        private string GetFilenameFromPartTypeName(string name)
        {
            var outputFilename = name.ToFileSafeString();
            lock (_projectionInfo)
            {
                var i = 2;
                while (_partTypeNamesExported.Contains(outputFilename))
                {
                    outputFilename = $"{outputFilename} {i}";
                    i++;
                }
                _partTypeNamesExported.Add(outputFilename);
            }
            return outputFilename;
        }

        /// <summary>
        /// Polygon exporter: validates the arguments and the layer's geometry type, converts each
        /// polygon feature in storage order, and reports and skips features whose geometry is not a
        /// Polygon. It saves the file with the shared projection and then zips it; cancellation
        /// after the loop leaves no file on disk.
        /// </summary>
        public void ExportPolygonShapeFile(SpatialFeatureType partType, IProjectStorage projectStorage, string folderPath)
        {
            // Check for bad args
            if (CheckForInvalidArgs(partType, projectStorage, folderPath))
                return;

            if (partType.GeometryType != GeometryType.Polygon)
            {
                ReportError(
                    new BackgroundIoErrorArgs(
                        $"Part type of geometry {partType.GeometryType} cannot be exported as a polygon.  Part Type: {partType.Name}",
                        ErrorType.Unknown));
                return;
            }

            // Add features

            IList<SpatialFeature> esriFeatureList = projectStorage.GetFeatureListByType(partType.LayerKey);
            // The path comes from _folderPath, not the folderPath argument.
            var filepath = Path.Combine(_folderPath, GetFilenameFromPartTypeName(partType.Name) + ".shp");
            var shapeFile = new PolygonShapefile { Filename = filepath };
   
            if (esriFeatureList != null)
            {
                foreach (var esriFeature in esriFeatureList)
                {
                    if (esriFeature.Geometry is Polygon)
                    {
                        var esriPolygon = (Polygon)esriFeature.Geometry;
                        IBasicGeometry exportGeometry;
                        if (esriPolygon.ShellCount > 1)
                        {
                            exportGeometry = ConvertEsriPolygonToDotSpatialMultiPolygon(esriPolygon);
                        }
                        else
                        {
                            exportGeometry = ConvertEsriPolygonToDotSpatialPolygon(esriPolygon, 0);
                        }

                        AddFeatureAndAttributesToShapeFile(projectStorage, esriFeature, shapeFile, exportGeometry);
                    }
                    else
                    {
                        ReportError(
                            new BackgroundIoErrorArgs(
                                $"Geometry provided is not of type Polygon. part type: {partType.Name} part Id: {esriFeature.Key.Id}",
                                ErrorType.Unknown));
                    }
                }
            }

            // Returning here skips saving and zipping, but the file name stays reserved for this
            // run.
            if (CancelPending) return;

            shapeFile.Projection = _projectionInfo;

            shapeFile.UpdateExtent();
            shapeFile.SaveAs(filepath,true);
            ZipShapeFiles(filepath);
        }

        /// <summary>
        /// Builds one DotSpatial polygon from shell shellIndex and its holes. If the polygon
        /// reports fewer shells than that index but enough parts, part shellIndex is used as a
        /// shell with no holes; example: ShellCount 0, PartCount 1, index 0 uses GetPart(0).
        /// Otherwise it reports an error and returns null. Only X and Y are copied.
        /// </summary>
        private DotSpatial.Topology.Polygon ConvertEsriPolygonToDotSpatialPolygon(Polygon esriPolygon, int shellIndex)
        {
            CoordinateCollection shellCollection;
            IEnumerable<CoordinateCollection> holeCollections = null;

            if (esriPolygon.ShellCount > shellIndex)
            {
                shellCollection = esriPolygon.GetShell(shellIndex);
                holeCollections = esriPolygon.GetHoles(shellIndex);
                esriPolygon.GetHoles(shellIndex);
            }
            else if (esriPolygon.PartCount > shellIndex)
            {
                shellCollection = esriPolygon.GetPart(shellIndex);
            }
            else
            {
                ReportError(new BackgroundIoErrorArgs("Could not convert polygon into exportable geometry", ErrorType.Unknown));
                return null;
            }

            var dsShellCoordinates =
                shellCollection.Select(coord => new Coordinate(coord.X, coord.Y)).ToList();

            // With holes, the shell and each hole are wrapped as LinearRings for the
            // shell-plus-holes constructor.
            if (holeCollections != null && holeCollections.Any())
            {
                var shell = new LinearRing(dsShellCoordinates);
                var dsPolygonHoles = holeCollections.Select(holeCollection => holeCollection
                    .Select(coord => new Coordinate(coord.X, coord.Y))
                    .ToList())
                    .Select(holeCoordinates => new LinearRing(holeCoordinates));
                // The hole rings are cast to ILinearRing to fit the constructor's array parameter
                // type.
                return new DotSpatial.Topology.Polygon(shell, dsPolygonHoles.Cast<ILinearRing>().ToArray());
            }
            // Without holes, the plain coordinate-list constructor is used.
            return new DotSpatial.Topology.Polygon(dsShellCoordinates);
        }

        /// <summary>
        /// Converts each shell with its own holes into a separate polygon of one MultiPolygon;
        /// callers use it only when ShellCount is above 1.
        /// </summary>
        private MultiPolygon ConvertEsriPolygonToDotSpatialMultiPolygon(Polygon esriPolygon)
        {
            var dsPolygons = new List<DotSpatial.Topology.Polygon>();
            for (var i = 0; i < esriPolygon.ShellCount; i++)
            {
                dsPolygons.Add(ConvertEsriPolygonToDotSpatialPolygon(esriPolygon, i));
            }

            return new MultiPolygon(dsPolygons.ToArray());
        }

        /// <summary>
        /// Point exporter: same pattern as the polygon exporter, but it keeps the bool from
        /// AddFeatureAndAttributesToShapeFile. If any feature carries a geometry tag other than
        /// "Label Position", it then writes the coverage file, checking ExportCoverageList here as
        /// well as inside the coverage export. The point file is saved before the coverage file and
        /// zipped after it.
        /// </summary>
        public void ExportPointShapeFile(SpatialFeatureType partType, IProjectStorage projectStorage, string folderPath)
        {
            // Check for bad args 
            if (CheckForInvalidArgs(partType, projectStorage, folderPath))
                return;

            if (partType.GeometryType != GeometryType.Point)
            {
                ReportError(
                    new BackgroundIoErrorArgs(
                        $"Part type of geometry {partType.GeometryType} cannot be exported as a point.  Part Type: {partType.Name}",
                        ErrorType.Unknown));
                return;
            }

            // Add features
            IList<SpatialFeature> esriFeatureList = projectStorage.GetFeatureListByType(partType.LayerKey);

            var filepath = Path.Combine(_folderPath, GetFilenameFromPartTypeName(partType.Name) + ".shp");
            var shapeFile = new PointShapefile { Filename = filepath };
            // Set when any feature reports a geometry data tag; nothing is added to a coverage
            // shapefile at this stage, because none is passed in.
            bool attachedGeometryWasFound = false;
            if (esriFeatureList != null)
            {
                foreach (var esriFeature in esriFeatureList)
                {
                    if (esriFeature.Geometry is Point)
                    {
                        var esriPoint = (Point)esriFeature.Geometry;
                        var exportGeometry = ConvertEsriPointToDotSpatialPoint(esriPoint);
                        if (AddFeatureAndAttributesToShapeFile(projectStorage, esriFeature, shapeFile, exportGeometry))
                        {
                            attachedGeometryWasFound = true;
                        }
                    }
                    else
                    {
                        ReportError(
                            new BackgroundIoErrorArgs(
                                $"Geometry provided is not of type Point. part type: {partType.Name} part Id: {esriFeature.Key.Id}",
                                ErrorType.Unknown));
                    }
                }
            }

            if (CancelPending) return;

            shapeFile.UpdateExtent();

            shapeFile.Projection = _projectionInfo;        

            shapeFile.SaveAs(filepath, true);

            if (attachedGeometryWasFound)
            {
                ReportStatus($"Exporting {partType.Name} attached geometry");
                if (ExportCoverageList == null || ExportCoverageList.Contains(partType.Name))
                {
                    // Coverage goes to the folderPath argument, whereas the point file above went
                    // to _folderPath.
                    ExportAttachedGeometryForPartType(projectStorage, partType, folderPath);
                }
            }
            ZipShapeFiles(filepath);

        }

        /// <summary>
        /// Packs every file whose base name matches the shapefile into "&lt;base&gt;.zip" in the
        /// same folder. The loose files stay next to the zip.
        /// </summary>
        private static void ZipShapeFiles(string filepath)
        {
            string directoryPath = Path.GetDirectoryName(filepath);

            string filenameNoExtension = Path.GetFileNameWithoutExtension(filepath);

            if (filenameNoExtension != null && directoryPath != null)
            {
                // The pattern gathers every sidecar of the shapefile (.shp, .shx, .dbf, .prj)
                // sharing the base name; a zip left by an earlier run with that name is removed
                // first so it is not gathered.
                File.Delete(Path.Combine(directoryPath, filenameNoExtension + ".zip"));
                // The pattern "<base>.*" picks up any other file with that base name and some
                // extension.
                string[] files = Directory.GetFiles(directoryPath, filenameNoExtension + ".*");

                using (ZipFile zip = new ZipFile())
                {
                    foreach (string t in files)
                    {
                        // GetFiles already returns full paths, and Path.Combine returns its second
                        // argument when that argument is rooted, so filepath becomes the file's
                        // full path.
                        filepath = Path.Combine(directoryPath, t);
                        // An empty directory-in-archive puts every entry at the zip root.
                        zip.AddFile(filepath, string.Empty);
                    }

                    zip.Save(Path.Combine(directoryPath, filenameNoExtension + ".zip"));
                }
            }
        }

        // Returns true if attached geometry was exported
        private bool AddFeatureAndAttributesToShapeFile(IProjectStorage projectStorage, SpatialFeature part, Shapefile shapefile, IBasicGeometry exportGeometry, Shapefile attachedGeometryShapeFile = null)
        {
            // Attribute values keyed by column name; "OID" and "Label" go in first, so a data tag
            // with either name is stored as "OID_" or "Label_".
            var values = new Dictionary<string, object>();
            // Set for any geometry tag other than "Label Position", whether or not
            // attachedGeometryShapeFile was given or the geometry could be written.
            var coveragesReported = false;

            // A null part, as used for coverage geometry, adds the geometry alone with no
            // attribute values.
            if (part != null)
            {
                var featureLabel = projectStorage.GetFeatureLabel(part.Key);

                values.Add("OID", part.Key.Id);
                // A feature without a label gets an empty string, so the Label column is still
                // filled.
                values.Add("Label", featureLabel != null ? featureLabel.Text : string.Empty);
                foreach (var dataTag in part.GetDataTags(projectStorage))
                {
                    string attributeName = dataTag.Name;

                    switch (dataTag.DataType)
                    {
                        case AttributeDataType.Character:
                        case AttributeDataType.Integer:
                        case AttributeDataType.Double:
                        case AttributeDataType.DateTime:
                            var value = dataTag.GetValue();
                            // Null values are left out, so a column appears only once some feature
                            // has a non-null value for it.
                            if (value != null)
                            {
                                // Duplicate names get underscores appended until free: two tags
                                // named "Depth" become "Depth" and "Depth_", and a third becomes
                                // "Depth__".
                                while (values.ContainsKey(attributeName))
                                {
                                    attributeName += "_";
                                    ReportStatus(string.Format("Renaming {0} to {1} to avoid naming collision",
                                        dataTag.Name, attributeName));
                                }
                                values.Add(attributeName, value);
                            }
                            break;

                        case AttributeDataType.GeometryGdb:
                            var geometry = dataTag.GetValue() as Geometry;
                            // The "Label Position" tag is neither exported nor counted as
                            // coverage.
                            if (dataTag.Name != "Label Position")
                            {
                                coveragesReported = true;
                                // Only callers that pass attachedGeometryShapeFile get geometry
                                // written here; the exporters in this class pass none.
                                if (geometry != null && attachedGeometryShapeFile != null)
                                {
                                    switch (geometry.GeometryType)
                                    {
                                        case GeometryType.Point:
                                            ReportError(new BackgroundIoErrorArgs("Attached geometry of type Point is not currently supported", ErrorType.Unknown));
                                            break;
                                        case GeometryType.Polyline:
                                            ReportError(new BackgroundIoErrorArgs("Attached geometry of type PolyLine is not currently supported", ErrorType.Unknown));
                                            break;
                                        case GeometryType.Polygon:
                                            var esriPolygon = geometry as Polygon;
                                            if (esriPolygon != null)
                                            {
                                                if (esriPolygon.ShellCount > 1)
                                                {
                                                    AddFeatureAndAttributesToShapeFile(projectStorage, null, attachedGeometryShapeFile,
                                                        ConvertEsriPolygonToDotSpatialMultiPolygon(esriPolygon));
                                                }
                                                else
                                                {
                                                    AddFeatureAndAttributesToShapeFile(projectStorage, null, attachedGeometryShapeFile,
                                                        ConvertEsriPolygonToDotSpatialPolygon(esriPolygon, 0));
                                                }
                                            }
                                            else
                                            {
                                                ReportError(new BackgroundIoErrorArgs("The attached geometry was not an esri polygon as expected.  Part id: " + part.Key.Id, ErrorType.Unknown));
                                            }
                                            break;
                                        case GeometryType.Multipoint:
                                            ReportError(new BackgroundIoErrorArgs("Attached geometry of type MultiPoint is not currently supported", ErrorType.Unknown));
                                            break;
                                    }
                                }
                            }

                            break;
                    }
                }
            }

            // Columns are added lazily, typed from the runtime type of the first non-null value
            // seen; rows added before a column existed hold null in it.
            var feature = shapefile.AddFeature(exportGeometry);

            // BeginEdit and EndEdit bracket all the column writes for this row as one edit.
            feature.DataRow.BeginEdit();
            foreach (var kvp in values)
            {
                if (!feature.DataRow.Table.Columns.Contains(kvp.Key))
                {
                    feature.DataRow.Table.Columns.Add(new DataColumn(kvp.Key, kvp.Value.GetType()));
                }
                feature.DataRow[kvp.Key] = kvp.Value;
            }
            feature.DataRow.EndEdit();

            return coveragesReported;
        }
        
        /// <summary>
        /// Only X and Y are copied, so any Z or M value is dropped.
        /// </summary>
        private DotSpatial.Topology.Point ConvertEsriPointToDotSpatialPoint(Point esriPoint)
        {
            var point = new DotSpatial.Topology.Point(esriPoint.Coordinate.X, esriPoint.Coordinate.Y);
            return point;
        }

        /// <summary>
        /// Polyline exporter: a polyline with several parts becomes a MultiLineString, otherwise
        /// part 0 becomes a single LineString. Unlike the point and multipoint exporters, no
        /// coverage file is written for polyline layers.
        /// </summary>
        public void ExportPolyLineShapeFile(SpatialFeatureType partType, IProjectStorage projectStorage, string folderPath)
        {
            // Check for bad args
            if (CheckForInvalidArgs(partType, projectStorage, folderPath))
                return;

            if (partType.GeometryType != GeometryType.Polyline)
            {
                ReportError(
                    new BackgroundIoErrorArgs(
                        $"Part type of geometry {partType.GeometryType} cannot be exported as a polyline.  Part Type: {partType.Name}",
                        ErrorType.Unknown));
                return;
            }

            // Add features
            IList<SpatialFeature> esriFeatureList = projectStorage.GetFeatureListByType(partType.LayerKey);
            var filepath = Path.Combine(_folderPath, GetFilenameFromPartTypeName(partType.Name) + ".shp");
            var shapeFile = new LineShapefile { Filename = filepath };
            if (esriFeatureList != null)
            {
                foreach (var esriFeature in esriFeatureList)
                {
                    if (esriFeature.Geometry is Polyline)
                    {
                        var esriPolyline = (Polyline)esriFeature.Geometry;
                        IBasicGeometry exportGeometry;
                        if (esriPolyline.PartCount > 1)
                        {
                            exportGeometry = ConvertEsriLineToDotSpatialMultiLine(esriPolyline);
                        }
                        else
                        {
                            exportGeometry = ConvertEsriLineToDotSpatialLine(esriPolyline, 0);

                        }

                        AddFeatureAndAttributesToShapeFile(projectStorage, esriFeature, shapeFile, exportGeometry);
                    }
                    else
                    {
                        ReportError(
                            new BackgroundIoErrorArgs(
                                $"Geometry provided is not of type Point. part type: {partType.Name} part Id: {esriFeature.Key.Id}",
                                ErrorType.Unknown));
                    }
                }
            }

            if (CancelPending) return;

            shapeFile.UpdateExtent();

            shapeFile.Projection = _projectionInfo;       

            shapeFile.SaveAs(filepath, true);
            ZipShapeFiles(filepath);

        }
        
        /// <summary>
        /// One LineString per part, in part order.
        /// </summary>
        private MultiLineString ConvertEsriLineToDotSpatialMultiLine(Polyline esriLine)
        {
            var dsLines = new List<LineString>();
            for (var i = 0; i < esriLine.PartCount; i++)
            {
                dsLines.Add(ConvertEsriLineToDotSpatialLine(esriLine, i));
            }

            return new MultiLineString(dsLines);
        }

        /// <summary>
        /// Copies the X and Y of one part's coordinates into a DotSpatial LineString.
        /// </summary>
        private LineString ConvertEsriLineToDotSpatialLine(Polyline esriLine, int partIndex)
        {
            var esriCoordinates = esriLine.GetPart(partIndex);
            var dsCoordinates =
                esriCoordinates.Select(coord => new Coordinate(coord.X, coord.Y)).ToList();
            return new LineString(dsCoordinates);
        }

        /// <summary>
        /// Multipoint exporter: saves and zips the multipoint file, then always calls the coverage
        /// export, which applies ExportCoverageList itself, rather than first checking for geometry
        /// tags as the point exporter does.
        /// </summary>
        public void ExportMultiPointShapeFile(SpatialFeatureType partType, IProjectStorage projectStorage, string folderPath)
        {
            // Check for bad args 
            if (CheckForInvalidArgs(partType, projectStorage, folderPath))
                return;

            if (partType.GeometryType != GeometryType.Multipoint)
            {
                ReportError(
                    new BackgroundIoErrorArgs(
                        $"Part type of geometry {partType.GeometryType} cannot be exported as a multipoint.  Part Type: {partType.Name}",
                        ErrorType.Unknown));
                return;
            }

            // Add features
            IList<SpatialFeature> esriFeatureList = projectStorage.GetFeatureListByType(partType.LayerKey);
            var outputFilepath = Path.Combine(_folderPath, GetFilenameFromPartTypeName(partType.Name) + ".shp");
            var shapeFile = new MultiPointShapefile { Filename = outputFilepath };
            if (esriFeatureList != null)
            {
                foreach (var esriFeature in esriFeatureList)
                {
                    if (esriFeature.Geometry is Multipoint)
                    {
                        var esriMultipoint = (Multipoint)esriFeature.Geometry;
                        var exportGeometry = ConvertEsriMultiPointToDotSpatialMultiPoint(esriMultipoint);
                        AddFeatureAndAttributesToShapeFile(projectStorage, esriFeature, shapeFile, exportGeometry);
                    }
                    else
                    {
                        ReportError(
                            new BackgroundIoErrorArgs(
                                $"Geometry provided is not of type Point. part type: {partType.Name} part Id: {esriFeature.Key.Id}",
                                ErrorType.Unknown));
                    }
                }
            }

            if (CancelPending) return;
            
            shapeFile.UpdateExtent();

            shapeFile.Projection = _projectionInfo;        

            shapeFile.SaveAs(outputFilepath, true);
            ZipShapeFiles(outputFilepath);

            ExportAttachedGeometryForPartType(projectStorage, partType, folderPath);
        }

        /// <summary>
        /// All coordinates of the ESRI multipoint become one DotSpatial MultiPoint, keeping only X
        /// and Y.
        /// </summary>
        private MultiPoint ConvertEsriMultiPointToDotSpatialMultiPoint(Multipoint esriMultiPoint)
        {
            var dsCoordinates =
                esriMultiPoint.Coordinates.Select(coord => new Coordinate(coord.X, coord.Y)).ToList();
            return new MultiPoint(dsCoordinates);
        }

        /// <summary>
        /// Returns true when the caller should stop. The checks run in order: blank folder, null
        /// layer, null storage, then a pending cancellation of a running job. Every failure except
        /// cancellation is also reported through ReportError.
        /// </summary>
        private bool CheckForInvalidArgs(SpatialFeatureType partType, IProjectStorage projectStorage, string folderPath)
        {
            if (string.IsNullOrWhiteSpace(folderPath))
            {
                ReportError(new BackgroundIoErrorArgs("Invalid filepath", ErrorType.InvalidFilepath));
                return true;
            }

            if (partType == null)
            {
                ReportError(new BackgroundIoErrorArgs("Part type was null", Environment.StackTrace, ErrorType.ArgumentNull));
                return true;
            }

            if (projectStorage == null)
            {
                string stackTrace = Environment.StackTrace;
                ReportError(new BackgroundIoErrorArgs("Project storage was null", stackTrace, ErrorType.ArgumentNull));
                return true;
            }

            if (IsBusy && CancelPending)
            {
                // Cancelling forces a non-zero total so the later progress division in
                // ReportPartTypeExportComplete never divides by zero.
                _totalPartTypes = _totalPartTypes == 0 ? 1 : _totalPartTypes;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Progress is the finished share of all layers, truncated: with 3 of 8 done, 3.0 / 8 * 100
        /// = 37.5, reported as 37.
        /// </summary>
        private void ReportPartTypeExportComplete()
        {
            // Interlocked.Increment returns the new count, so each finishing worker gets its own
            // count even when workers finish together.
            var partTypesExported = Interlocked.Increment(ref _partTypesExported);
            ReportProgress((int)(((partTypesExported + 0.0) / _totalPartTypes) * 100));
        }
      
        /// <summary>
        /// Background entry point; runs the whole export synchronously on the worker that the base
        /// class provides.
        /// </summary>
        protected override void DoInBackground(BackgroundIoArgs e)
        {
            ExportProject(DirectoryName, Overwrite);
        }
    }
}
