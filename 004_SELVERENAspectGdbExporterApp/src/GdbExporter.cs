/*
 * Exports a project's spatial feature layers into a file geodatabase, with one table per layer and
 * a separate coverage table for layers whose parts carry attached geometries. ExportProject
 * resolves the target path and clears or refuses any existing data according to the overwrite
 * flag. Inside a GeodatabaseStrategy it then calls AddPartTypeToGeoDatabase for each feature
 * layer. That method builds a schema from default columns plus one column per distinct data tag,
 * serializes it to XML with text fixups, and writes one row per part. The _existingFeatures list
 * is shared across those calls within one export to keep table names unique. DoInBackground is the
 * entry point for background runs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using Esri.FileGDB;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.ArcGIS.Geodatabase;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.GdbExporterApp.GdbStrategy;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Projects.Csv;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using GeometryType = ESRI.ArcGIS.Mobile.Geometries.GeometryType;
using Multipoint = ESRI.ArcGIS.Mobile.Geometries.Multipoint;
using Polygon = ESRI.ArcGIS.Mobile.Geometries.Polygon;
using Polyline = ESRI.ArcGIS.Mobile.Geometries.Polyline;
using Path = System.IO.Path;


namespace SELVEREN.Aspect.GdbExporterApp
{
    public class GdbExporter : ProjectExporter
    {
        /// <summary>
        /// File name only; GetVisiblePartTypesPath combines it with the temp directory to form the
        /// full path.
        /// </summary>
        protected const string VISIBLE_PART_TYPES_FILE = "vbptl.xml";
        /// <summary>
        /// File name only; GetVisibleCoveragespath combines it with the temp directory.
        /// </summary>
        protected const string VISIBLE_COVERAGES_FILE = "viscov.xml";

        /// <summary>
        /// Column name used both when the schema is built in GetDefaultNewFieldList and when rows
        /// are written, so the two uses must stay identical or SetDouble targets a column that does
        /// not exist.
        /// </summary>
        private const string SHAPE_LENGTH_FIELD_NAME = "SHAPE_Length";
        /// <summary>
        /// Shared between the polygon schema columns and the SetDouble calls for main and coverage
        /// rows; the value written is the polygon area in square feet.
        /// </summary>
        private const string SHAPE_AREA_FIELD = "SHAPE_AREA";
        /// <summary>
        /// Shared between the polygon schema columns and the row writes; holds the perimeter in
        /// feet.
        /// </summary>
        private const string SHAPE_PERIMETER_FIELD = "SHAPE_Perimeter";
        /// <summary>
        /// Used by the shape field definition, the shape index and the feature class
        /// ShapeFieldName, which must all name the same column.
        /// </summary>
        private const string SHAPE_FIELD_NAME = "Shape";
        /// <summary>
        /// Used for the OID field, the OID index and OIDFieldName on both the layer feature class
        /// and the coverage table.
        /// </summary>
        private const string OBJECT_ID_FIELD_NAME = "OBJECTID";

        /// <summary>
        /// Names of the tables already claimed during the current export; AddPartTypeToGeoDatabase
        /// appends suffixes to avoid reusing one. ExportProject clears it before each run so names
        /// from a previous export don't leak in.
        /// </summary>
        readonly List<string> _existingFeatures = new List<string>();
        /// <summary>
        /// Source of layers, features, labels and project info for every export this instance
        /// performs.
        /// </summary>
        private readonly IProjectStorage _projectStorage;

        public GdbExporter(IProjectStorage projectStorage)
        {
            // The storage is kept for the object's lifetime; ExportAttachedGeometry reads labels
            // through this field rather than through a parameter.
            _projectStorage = projectStorage;
        }

        /// <summary>
        /// Path of the part type selection file for visibility
        /// </summary>
        public static string GetVisiblePartTypesPath()
        {
            // Built from the temp directory on each call, so it follows the process's current temp
            // path.
            return Path.Combine(Path.GetTempPath(), VISIBLE_PART_TYPES_FILE);
        }

        /// <summary>
        /// Path of the part type selection file for visible coverage
        /// </summary>
        public static string GetVisibleCoveragespath()
        {
            // Same construction as the part types path, using the coverage file name.
            return Path.Combine(Path.GetTempPath(), VISIBLE_COVERAGES_FILE);
        }

        /// <summary>
        /// Runs the whole export synchronously. An existing target is deleted only when overwrite
        /// is true; otherwise the method reports AlreadyExistsError and returns without touching
        /// anything. Layer failures are caught one at a time, so one bad layer does not stop the
        /// rest, and they only change the final status text.
        /// </summary>
        public void ExportProject(string directoryPath, bool overwrite)
        {            
            // Copied to a local so the lambda passed to the geodatabase strategy captures this
            // reference.
            IProjectStorage projectStorage = _projectStorage;

            // A null, empty or whitespace-only name falls back to the project's name, and that
            // name is stored back into Filename, so it persists on the exporter for later runs.
            if (string.IsNullOrWhiteSpace(Filename))
            {
                Filename = projectStorage.GetProjectInfo().Name;
            }
             
            // The target is a path under directoryPath that may already exist as a directory or as
            // a plain file; each case is handled separately below.
            string fullPath = Path.Combine(directoryPath, Filename);
            bool error = false;
            // When the path is neither a directory nor a file, both branches are skipped and
            // creation starts directly.
            if (!Directory.Exists(fullPath))
            {
                // A plain file at the target path can only be removed with File.Delete; the
                // geodatabase fallback applies only to directories.
                if (File.Exists(fullPath))
                {
                    if (overwrite)
                    {
                        ReportStatus("Deleting existing file");
                        File.Delete(fullPath);
                    }
                    else
                    {
                        // Refusing early means nothing on disk is modified when overwrite is
                        // false.
                        ReportError(new BackgroundIoErrorArgs("Export failed: file already exists", ErrorCodes.AlreadyExistsError));
                        return;
                    }
                }
            }
            else
            {
                // An existing geodatabase is a directory, so the recursive directory delete is
                // tried first.
                if (overwrite)
                {
                    ReportStatus("Deleting existing data");
                    try
                    {
                        // Recursive, so all contents of the directory are removed along with it.
                        Directory.Delete(fullPath, true);
                    }
                    catch (Exception)
                    {
                        // The geodatabase library's own delete is the fallback when the plain
                        // directory delete throws.
                        try
                        {
                            Geodatabase.Delete(fullPath);
                        }
                        catch(Exception e)
                        {
                            // The second failure aborts the export; the first exception is
                            // discarded and only this one is reported.
                            ReportError(new BackgroundIoErrorArgs("DELETE FAILED: " + e.Message, e, ErrorCodes.AlreadyExistsError));
                            return;
                        }
                    }
                }
                else
                {
                    // Same refusal as for an existing file when overwrite is false.
                    ReportError(new BackgroundIoErrorArgs("Export failed: file already exists", ErrorCodes.AlreadyExistsError));
                    return;
                }
            }

            // Past this point the target path is free, or the earlier deletes succeeded.
            ReportStatus("Creating Geo Database: " + fullPath);

            // Must run before any layer is added, because AddPartTypeToGeoDatabase compares new
            // table names against this list.
            _existingFeatures.Clear();
            // The strategy is given the target path, and its Apply hands the geodatabase instance
            // to the callback below.
            var geodatabaseStrategy = new GeodatabaseStrategy(fullPath);
            geodatabaseStrategy.Apply(geodatabase =>
            {
                // Used both for iteration and for its Count in the progress fraction.
                var types = projectStorage.GetFeatureLayerList();
                // Counts layers processed so far, whether they succeeded or not, and feeds the
                // progress percentage.
                int index = 0;
                foreach (SpatialFeatureType featureLayer in types)
                {
                    // Incremented before the try so a failed layer still advances progress.
                    index++;
                    try
                    {
                        // The catch below turns a failure into a per-layer error report and sets
                        // the flag, and the loop continues with the next layer.
                        AddPartTypeToGeoDatabase(projectStorage, featureLayer, geodatabase);
                    }
                    catch (Exception e)
                    {
                        // The exception is logged with its details and also reported to the
                        // background listener with the layer's name.
                        ErrorLogger.Error("Error exporting GDB file.", e);
                        ReportError(new BackgroundIoErrorArgs("ERROR exporting " + featureLayer.Name + ": " + e.Message, e, ErrorCodes.UnknownException));
                        // Only affects the final status message; the remaining layers are still
                        // exported.
                        error = true;
                    }
                    // Progress is the integer percentage of layers done. With 3 layers it reports
                    // 33, 66 and 100. With no layers the loop body never runs, so there is no
                    // division by zero.
                    ReportProgress((int)((index / (double)types.Count) * 100));
                }
            });

            // The status reflects whether any layer threw; a layer that was merely skipped for
            // visibility is not an error.
            ReportStatus(!error ? "Export complete" : "There were errors while exporting.");
            // Reported unconditionally so listeners see completion even when the per-layer reports
            // stopped short or there were no layers.
            ReportProgress(100);
        }

        /// <summary>
        /// Builds and writes one layer. A schema pass over every part collects columns, the table
        /// name is made unique, and the type is then either skipped (optionally exporting only its
        /// coverage) or created and filled row by row. Attached geometries of another type are
        /// gathered during the row pass and written to a separate coverage table.
        /// </summary>
        private void AddPartTypeToGeoDatabase(IProjectStorage projectStorage, SpatialFeatureType partType, Geodatabase geoDatabase)
        {
            // project, parttype, and database are required parameters
            if (projectStorage == null || partType == null || geoDatabase == null)
            {
                // A missing argument is reported rather than thrown, so ExportProject's catch and
                // its error flag are not involved.
                ReportError(new BackgroundIoErrorArgs("Could not add part type to database because one of the required parameters was null", ErrorCodes.UnknownException));
                // Nothing is added to _existingFeatures in this case.
                return;
            }

            // Status only; the layer's table is written further down and only if the visibility
            // lists allow it.
            ReportStatus("Exporting " + partType.Name);

            // The normalized name becomes the table name (and may later gain a numeric suffix).
            // The catalog path is built from the lowercased name behind a backslash, while
            // AliasName and ModelName keep the raw layer name. The shape type and spatial
            // reference come from the same helpers used for field geometry definitions, so they
            // agree.
            var name = NormalizeStringForOutput(partType.Name);
            // set up the new Design Explorer Feature Class for the part type
            var partTypeFeatureClass = new DEFeatureClass
            {
                // DataElement properties
                Name = name,
                CatalogPath = "\\" + NormalizeStringForOutput(partType.Name.ToLower()),
                DatasetType = esriDatasetType.esriDTFeatureClass,
                // Dataset properties
                // Table Properties
                OIDFieldName = OBJECT_ID_FIELD_NAME,
                // Feature Class Properties
                ShapeFieldName = SHAPE_FIELD_NAME,
                ShapeType = GetShapeTypeFromGeometryType(partType.GeometryType),
                SpatialReference = GetSpatialReference(),
                // schema Version = unused in ESRI Api/parsing
                // schema License = unused in ESRI Api/parsing
                // DEDataset
                // DETable
                AliasName = partType.Name,
                ModelName = partType.Name,
                HasGlobalID = false,
                HasGlobalIDSpecified = true,
                HasOID = true,
                // DEFeatureDataset
                // DEFeatureSource
                // DEFeatureClass
                HasM = false,
                HasMSpecified = true,
                HasZ = false,
                HasZSpecified = true,
                // DEDataset
                ConfigurationKeyword = string.Empty,
                // DETopologyClass
                // DENetworkDataset
                // DERelationshipClass
                // DETable
                EXTCLSID = string.Empty,
                RasterFieldName = string.Empty,
                // DEFeatureClass
                AreaFieldName = string.Empty,
                LengthFieldName = string.Empty,

                // other
                ExtensionProperties = new PropertySet { PropertyArray = null },
                CLSID = "{52353152-891A-11D0-BEC6-00805F7C4268}",

                // DataElement
                MetadataRetrieved = false,
                MetadataRetrievedSpecified = false,
                Metadata = null,
                ChildrenExpanded = false,
                ChildrenExpandedSpecified = true,
                // DEGeodatabase
                // DEDatasetSpecified
                // DEObjectClass
                // DERelationshipClassSpecified
                // DEReplicaSpecified
                // DETableSpecified
                // DEDataset
                VersionedSpecified = true,
                CanVersionSpecified = true,
                // DEFeatureClassSpecified
                // DETopologySpecified
                // DEDimensionDataset
                HasSpatialIndex = true,
                HasSpatialIndexSpecified = true,
                // DENetworkDatasetSpecified
                // DETable
                RelationshipClassNames = new string[0],
                GlobalIDFieldName = string.Empty,
                // DEFeatureClass
                ControllerMemberships = new ControllerMembership[0]
                // DEFeatureClassSpecified
            };

            // default new field list contains the OID field and the Shape Field
            var fieldList = GetDefaultNewFieldList(partType.GeometryType);
            // Raw tag names that have already produced a column; the first part carrying a given
            // tag decides that column's type. Label and label position tags are never recorded
            // here.
            var alreadyExportedFields = new List<string>();

            // Status only; the table itself is created later through TableCreateStrategy.
            ReportStatus("Creating feature class for " + partType.Name);
            // The part list is enumerated more than once below: for the schema, then either for
            // coverage collection or for row writes.
            var parts = projectStorage.GetFeatureListByType(partType.LayerKey);

            // It is possible to have an attached geometry on the part that is a different
            // type than the this part type (i.e. cable on a route).  In this case, there
            // will be 2 tables
            var attachedGeometryType = GeometryType.Null;

            // Schema pass: every tag on every part is inspected, so the columns are the union of
            // tags across all parts. If tags of geometry type appear, attachedGeometryType ends up
            // holding the type of the last one seen, excluding label position tags.
            foreach (var part in parts)
            {
                // Tags are fetched again in the later passes, so each pass gets its own
                // enumeration from storage.
                foreach (var dataTag in part.GetDataTags(projectStorage))
                {
                    // Built fresh for each new tag name; it only reaches fieldList if
                    // exportAsField is still true after the type switch.
                    Field field;
                    // Starts true; it is cleared for reserved label tags, for attached geometries
                    // and for unsupported data types.
                    var exportAsField = true;
                    // Repeated tag names are ignored, so a second part cannot change a column's
                    // type.
                    if (!alreadyExportedFields.Contains(dataTag.Name))
                    {
                        // Reset for each new tag, because the variable is declared per iteration
                        // but the flag is clarified here.
                        exportAsField = true;

                        // this is to avoid extra fields that should not be exported
                        if (dataTag.Name != ReservedAttributes.LabelPosition && dataTag.Name != ReservedAttributes.Label)
                        {
                            // Recording the name is what prevents later duplicates. Reserved label
                            // names are never recorded, so they are re-examined each time they
                            // appear but never added as columns.
                            alreadyExportedFields.Add(dataTag.Name);
                        }
                        else
                        {
                            // Label text is written through the label column that
                            // GetDefaultNewFieldList always adds, so a tag with that name must not
                            // create a second column.
                            exportAsField = false;
                        }

                        // The name is normalized for the column, while AliasName and ModelName
                        // keep the raw tag name. Length is provisional and is overridden per type
                        // in the switch.
                        field = new Field
                                    {
                                        Name = NormalizeStringForOutput(dataTag.Name),
                                        Length = 0,
                                        Editable = false,
                                        EditableSpecified = true,
                                        Required = false,
                                        AliasName = dataTag.Name,
                                        ModelName = dataTag.Name
                                    };

                        // Chooses the column type and width from the tag's data type. The same
                        // mapping is used when rows are written, so a tag type without a column
                        // here has its values skipped there too.
                        switch (dataTag.DataType)
                        {
                            // String columns get a width of 250; longer values are handled by the
                            // geodatabase on insert.
                            case AttributeDataType.String:
                                field.IsNullable = true;
                                field.Length = 250;
                                field.Type = esriFieldType.esriFieldTypeString;
                                break;
                            // Integer and Double share a length of 9.
                            case AttributeDataType.Integer:
                                field.IsNullable = true;
                                field.Length = 9;
                                field.Type = esriFieldType.esriFieldTypeInteger;
                                break;
                            case AttributeDataType.Double:
                                field.IsNullable = true;
                                field.Length = 9;
                                field.Type = esriFieldType.esriFieldTypeDouble;
                                break;
                            // Dates get no explicit length and keep the 0 set above.
                            case AttributeDataType.Date:
                                field.IsNullable = true;
                                field.Type = esriFieldType.esriFieldTypeDate;
                                break;
                            // A geometry tag is never a column of this table. It marks that parts
                            // carry a second shape, which goes to the coverage table, and its
                            // geometry type is recorded for that table's schema.
                            case AttributeDataType.Geometry:
                                if (dataTag.Name != ReservedAttributes.LabelPosition)
                                {
                                    field.Type = esriFieldType.esriFieldTypeGeometry;
                                    field.IsNullable = true;
                                    // The cast assumes that a tag whose DataType is Geometry is a
                                    // GeometryAttribute; the geometry definition is built but the
                                    // field is discarded because exportAsField is false.
                                    field.GeometryDef = GetGeometryDefFromGeometryType(((GeometryAttribute)dataTag).GeometryType);
                                    exportAsField = false;
                                    attachedGeometryType = ((GeometryAttribute)dataTag).GeometryType;
                                }
                                break;
                            // Decimal, Boolean and any other type get no column, matching the row
                            // pass, which writes nothing for them.
                            default:
                                exportAsField = false;
                                break;
                        }

                        if (exportAsField)
                        {
                            string originalName = null;
                            // Keeps appending underscores until the name is unused. A tag
                            // normalized to "Shape" collides with the shape field and becomes
                            // "Shape_", and a second collision would give "Shape__". Comparison is
                            // exact and case-sensitive.
                            while (fieldList.Any(existingField => existingField.Name == field.Name))
                            {
                                // Only the name from before the first rename is kept, for the
                                // status message.
                                if (originalName == null)
                                {
                                    originalName = field.Name;
                                }
                                // Each loop iteration adds one underscore.
                                field.Name = field.Name = field.Name + "_";
                            }

                            if (originalName != null)
                            {
                                ReportStatus(string.Format("Renaming field {0} to {1} to avoid naming collision", originalName, field.Name));
                            }

                            // The list starts with the default OID, shape, label and measurement
                            // columns, so tags can never displace them.
                            fieldList.Add(field);
                        }
                    }
                }
            }

            // The collected list is frozen into the schema here; later passes do not add columns.
            partTypeFeatureClass.Fields = new Fields { FieldArray = fieldList.ToArray() };

            // default indexes array contains the OID Index and the Shape Index
            partTypeFeatureClass.Indexes = GetDefaultIndexesArray(partType.GeometryType);

            // This is filled with parts that are attached to the part type but aren't of the same type
            // they will need to be exported via separate tables with relation.
            List<GeometryAttribute> attachedGeometries = null;
            // Get the list of parts for a given part type
            var partsWithAdditionalGeometry = new List<SpatialFeature>();

            // The coverage list exists only when the schema pass found a geometry tag. Its null
            // state is what later triggers the "Unexpected attached geometry" report and tells
            // ExportAttachedGeometry whether to create rows.
            if (attachedGeometryType != GeometryType.Null)
            {
                attachedGeometries = new List<GeometryAttribute>();
            }

            // Try to make the name unique (appending _2, etc if a collision happens)
            int uniqueNameCount = 2;
            // Suffixes are appended to the current name, not the base name. "Poles" becomes
            // "Poles_2", and if that is also taken the next loop gives "Poles_2_3".
            while (_existingFeatures.Contains(partTypeFeatureClass.Name))
            {
                partTypeFeatureClass.Name = partTypeFeatureClass.Name + "_" + uniqueNameCount;
                uniqueNameCount++;
            }
            
            // Registered before the visibility check, so a skipped layer still reserves its name
            // and later layers are renamed around it.
            _existingFeatures.Add(partTypeFeatureClass.Name);

            // Serialized after the final name is settled, so the XML carries the suffixed name. It
            // is only used if the layer is not skipped.
            var xmlString = GetXmlStringFromDataElement(partTypeFeatureClass);

            // If this feature class shouldn't be exported (visibility), skip it
            if (ExportPartTypeList != null && !ExportPartTypeList.Contains(partType.Name))
            {
                // A null ExportPartTypeList means every type is exported; a non-null list acts as
                // a whitelist of raw layer names.
                ReportStatus("Skipping export of " + partType.Name);

                // In this case make sure that we need to export the coverage, otherwise there's no point
                if (ExportCoverageList != null && ExportCoverageList.Contains(partType.Name))
                {
                    // Coverages are retrieved from attached geometries, so iterate over the parts to retrieve those
                    // particular attachments.  Only handle this case if we know that this part type has an attached
                    // geometry of a different type.
                    if (attachedGeometryType != GeometryType.Null)
                    {
                        // Coverage-only export: the parts are walked again only to collect
                        // geometry tags, and no main table is written for this layer.
                        foreach (var part in parts)
                        {
                            foreach (var dataTag in part.GetDataTags(projectStorage))
                            {
                                try
                                {
                                    // Null values are ignored; a throw from GetValue or the tag
                                    // itself is caught below, and the remaining tags are still
                                    // processed.
                                    var value = dataTag.GetValue();
                                    if (value != null)
                                    {
                                        switch (dataTag.DataType)
                                        {
                                            case AttributeDataType.Geometry:
                                                {
                                                    var attributeAsAttachedGeom = dataTag as GeometryAttribute;
                                                    if (attributeAsAttachedGeom != null)
                                                    {
                                                        // attachedGeometries is non-null here because
                                                        // attachedGeometryType was non-Null, so the error
                                                        // branch covers only the case where the list was not
                                                        // created.
                                                        if (attachedGeometries != null)
                                                        {
                                                            // Each geometry tag is added together with its part,
                                                            // in part order.
                                                            attachedGeometries.Add(attributeAsAttachedGeom);
                                                            partsWithAdditionalGeometry.Add(part);
                                                        }
                                                        else
                                                        {
                                                            // Reported per tag and the export of the layer
                                                            // continues.
                                                            ReportError(new BackgroundIoErrorArgs("Unexpected attached geometry on part: " + part.Key.Id, ErrorCodes.UnknownException));
                                                        }
                                                    }
                                                }
                                                break;
                                        }
                                    }
                                }
                                catch(Exception e)
                                {
                                    // Logged with the exception; the reported message carries only
                                    // tag and layer names.
                                    ErrorLogger.Error("Export GDB failure.  Error exporting data tag " + dataTag.Name, e);
                                    ReportError(new BackgroundIoErrorArgs("Failed to export: " + dataTag.Name + " on part type: " + partType.Name, ErrorCodes.UnknownException));
                                }
                            }
                        }

                        // A layer with a geometry tag whose values were all null produces no
                        // coverage table in this path.
                        if (attachedGeometries != null && attachedGeometries.Count > 0)
                        {
                            ReportStatus("Exporting attached geometry for " + partType.Name);
                            // Writes only the coverage table for this layer, using the geometry
                            // type recorded during the schema pass.
                            ExportAttachedGeometry(partType, attachedGeometryType, geoDatabase, attachedGeometries);
                        }
                    }
                }

                // Ends the layer without creating its main table, whether or not coverage was
                // exported.
                return;
            }

            // Only reached when the layer passed the visibility check or no whitelist is set.
            ReportStatus("Creating table for " + partType.Name);
            // The table is created from the serialized schema under the unique name chosen above.
            var strategy = new TableCreateStrategy(geoDatabase, partTypeFeatureClass.Name, xmlString, true);
            // The row pass runs inside the strategy callback and ends by writing the coverage
            // table, so coverage is created only after the main table was filled.
            strategy.Apply(table =>
            {
                ReportStatus("Exporting objects in " + partType.Name);

                // Populate the table
                foreach (var part in parts)
                {
                    // Create the row
                    var row = table.CreateRowObject();
                    // The finally disposes every row that was created. Only tag-level failures are
                    // caught inside; a failure in shape conversion or the measurement writes
                    // leaves this loop without inserting the row.
                    try
                    {

                        // Set Geometry
                        ShapeBuffer shapeBuffer = null;
                        // Dispatches on the part's own geometry. Any type other than the four
                        // handled leaves shapeBuffer null, and the row is inserted without a
                        // shape.
                        switch (part.Geometry.GeometryType)
                        {
                            case GeometryType.Point:
                                shapeBuffer = ConvertPointToPointShapeBuffer((ESRI.ArcGIS.Mobile.Geometries.Point)part.Geometry);
                                break;
                            case GeometryType.Multipoint:
                                shapeBuffer = ConvertMultiPointToMultiPointShapeBuffer((Multipoint)part.Geometry);
                                break;
                            case GeometryType.Polyline:
                                shapeBuffer = ConvertPolylineToShapeBuffer((Polyline)part.Geometry);
                                break;
                            case GeometryType.Polygon:
                                shapeBuffer = ConvertPolygonToShapeBuffer((Polygon)part.Geometry);
                                break;
                        }

                        // Geometry is set only when a conversion produced a buffer.
                        if (shapeBuffer != null)
                        {
                            row.SetGeometry(shapeBuffer);
                        }



                        // Label
                        var label = projectStorage.GetFeatureLabel(part.Key);
                        // Features without a label leave the label column unset; the column exists
                        // on every table from the default field list.
                        if (label != null)
                        {
                            // The column name is derived with the same normalization as in
                            // GetDefaultNewFieldList, so they match.
                            var normalizedOuputFieldName = NormalizeStringForOutput(ReservedAttributes.Label);
                            row.SetString(normalizedOuputFieldName, label.Text);
                        }

                        // Branches on the layer's type but casts the part's geometry, so each part
                        // must have the layer's geometry type or the cast throws. Values are in
                        // feet, matching the column aliases.
                        if (partType.GeometryType == GeometryType.Polygon)
                        {
                            // Area goes into the square-feet column and perimeter into the feet
                            // column created for polygon layers.
                            row.SetDouble(SHAPE_AREA_FIELD, ((Polygon)part.Geometry).GetArea(MeasureUnit.Feet));
                            row.SetDouble(SHAPE_PERIMETER_FIELD, ((Polygon)part.Geometry).GetPerimeter(MeasureUnit.Feet));
                        }
                        else if (partType.GeometryType == GeometryType.Polyline)
                        {
                            // Polyline layers have only the length column; points and multipoints
                            // get no measurement.
                            row.SetDouble(SHAPE_LENGTH_FIELD_NAME, ((Polyline)part.Geometry).GetLength(MeasureUnit.Feet));
                        }


                        // Data Tags
                        foreach (var dataTag in part.GetDataTags(projectStorage))
                        {
                            // Each tag is isolated: a failed value is logged and reported, and the
                            // row is still inserted with the remaining values.
                            try
                            {
                                // The column name is recomputed from the raw tag name rather than
                                // taken from the schema pass.
                                var value = dataTag.GetValue();
                                var normalizedOuputFieldName = NormalizeStringForOutput(dataTag.Name);
                                // Null values leave their column unset, and a nullable column then
                                // stays null.
                                if (value != null)
                                {
                                    switch (dataTag.DataType)
                                    {
                                        // Unboxing casts need the exact runtime type. A boxed int
                                        // in a Double tag throws InvalidCastException, which the
                                        // catch below reports as a failed tag.
                                        case AttributeDataType.Double:
                                            row.SetDouble(normalizedOuputFieldName, (double)value);
                                            break;
                                        // No column was created for these types in the schema
                                        // pass, so their values are dropped here without a report.
                                        case AttributeDataType.Decimal:
                                        case AttributeDataType.Boolean:
                                            break;
                                        // A string tag whose normalized name equals the label
                                        // column writes after the feature label above, so its
                                        // value is the one left in that column.
                                        case AttributeDataType.String:
                                            row.SetString(normalizedOuputFieldName, (string)value);
                                            break;
                                        case AttributeDataType.Integer:
                                            row.SetInteger(normalizedOuputFieldName, (int)value);
                                            break;
                                        // Geometry values go to the coverage list in part order
                                        // instead of into this row.
                                        case AttributeDataType.Geometry:
                                            // don't export a label position -- this will exported by the FeatureLabel name "Label"
                                            if (dataTag.Name != ReservedAttributes.LabelPosition)
                                            {
                                                // The safe cast skips geometry tags that are not
                                                // GeometryAttribute without any report.
                                                var attributeAsAttachedGeom = dataTag as GeometryAttribute;
                                                if (attributeAsAttachedGeom != null)
                                                {
                                                    // Non-null only when the schema pass saw a geometry
                                                    // tag for this layer.
                                                    if (attachedGeometries != null)
                                                    {
                                                        attachedGeometries.Add(attributeAsAttachedGeom);
                                                    }
                                                    else
                                                    {
                                                        // Reported per tag; the row is still inserted.
                                                        ReportError(new BackgroundIoErrorArgs("Unexpected attached geometry on part: " + part.Key.Id, ErrorCodes.UnknownException));
                                                    }
                                                }
                                            }
                                            break;
                                        case AttributeDataType.Date:
                                            // Dates are unboxed as DateTime; any other runtime
                                            // type fails the cast and is caught.
                                            row.SetDate(normalizedOuputFieldName, (DateTime)value);
                                            break;
                                        default:
                                            // Reached for data types this switch does not list.
                                            // The value is reported but not written.
                                            ReportError(new BackgroundIoErrorArgs("Unexpected data type " + dataTag.Name + " " + value, ErrorCodes.UnknownException));
                                            break;
                                    }
                                }

                            }
                            catch (Exception e)
                            {
                                ErrorLogger.Error("Export GDB failure.  Error exporting data tag " + dataTag.Name, e);
                                ReportError(new BackgroundIoErrorArgs("Failed to export: " + dataTag.Name + " on part type: " + partType.Name, ErrorCodes.UnknownException));
                            }
                        }

                        // Inserted after all tags, including when some tags failed.
                        table.Insert(row);

                    }
                    finally
                    {
                        // Defensive check before disposal; the row is released whether or not
                        // Insert succeeded.
                        if (row != null)
                        {
                            row.Dispose();
                        }
                    }
                }

                // handle attached geometries for this part type
                ExportAttachedGeometry(partType, attachedGeometryType, geoDatabase, attachedGeometries);
            });
            
        }

        /// <summary>
        /// Writes the coverage table for a layer. It does nothing when attachedGeometryType is
        /// Null, and it creates the table only when attachedGeometries is non-null. Every geometry
        /// is cast to the single recorded type, so one of a different type makes the cast throw.
        /// </summary>
        private void ExportAttachedGeometry(SpatialFeatureType partType, GeometryType attachedGeometryType, Geodatabase geoDatabase,
                                            IEnumerable<GeometryAttribute> attachedGeometries)
        {
            if (attachedGeometryType != GeometryType.Null)
            {
                // The table name is the normalized layer name plus "_coverage" and is not checked
                // against _existingFeatures. It uses the same fixed settings as the layer's
                // feature class but the attached geometry type.
                var attachedGeometryTable = new DETable
                {
                    // DataElement properties
                    Name = NormalizeStringForOutput(partType.Name) + "_coverage",

                    // based on ESRI Catalog Path template "\<featuredataset/intable>\<featureclass/table>"
                    CatalogPath = "\\" + NormalizeStringForOutput(partType.Name.ToLower()) + "\\coverage",

                    // arc properties
                    DatasetType = esriDatasetType.esriDTFeatureClass,
                    OIDFieldName = OBJECT_ID_FIELD_NAME,
                    AliasName = partType.Name + " Coverage",
                    ModelName = partType.Name + " Coverage",
                    HasGlobalID = false,
                    HasGlobalIDSpecified = true,
                    HasOID = true,

                    // appears to be schema defaults
                    ConfigurationKeyword = string.Empty,
                    EXTCLSID = string.Empty,
                    RasterFieldName = string.Empty,
                    ExtensionProperties = new PropertySet { PropertyArray = null },
                    CLSID = "{52353152-891A-11D0-BEC6-00805F7C4268}",

                    // arc i don't need to know the metadata and don't want to parse it if I do
                    MetadataRetrieved = false,
                    MetadataRetrievedSpecified = false,
                    Metadata = null,
                    ChildrenExpanded = false,
                    ChildrenExpandedSpecified = true,
                    VersionedSpecified = true,
                    CanVersionSpecified = true,

                    RelationshipClassNames = new string[0],
                    GlobalIDFieldName = string.Empty,
                    ControllerMemberships = new ControllerMembership[0]
                };

                // default new field list contains the OID field and the Shape Field
                var fieldList = GetDefaultNewFieldList(attachedGeometryType);
                // The same default columns as a layer table (OID, shape, label and type-specific
                // measurements), without any data-tag columns.
                attachedGeometryTable.Fields = new Fields { FieldArray = fieldList.ToArray() };
                // The index set matches the shape column built for the attached geometry type.
                attachedGeometryTable.Indexes = GetDefaultIndexesArray(attachedGeometryType);

                // A null list means no geometry tag was found, and then no table is created.
                if (attachedGeometries != null)
                {
                    var strategy = new TableCreateStrategy(geoDatabase, attachedGeometryTable.Name, GetXmlStringFromDataElement(attachedGeometryTable), true);
                    // One row per collected geometry, in the order the geometries were gathered.
                    strategy.Apply(table =>
                    {
                        // Several geometries from the same part each produce their own row and
                        // share that part's label.
                        foreach (var attachedGeometry in attachedGeometries)
                        {
                            // Create the row
                            var attachedRow = table.CreateRowObject();
                            // The finally runs even on the continue in the default case, so
                            // skipped rows are still disposed.
                            try
                            {
                                ShapeBuffer shapeBuffer = null;
                                // Dispatches on the recorded type, not on each value's own type.
                                switch (attachedGeometryType)
                                {
                                    case GeometryType.Point:
                                        shapeBuffer = ConvertPointToPointShapeBuffer((ESRI.ArcGIS.Mobile.Geometries.Point) attachedGeometry.Value);
                                        break;
                                    case GeometryType.Multipoint:
                                        shapeBuffer = ConvertMultiPointToMultiPointShapeBuffer((Multipoint) attachedGeometry.Value);
                                        break;
                                    case GeometryType.Polyline:
                                        shapeBuffer = ConvertPolylineToShapeBuffer((Polyline) attachedGeometry.Value);
                                        break;
                                    case GeometryType.Polygon:
                                        shapeBuffer = ConvertPolygonToShapeBuffer((Polygon) attachedGeometry.Value);
                                        break;
                                    // Only reachable for recorded types outside the four above;
                                    // the row is skipped and disposed.
                                    default:
                                        ReportError(
                                            new BackgroundIoErrorArgs(
                                                "Unexpected geometry type when exporting attached geometry: " +
                                                attachedGeometryType, ErrorCodes.UnknownException));
                                        // continue moves to the next geometry after the finally
                                        // has run.
                                        continue;
                                }

                                // Rows are inserted only when a shape was produced, unlike the
                                // main table.
                                if (shapeBuffer != null)
                                {
                                    // The label lookup uses the owning part's key, so a coverage
                                    // row shows its part's label.
                                    attachedRow.SetGeometry(shapeBuffer);

                                    // Label
                                    var label = _projectStorage.GetFeatureLabel(attachedGeometry.PartKey);
                                    // A missing label leaves the column unset.
                                    if (label != null)
                                    {
                                        var normalizedOuputFieldName = NormalizeStringForOutput(ReservedAttributes.Label);
                                        attachedRow.SetString(normalizedOuputFieldName, label.Text);
                                    }

                                    // Measurements follow the same feet-based rules as the main
                                    // table, keyed on the coverage type.
                                    if (attachedGeometryType == GeometryType.Polygon)
                                    {
                                        var area = ((Polygon)attachedGeometry.Value).GetArea(MeasureUnit.Feet);
                                        attachedRow.SetDouble(SHAPE_AREA_FIELD, area);
                                        var perimeter = ((Polygon)attachedGeometry.Value).GetPerimeter(MeasureUnit.Feet);
                                        attachedRow.SetDouble(SHAPE_PERIMETER_FIELD, perimeter);
                                    }
                                    else if (attachedGeometryType == GeometryType.Polyline)
                                    {
                                        attachedRow.SetDouble(SHAPE_LENGTH_FIELD_NAME, ((Polyline)attachedGeometry.Value).GetLength(MeasureUnit.Feet));
                                    }

                                    // Insert happens inside the shape check, so the label and
                                    // measurements are written only with a shape.
                                    table.Insert(attachedRow);
                                }
                            }
                            finally
                            {
                                if (attachedRow != null)
                                {
                                    attachedRow.Dispose();
                                }
                            }
                        }
                    });
                }
            }
        }

        /// <summary>
        /// Pairs a unique index on the OID column with a non-unique index on the shape column, each
        /// built with a fresh field definition.
        /// </summary>
        private Indexes GetDefaultIndexesArray(GeometryType geometryType)
        {
            var oidIndex = GetOidIndex();
            var shapeIndex = GetShapeIndex(geometryType);

            // The order is fixed: OID index first, then shape index.
            var indexes = new Indexes { IndexArray = new[] { oidIndex, shapeIndex } };

            return indexes;
        }

        /// <summary>
        /// Builds the columns every table starts with: OID, shape and label, plus area and
        /// perimeter for polygons, or length for polylines. The schema pass checks tag names
        /// against this list, so a tag named like one of these gets an underscore suffix.
        /// </summary>
        private List<Field> GetDefaultNewFieldList(GeometryType type)
        {
            var oidField = GetOIDField();
            var shapeField = GetShapeFieldForPartType(type);

            // OID first, then shape; the label and measurement columns follow.
            var defaultFields = new List<Field> { oidField, shapeField };

            // Add the label field because this is automatically set from the FeatureLabel
            var labelField = new Field
                {
                    Name = NormalizeStringForOutput(ReservedAttributes.Label),
                    Length = 0,
                    Editable = false,
                    EditableSpecified = true,
                    Required = false,
                    AliasName = ReservedAttributes.Label,
                    ModelName = ReservedAttributes.Label,
                    IsNullable = true
                };
            // Overrides the Length of 0 from the initializer; labels are strings of width 250 like
            // other string tags.
            labelField.Length = 250;
            labelField.Type = esriFieldType.esriFieldTypeString;

            // Always present, even when no feature has a label.
            defaultFields.Add(labelField);

            // Column names here are the same constants used when rows are written.
            if (type == GeometryType.Polygon)
            {
                var areaField = new Field
                {
                    Name = SHAPE_AREA_FIELD,
                    Length = 0,
                    Editable = false,
                    EditableSpecified = true,
                    Required = false,
                    AliasName = "Area (sq. ft)",
                    ModelName = "Area (sq. ft)",
                    IsNullable = true
                };
                // Doubles for area use length 9, like double tag columns.
                areaField.Length = 9;
                areaField.Type = esriFieldType.esriFieldTypeDouble;

                defaultFields.Add(areaField);

                // Perimeter sits alongside area for polygon tables.
                var perimeterField = new Field
                {
                    Name = SHAPE_PERIMETER_FIELD,
                    Length = 0,
                    Editable = false,
                    EditableSpecified = true,
                    Required = false,
                    AliasName = "Perimeter (ft)",
                    ModelName = "Perimeter (ft)",
                    IsNullable = true
                };
                // Same width and type as the area column.
                perimeterField.Length = 9;
                perimeterField.Type = esriFieldType.esriFieldTypeDouble;

                defaultFields.Add(perimeterField);
            }
            else if (type == GeometryType.Polyline)
            {
                // Polyline tables get one length column instead of area and perimeter.
                var lengthField = new Field
                {
                    Name = SHAPE_LENGTH_FIELD_NAME,
                    Length = 0,
                    Editable = false,
                    EditableSpecified = true,
                    Required = false,
                    AliasName = "Length (ft)",
                    ModelName = "Length (ft)",
                    IsNullable = true
                };
                // The length column is given width 7, narrower than the other double columns.
                lengthField.Length = 7;
                lengthField.Type = esriFieldType.esriFieldTypeDouble;

                defaultFields.Add(lengthField);
            }

            // Point and multipoint types return only OID, shape and label.
            return defaultFields;
        }

        /// <summary>
        /// Produces column and table names. After the file-safe conversion and trimming, colons,
        /// slashes and spaces become underscores, and every remaining character that is not a
        /// letter, digit or underscore is replaced with one too. A name that reaches the final step
        /// as "Pole_Height_(ft)" comes out as "Pole_Height__ft_". Different names can therefore
        /// normalize to the same result.
        /// </summary>
        private string NormalizeStringForOutput(string tag)
        {
            string normalized = tag.ToFileSafeString();
            normalized = normalized.Trim();
            normalized = normalized.Replace(':', '_');
            normalized = normalized.Replace('/', '_');
            string result = normalized.Replace(" ", "_").Trim();

            // Starting value for the replacement fold; result itself is not modified.
            var output = new string(result.ToCharArray());

            // go through and replace any non-alphanumeric, single underscore characters
            output = result.Where(ch => !char.IsLetter(ch) && ch != '_' && !char.IsDigit(ch))
                              .Aggregate(output, (current, ch) => current.Replace(ch, '_'));

            // char.IsLetter accepts non-ASCII letters, so those pass through unchanged.
            return output;
        }

        /// <summary>
        /// The index gets its own OID field definition, built the same way as the one in the field
        /// list.
        /// </summary>
        private Index GetOidIndex()
        {
            return new Index { Name = "FDO_OBJECTID", IsUnique = true, Fields = new Fields { FieldArray = new[] { GetOIDField() } } };
        }

        /// <summary>
        /// The shape index field carries the same geometry definition as the table's shape column.
        /// </summary>
        private Index GetShapeIndex(GeometryType geometryType)
        {
            return new Index { Name = "FDO_Shape", IsUnique = false, Fields = new Fields { FieldArray = new[] { GetShapeFieldForPartType(geometryType) } } };
        }

        /// <summary>
        /// Maps the four supported types to the schema's geometry type. Anything else falls back to
        /// point, unlike GetGeometryDefFromGeometryType, which returns null.
        /// </summary>
        private esriGeometryType GetShapeTypeFromGeometryType(GeometryType geometryType)
        {
            var type = geometryType;
            switch (type)
            {
                case GeometryType.Point:
                    return esriGeometryType.esriGeometryPoint;
                case GeometryType.Multipoint:
                    return esriGeometryType.esriGeometryMultipoint;
                case GeometryType.Polyline:
                    return esriGeometryType.esriGeometryPolyline;
                case GeometryType.Polygon:
                    return esriGeometryType.esriGeometryPolygon;
            }

            return esriGeometryType.esriGeometryPoint;
        }

        /// <summary>
        /// Copies only X and Y. The point value is read, changed and assigned back, so the
        /// coordinates reach the buffer even if the property returns a copy.
        /// </summary>
        private PointShapeBuffer ConvertPointToPointShapeBuffer(ESRI.ArcGIS.Mobile.Geometries.Point point)
        {
            var shapeBuffer = new PointShapeBuffer();
            shapeBuffer.Setup(ShapeType.Point);
            var p = shapeBuffer.point;
            p.x = point.Coordinate.X;
            p.y = point.Coordinate.Y;
            shapeBuffer.point = p;
            return shapeBuffer;
        }

        /// <summary>
        /// The buffer is sized from the coordinate count, and each coordinate fills the slot with
        /// the same index.
        /// </summary>
        private MultiPointShapeBuffer ConvertMultiPointToMultiPointShapeBuffer(Multipoint geometry)
        {
            var shapeBuffer = new MultiPointShapeBuffer();
            // The buffer is set up as Multipoint, matching the feature class, which declares HasZ
            // false; only x and y are written.
            shapeBuffer.Setup(ShapeType.Multipoint, geometry.Coordinates.Count);
            var points = shapeBuffer.Points;
            for (int i = 0; i < geometry.Coordinates.Count; i++)
            {
                points[i].x = geometry.Coordinates[i].X;
                points[i].y = geometry.Coordinates[i].Y;
            }
            shapeBuffer.Points = points;
            // The extent is computed after the points are assigned back, so it covers the final
            // coordinates.
            shapeBuffer.CalculateExtent();
            return shapeBuffer;
        }

        /// <summary>
        /// Flattens all rings into one point array and records where each ring starts. Two rings of
        /// 5 and 4 points give a total of 9 points and part starts {0, 5}. PartCount must equal the
        /// number of parts enumerated, or the start array overflows.
        /// </summary>
        private MultiPartShapeBuffer ConvertPolygonToShapeBuffer(ESRI.ArcGIS.Mobile.Geometries.Polygon polygon)
        {
            // The number of parts to this poly
            int numParts = polygon.PartCount;
            // The total number of points in all parts
            int totalPoints = polygon.Parts.Sum(part => part.Count);

            // Setup sizes the part and point arrays from the counts computed above.
            var shapeBuffer = new MultiPartShapeBuffer();
            shapeBuffer.Setup(ShapeType.Polygon, numParts, totalPoints);

            // Indexes of the index into the point array where each part starts 
            var partPointStartingIndex = new int[numParts];

            // Get em'
            var points = shapeBuffer.Points;
            // The running position in the flat point array, also used to record where the next
            // part starts.
            var currentPointIndex = 0;
            var partIndex = 0;
            foreach (var part in polygon.Parts)
            {
                // The start index is captured before the part's points are copied.
                partPointStartingIndex[partIndex] = currentPointIndex;
                foreach (var point in part)
                {
                    points[currentPointIndex].x = point.X;
                    points[currentPointIndex].y = point.Y;
                    currentPointIndex++;
                }

                partIndex++;
            }

            // Setup
            shapeBuffer.Points = points;
            shapeBuffer.Parts = partPointStartingIndex;
            shapeBuffer.CalculateExtent();

            return shapeBuffer;
        }

        /// <summary>
        /// Same flattening as for polygons, but the part starts are written into the array read
        /// from the buffer. Three paths of 2, 3 and 4 points give 9 points and starts {0, 2, 5}.
        /// </summary>
        private MultiPartShapeBuffer ConvertPolylineToShapeBuffer(Polyline polyline)
        {
            // The number of parts to this poly
            int numParts = polyline.PartCount;
            // The total number of points in all parts
            int totalPoints = polyline.Parts.Sum(part => part.Count);

            // Polyline shape type, with the same part and point sizing as the polygon case.
            var shapeBuffer = new MultiPartShapeBuffer();
            shapeBuffer.Setup(ShapeType.Polyline, numParts, totalPoints);

            // Get em'
            var points = shapeBuffer.Points;
            var currentPointIndex = 0;
            var partIndex = 0;
            var partOffsets = shapeBuffer.Parts;
            foreach (var part in polyline.Parts)
            {
                // Offsets are written into a copy of the Parts array, which is assigned back
                // afterwards, as with the points.
                partOffsets[partIndex] = currentPointIndex;
                foreach (var point in part)
                {
                    points[currentPointIndex].x = point.X;
                    points[currentPointIndex].y = point.Y;
                    currentPointIndex++;
                }

                partIndex++;
            }

            // Setup
            shapeBuffer.Points = points;
            // Assigned back before the extent is calculated, matching the points.
            shapeBuffer.Parts = partOffsets;
            shapeBuffer.CalculateExtent();

            return shapeBuffer;
        }

        /// <summary>
        /// The shape column is required and nullable. Its geometry definition is null for
        /// unsupported types.
        /// </summary>
        private Field GetShapeFieldForPartType(GeometryType geometryType)
        {
            var shapeField = new Field
                                 {
                                     Name = SHAPE_FIELD_NAME,
                                     Type = esriFieldType.esriFieldTypeGeometry,
                                     Length = 0,
                                     Required = true,
                                     RequiredSpecified = true,
                                     IsNullable = true,
                                     AliasName = SHAPE_FIELD_NAME,
                                     ModelName = SHAPE_FIELD_NAME
                                 };

            var geometryDef = GetGeometryDefFromGeometryType(geometryType);

            shapeField.GeometryDef = geometryDef;

            return shapeField;
        }

        /// <summary>
        /// Both z and m are off, which matches the HasZ and HasM settings on the feature class and
        /// the x-and-y-only buffers.
        /// </summary>
        private GeometryDef GetGeometryDefFromGeometryType(GeometryType type)
        {
            var geometryDef = new GeometryDef
            {
                HasM = false,
                HasZ = false
            };

            switch (type)
            {
                case GeometryType.Point:
                    geometryDef.GeometryType = esriGeometryType.esriGeometryPoint;
                    break;
                case GeometryType.Multipoint:
                    geometryDef.GeometryType = esriGeometryType.esriGeometryMultipoint;
                    break;
                case GeometryType.Polyline:
                    geometryDef.GeometryType = esriGeometryType.esriGeometryPolyline;
                    break;
                case GeometryType.Polygon:
                    geometryDef.GeometryType = esriGeometryType.esriGeometryPolygon;
                    break;
                // Callers store the null directly in the GeometryDef property.
                default:
                    return null;
            }

            // A new spatial reference object is built for each geometry definition, with the same
            // values as the feature class's spatial reference.
            var spatialReference = GetSpatialReference();
            geometryDef.SpatialReference = spatialReference;

            return geometryDef;
        }

        /// <summary>
        /// The same well-known id is passed to SpatialReference.Create to obtain the WKT text and
        /// is also written as WKID, so both describe one system. The origin and scale constants are
        /// written as given, with their Specified flags set so they are serialized.
        /// </summary>
        private ProjectedCoordinateSystem GetSpatialReference()
        {
            var srUsed = ESRI.ArcGIS.Mobile.SpatialReferences.SpatialReference.Create(102100);
            return new ProjectedCoordinateSystem
            {
                WKT = srUsed.CoordinateSystemString,
                WKIDSpecified = true,
                WKID = 102100,
                XOrigin = -20037700,
                XOriginSpecified = true,
                YOrigin = -30241100,
                YOriginSpecified = true,
                XYScale = 148923141.92838538,
                XYScaleSpecified = true
            };
        }

        /// <summary>
        /// The object id column is a required, non-editable OID field of length 4. A new instance
        /// is returned on each call.
        /// </summary>
        private Field GetOIDField()
        {
            return new Field
                       {
                           Name = OBJECT_ID_FIELD_NAME,
                           Type = esriFieldType.esriFieldTypeOID,
                           Length = 4,
                           RequiredSpecified = true,
                           Required = true,
                           Editable = false,
                           EditableSpecified = true,
                           AliasName = OBJECT_ID_FIELD_NAME,
                           ModelName = OBJECT_ID_FIELD_NAME
                       };
        }

        /// <summary>
        /// Normally I would just use the XmlSerializer<T>, however when I do that for a DataElement to un XML it serializes *all* of the classes
        /// inside DataElement, which are large and aren't all used.  This method does what the serializer does while filtering out some of the crap
        /// and adding the XML namespaces that ESRI expects inside the schema.  Most of the direct known shortcomings area handled, but there may
        /// be a case where reading does not work due to a gdb error, missing namespace, malformed XML, etc.
        /// </summary>
        /// <param name="element"> The element to serialize as XML</param>
        /// <returns> The serialized XML string</returns>
        private static string GetXmlStringFromDataElement(DataElement element)
        {
            // Serializes as DataElement; the namespaces below are passed so the prefixes used in
            // the text fixups are declared in the output.
            var serializer = new XmlSerializer<DataElement>();
            

            // serialized document adding ns namespaces to it
            var namespaces = new XmlSerializerNamespaces();
            // The xsi prefix must match the xsi:type attributes inserted by the replacements
            // below.
            namespaces.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
            namespaces.Add("xs", "http://www.w3.org/2001/XMLSchema");
            // The esri prefix is what the inserted xsi:type values and the renamed root element
            // refer to.
            namespaces.Add("esri", "http://www.esri.com/schemas/ArcGIS/10.1");
            // The writer's builder is read directly, so no intermediate copy of the text is made.
            var writer = new StringWriter();
            serializer.Serialize(writer, element, namespaces);
            var writerBuilder = writer.GetStringBuilder();
            // The replacements that follow are plain text matches on exact, attribute-free tags.
            // "<Field>" does not match "<Fields>", and empty elements are matched only in the
            // self-closing form with a space before the slash. A tag written any other way is left
            // unchanged.
            writer.Close();
            
            // Address the following:
            
            // // XML should contain "xsi:type="esri:Indexes"
            writerBuilder.Replace("<Indexes>", "<Indexes xsi:type=\"esri:Indexes\">");
            // XML should contain "xsi:type="esri:ArrayOfIndex"
            writerBuilder.Replace("<IndexArray>", "<IndexArray xsi:type=\"esri:ArrayOfIndex\">");
            // XML should contain "<Index xsi:type="esri:Index">"
            writerBuilder.Replace("<Index>", "<Index xsi:type=\"esri:Index\">");
            // XML should contain <Fields xsi:type="esri:Fields">
            writerBuilder.Replace("<Fields>", "<Fields xsi:type=\"esri:Fields\">");
            // XML should contain <FieldArray xsi:type="esri:ArrayOfField">
            writerBuilder.Replace("<FieldArray>", "<FieldArray xsi:type=\"esri:ArrayOfField\">");
            // XML should contain <Field xsi:type="esri:Field">
            writerBuilder.Replace("<Field>", "<Field xsi:type=\"esri:Field\">");
            // XML should contain <ControllerMemberships xsi:type="esri:ArrayOfControllerMembership"/>
            writerBuilder.Replace("<ControllerMemberships />", "<ControllerMemberships xsi:type=\"esri:ArrayOfControllerMembership\"/>");
            // XML should contain <RelationshipClassNames xsi:type="esri:Names" />
            writerBuilder.Replace("<RelationshipClassNames />", "<RelationshipClassNames xsi:type=\"esri:Names\" />");
            // XML should cotain <ExtensionProperties xsi:type="esri:PropertySet"><PropertyArray xsi:type="esri:ArrayOfPropertySetProperty"/></ExtensionProperties>
            writerBuilder.Replace("<ExtensionProperties />", "<ExtensionProperties xsi:type=\"esri:PropertySet\">\n" +
                                                             "     <PropertyArray xsi:type=\"esri:ArrayOfPropertySetProperty\"/>\n" +
                                                             "  </ExtensionProperties>");
            
            // ESRI strangely puts this in as the XML header (i.e. <?xml version="1.0" encoding="utf-8"?>) and messes the parsing up
            writerBuilder.Replace("<Metadata xsi:nil=\"true\" />", string.Empty);

            // XML should contain <GeometryDef xsi:type="esri:GeometryDef">
            writerBuilder.Replace("<GeometryDef>", "<GeometryDef xsi:type=\"esri:GeometryDef\">");

            // Replaces every occurrence, so the opening and closing root tags, and any other text
            // containing the word, gain the esri prefix.
            writerBuilder.Replace("DataElement", "esri:DataElement");

            // StringWriter reports UTF-16 encoding, so the encoding named in the XML declaration
            // is rewritten to UTF-8.
            writerBuilder.Replace("utf-16", "UTF-8");

            // The final text is what TableCreateStrategy receives as the table definition.
            var result = writerBuilder.ToString();
            return result;
        }

        /// <summary>
        /// Background entry point; it runs the export with the directory and overwrite flag held by
        /// the base exporter, and ignores the argument.
        /// </summary>
        protected override void DoInBackground(BackgroundIoArgs e)
        {
            ExportProject(DirectoryName, Overwrite);
        }
    }
}
