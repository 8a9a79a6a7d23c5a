/*
 * Exports the features of a project into one CSV file as a background job. The header is built
 * first from the layers and their attributes, then one row per feature is filled in, and finally
 * the payload is written with CsvExporter. Progress runs from 0 to 25 while the header is built,
 * then by layer while rows are filled, and from 75 to 100 during writing. ExportPartTypeList, when
 * set, limits both the header and the rows to the layers it names.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Common.Csv;

namespace SELVEREN.Aspect.Projects.Csv
{
    public class ProjectCsvExporter : ProjectExporter
    {
        private readonly Guid _projectId;
        private readonly IProjectStorage _projectStorage;
        /// <summary>
        /// Source spatial reference for point coordinates, which are converted to WGS84 for the
        /// latitude and longitude columns.
        /// </summary>
        private readonly SpatialReference _spatialReference;

        public ProjectCsvExporter(IProjectStorage projectStorage)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }

            _projectStorage = projectStorage;
            // The project id is read once here and written into the first column of every row.
            _projectId = _projectStorage.GetProjectInfo().Id;
            _spatialReference = SpatialReference.Create(102100);
        }

        /// <summary>
        /// A directory or file already at the target path is deleted when Overwrite is set;
        /// otherwise a fatal error is reported and nothing is written. The whole payload is built
        /// in memory before the file is opened.
        /// </summary>
        protected override void DoInBackground(BackgroundIoArgs e)
        {
            var fullFilePath = Path.Combine(DirectoryName, Filename);
            if (Directory.Exists(fullFilePath))
            {
                if (Overwrite)
                {
                    Directory.Delete(fullFilePath, true);
                }
                else
                {
                    ReportError(new BackgroundIoErrorArgs("The directory already exists and will not be overwritten", BackgroundIoErrorArgs.ErrorLevel.Fatal));
                    return;
                }
            }
            else if (File.Exists(fullFilePath))
            {
                if (Overwrite)
                {
                    File.Delete(fullFilePath);
                }
                else
                {
                    ReportError(new BackgroundIoErrorArgs("The file already exists and will not be overwritten", BackgroundIoErrorArgs.ErrorLevel.Fatal));
                    return;
                }
            }
            var payload = GetCsvPayload();

            using (var file = new FileStream(fullFilePath, FileMode.Create))
            {
                ReportProgress(75);
                ReportStatus("Exporting data.");

                using (var fileStream = new StreamWriter(file))
                {
                    var exporter = new CsvExporter(fileStream);
                    // The handler is removed after the export so that this exporter instance can
                    // be thrown away without keeping a reference.
                    exporter.ProgressChanged += OnExportProgressChanged;
                    exporter.ExportCsvPayload(payload);
                    exporter.ProgressChanged -= OnExportProgressChanged;
                }
            }
            // Errors reported during the job change only the final status text.
            ReportStatus(Errors.Count > 0 ? "Export completed with errors" : "Export complete.");
        }

        /// <summary>
        /// Maps the writer's 0 to 100 onto 75 to 100; for example 50 percent gives (int)12.5 = 12,
        /// so 87 is reported.
        /// </summary>
        private void OnExportProgressChanged(object sender, SELVEREN.Common.ProgressEventArgs e)
        {
            ReportProgress((int)(e.ProgressPercent / 4.0) + 75);
        }

        /// <summary>
        /// Builds the header and then adds one row per feature of each exported layer. A storage
        /// call that returns null for the layer list gives a payload with only the header, and a
        /// null layer, feature list or feature is skipped.
        /// </summary>
        public CsvPayload GetCsvPayload()
        {
            ReportStatus("Extracting header information");
            var header = GetCsvHeader();
            ReportProgress(25);
            var payload = new CsvPayload(header);
            var layers = _projectStorage.GetFeatureLayerList();
            if (layers == null)
                return payload;
            ReportStatus("Gathering project data");
            int layerCount = 1;
            var totalLayerCount = layers.Count;

            foreach (var layer in layers)
            {
                // With 4 layers the first reports 1/4 * 75 + 25 = 43; layerCount only grows for
                // layers that pass the filter below.
                ReportProgress((int)((layerCount) / (double)totalLayerCount * 100.0 * 0.75 + 25.0));
                if (layer == null)
                    continue;
                if (ExportPartTypeList != null && !ExportPartTypeList.Contains(layer.Name))
                {
                    continue;
                }
                layerCount++;

                var featureList = _projectStorage.GetFeatureListByType(layer.LayerKey);
                

                if (featureList == null)
                    continue;

                foreach (var feature in featureList)
                {
                    if (feature == null)
                        continue;

                    // Rows start as empty strings with one cell per header column, so cells with
                    // no value stay empty.
                    var row = Enumerable.Repeat(string.Empty, header.Count).ToList();
                    // The fixed indexes 0 to 7 must match the order of the fixed headers in
                    // GetCsvHeader.
                    row[0] = _projectId.ToString();
                    row[1] = layer.Name;
                    row[2] = feature.Key.Id.ToString(CultureInfo.InvariantCulture);
                    row[3] = feature.Key.ClientId.ToString();

                    row[7] = feature.FeatureType.CatalogId.ToString();

                    // A feature without a label gets a new label stored for it, so exporting can
                    // add records to the project.
                    var labelObj = _projectStorage.GetFeatureLabel(feature.Key);
                    if (labelObj == null)
                    {
                        labelObj = new FeatureLabel {FeatureKey = feature.Key};
                        _projectStorage.Add(feature, labelObj);
                    }
                    row[4] = labelObj.Text;
                    // Only point geometries get coordinates: Y goes to latitude and X to
                    // longitude, written with the invariant culture.
                    if (feature.Geometry != null && feature.Geometry.GeometryType == GeometryType.Point)
                    {
                        var coordinate = _spatialReference.ToWgs84(((Point)feature.Geometry).Coordinate);

                        row[5] = coordinate.Y.ToString(CultureInfo.InvariantCulture);
                        row[6] = coordinate.X.ToString(CultureInfo.InvariantCulture);
                    }

                    // Columns from index 8 on are attribute names, looked up by name on each
                    // feature; a feature without that attribute keeps an empty cell.
                    for (var i = 8; i < header.Count; ++i)
                    {
                        var attribute = _projectStorage.GetAttributeByName(feature.Key, header[i]);
                        if (attribute != null)
                        {
                            row[i] = GetStringForDataTagValue(attribute);
                        }
                        else
                        {
                            row[i] = string.Empty;
                        }
                    }
                    payload.AddData(row);
                }
            }

            return payload;
        }

        /// <summary>
        /// Returns the eight fixed columns followed by the attribute names found on any exported
        /// feature, without duplicates and sorted ordinally. For example, features with Depth and
        /// Notes, and with Depth and Color, add Color, Depth, Notes.
        /// </summary>
        private IList<string> GetCsvHeader()
        {
            var lstHeaders = new List<string> { "ProjectId", "PartType", "PartId", "PartClientId", "Label", "Latitude", "Longitude", "CatalogId" };

            var lstNonStaticHeaders = new List<string>();

            var layers = _projectStorage.GetFeatureLayerList();
            if (layers == null)
                return lstHeaders;

            var layerCount = 1.0;
            foreach (var layer in layers)
            {
                // Reports up to 25 percent; with 2 layers it reports 12 and then 25.
                ReportProgress((int)(layerCount / layers.Count * 100.0 / 4.0));
                layerCount++;

                if (layer == null)
                    continue;

                if (ExportPartTypeList != null && !ExportPartTypeList.Contains(layer.Name))
                {
                    continue;
                }
                var featureList = _projectStorage.GetFeatureListByType(layer.LayerKey);

                if (featureList == null)
                    continue;

                foreach (var spatialFeature in featureList)
                {
                    if (spatialFeature == null)
                        continue;

                    var attributes = _projectStorage.GetAttributeListForFeature(spatialFeature.Key);

                    if (attributes == null) 
                        continue;

                    // Only DateTime, Double, Int and String attributes with a non-empty name
                    // become columns; other data types are left out of the export.
                    var tags = attributes.Where(dataTag => (
                            dataTag.DataType == AttributeDataType.DateTime
                            || dataTag.DataType == AttributeDataType.Double
                            || dataTag.DataType == AttributeDataType.Int
                            || dataTag.DataType == AttributeDataType.String
                            ) && !string.IsNullOrEmpty(dataTag.Name))
                        .Select(dataTag => dataTag.Name).ToList();

                    lstNonStaticHeaders.AddRange(tags);
                    // Duplicates are removed after each feature, so a name shared by many features
                    // appears once.
                    lstNonStaticHeaders = lstNonStaticHeaders.Distinct().ToList();
                }
            }
            // Ordinal sorting keeps column order independent of culture; uppercase letters sort
            // before lowercase.
            lstNonStaticHeaders.Sort(string.CompareOrdinal);
            lstHeaders.AddRange(lstNonStaticHeaders);
            return lstHeaders;
        }

        /// <summary>
        /// Formats a value by its declared data type. A null value, or an object whose class does
        /// not match its data type, gives an empty string.
        /// </summary>
        private static string GetStringForDataTagValue(FeatureAttribute attribute)
        {
            switch (attribute.DataType)
            {
                case AttributeDataType.String:
                    var stringAttribute = attribute as StringAttribute;
                    if (stringAttribute != null)
                    {
                        var stringValue = stringAttribute.Value;
                        if (!string.IsNullOrEmpty(stringValue))
                        {
                            return stringValue;
                        }
                        return string.Empty;
                    }
                    break;
                case AttributeDataType.Int:
                    var intAttribute = attribute as IntegerAttribute;
                    if (intAttribute != null)
                    {
                        // Numbers and dates use the current UI culture, unlike ids and
                        // coordinates, which use the invariant culture.
                        return intAttribute.Value == null ? string.Empty : intAttribute.Value.Value.ToString(CultureInfo.CurrentUICulture);
                    }
                    break;
                case AttributeDataType.Double:
                    var doubleAttribute = attribute as DoubleAttribute;
                    if (doubleAttribute != null)
                    {
                        return doubleAttribute.Value == null ? string.Empty : doubleAttribute.Value.Value.ToString(CultureInfo.CurrentUICulture); 
                    }
                    break;
                case AttributeDataType.DateTime:
                    var dateTimeAttribute = attribute as DateTimeAttribute;
                    if (dateTimeAttribute != null)
                    {
                        if (dateTimeAttribute.Value != null)
                            return dateTimeAttribute.Value.Value.ToString(CultureInfo.CurrentUICulture.DateTimeFormat);
                    }
                    break;
            }
            return string.Empty;
        }

    }
}
