/*
 * Exports a catalog to a folder holding two CSV files, as a background job. DoInBackground creates
 * the folder and builds header rows from every part type. It writes an object-types file with one
 * row per part type, covering info fields, symbol settings and browser categories. It then gathers
 * one row per part in parallel and writes an objects file named after Filename. The header lists
 * are instance fields filled once and read by both row builders, so PopulateColumnHeaders must run
 * first. Custom symbol images are saved as separate image files beside the CSVs.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Serialization;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog.Csv;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common;
using SELVEREN.Common.Csv;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Features.Catalog.Csv
{
    /// <summary>
    /// Progress reads 1 for headers, climbs from 60 to 100 while each CSV file is written, and runs
    /// from 10 to 60 while parts are gathered.
    /// </summary>
    public class CatalogCsvExporter : BackgroundIoBase
    {
        /// <summary>
        /// Used both as header text and as a switch case label when cells are matched to columns,
        /// so the header and the case must stay equal.
        /// </summary>
        public const string MAP_OBJECT_CLASS_IDENTIFIER = "Object Type";

        public const string GEOMETRY_COLUMN_HEADER = "Geometry";

        /// <summary>
        /// Written into Geometry columns. Any geometry type without an identifier here is written
        /// as an empty string.
        /// </summary>
        public const string POINT_GEOMETRY_IDENTIFIER = "point";
        public const string POLYGON_GEOMETRY_IDENTIFIER = "polygon";
        public const string LINE_GEOMETRY_IDENTIFIER = "line";

        /// <summary>
        /// File name of the object-types CSV: a resource string plus .csv, placed inside the export
        /// folder.
        /// </summary>
        public static readonly string ObjectTypeFilename = Properties.Resources.MapObjectClassDisplayIdentifierPlural + ".csv";

        /// <summary>
        /// Read once when the type initializes, from the culture current at that moment. It joins
        /// selectable values into one cell, so with a comma separator the values A, B and C become
        /// A,B,C.
        /// </summary>
        public static readonly String SelectableAttributeDelimiterCharacter =
            CultureInfo.CurrentCulture.TextInfo.ListSeparator;

        /// <summary>
        /// The first and third also serve as object-types header names. All three name the XML
        /// elements written by GetCustomImageXmlString.
        /// </summary>
        public const String CUSTOM_IMAGE_ELEMENT_NAME = "CustomImage";
        public const String CUSTOM_IMAGE_FILEPATH_ELEMENT_NAME = "File";
        public const String CUSTOM_IMAGE_SYMBOL_SIZE_ELEMENT_NAME = "SymbolSize";
        
        /// <summary>
        /// Header names for the last three object-types columns, filled from each part type's
        /// browser categories.
        /// </summary>
        public const string BROWSER_CATEGORY_1_HEADER = "BrowserCategory1";
        public const string BROWSER_CATEGORY_2_HEADER = "BrowserCategory2";
        public const string BROWSER_CATEGORY_3_HEADER = "BrowserCategory3";

        

        /// <summary>
        /// Objects-file headers: Object Type, Geometry, then each distinct category name. The
        /// parallel row builders read this list.
        /// </summary>
        private readonly IList<string> _objectsFileHeaderRow = new List<string>();
        /// <summary>
        /// Object-types headers: Object Type, Geometry, the prefixed info-field columns, nine
        /// symbol columns and three browser columns. Nothing here clears either list, so every
        /// PopulateColumnHeaders call appends again.
        /// </summary>
        private readonly IList<string> _objectTypesFileHeaderRow = new List<string>();
        private readonly ICatalogStorage _catalogStorage;
        /// <summary>
        /// Set by PopulateColumnHeaders and reused by PopulateObjectTypeData, which therefore must
        /// run after it.
        /// </summary>
        private IList<CatalogFeatureType> _catalogPartTypes;

        /// <summary>
        /// Denominator for gathering progress. With zero part types the parallel loop has no items,
        /// so this is never divided by.
        /// </summary>
        private int _totalPartTypes;
        /// <summary>
        /// Collects one row per part from the parallel workers. A ConcurrentBag keeps no order, so
        /// object rows come out in no set order.
        /// </summary>
        private ConcurrentBag<IList<string>> _concurrentPartRows;

        /// <summary>
        /// Incremented by each worker after it finishes a part type's list, and drives the 10 to 60
        /// progress range.
        /// </summary>
        private int _partTypesGathered;

        /// <summary>
        /// Filename and DirectoryName belong to the base class. The export folder is DirectoryName
        /// plus Filename without its extension.
        /// </summary>
        public CatalogCsvExporter(ICatalogStorage storage, String filename, String directory)
        {
            _catalogStorage = storage;
            Filename = filename;
            DirectoryName = directory;
        }

        /// <summary>
        /// Fills both header lists from the part types listed in storage. A category name is added
        /// only when the CaseInsensativeContains check does not already find it in the objects
        /// header.
        /// </summary>
        private void PopulateColumnHeaders()
        {
            ReportProgress(1);
            ReportStatus("Gathering header information");
            _catalogPartTypes = _catalogStorage.GetListOfPartTypes();

            //Object Type
            _objectsFileHeaderRow.Add(MAP_OBJECT_CLASS_IDENTIFIER);
            _objectTypesFileHeaderRow.Add(MAP_OBJECT_CLASS_IDENTIFIER);
            _objectTypesFileHeaderRow.Add(GEOMETRY_COLUMN_HEADER);
            _objectsFileHeaderRow.Add(GEOMETRY_COLUMN_HEADER);
            
            foreach (CatalogFeatureType partType in _catalogPartTypes)
            {
                #region ObjectsFile Headers: Attribute Category

                //Attribute Categories
                IList<CatalogAttribute> categoryAttributes = _catalogStorage.GetCategories(partType.Name);
                foreach (CatalogAttribute catalogAttribute in categoryAttributes)
                {
                    if (!_objectsFileHeaderRow.CaseInsensativeContains(catalogAttribute.CatalogAttributeKey.CategoryName))
                    {
                        _objectsFileHeaderRow.Add(catalogAttribute.CatalogAttributeKey.CategoryName);
                    }
                }

                #endregion

                #region ObjectTypes File Headers: Info Field Hydration

                //Info Fields
                IList<InFieldAttribute> infoFieldAttributes = _catalogStorage.GetAdditionalInfoFields(partType.Name);
                foreach (InFieldAttribute infoFieldAttribute in infoFieldAttributes)
                {
                    // A field gets an S: column if the first part type that has it marks it
                    // selectable, and an F: column otherwise. Checking both prefixes keeps one
                    // column per field name even when part types disagree about its kind.
                    if (!_objectTypesFileHeaderRow.CaseInsensativeContains("F:" + infoFieldAttribute.FieldName) &&
                        !_objectTypesFileHeaderRow.CaseInsensativeContains("S:" + infoFieldAttribute.FieldName))
                    {
                        if (infoFieldAttribute is SelectableInFieldAttribute)
                        {
                            _objectTypesFileHeaderRow.Add("S:" + infoFieldAttribute.FieldName);
                        }
                        else
                        {
                            _objectTypesFileHeaderRow.Add("F:" + infoFieldAttribute.FieldName);
                        }
                    }
                }

                #endregion
            }

            // We only export the SymbolSettings for a part type, not any individual part.

            _objectTypesFileHeaderRow.Add("BorderColor");
            // Nine symbol columns in fixed order. PopulateObjectTypeData matches each one by its
            // name, not by its position.
            _objectTypesFileHeaderRow.Add("BorderThickness");
            _objectTypesFileHeaderRow.Add(CUSTOM_IMAGE_ELEMENT_NAME);
            _objectTypesFileHeaderRow.Add("Fill");
            _objectTypesFileHeaderRow.Add("IconIndex");
            _objectTypesFileHeaderRow.Add("SimpleSymbolType");
            _objectTypesFileHeaderRow.Add(CUSTOM_IMAGE_SYMBOL_SIZE_ELEMENT_NAME);
            _objectTypesFileHeaderRow.Add("SymbolType");
            _objectTypesFileHeaderRow.Add("Transparency");
        
            // The browser columns come last, after the symbol columns.
            _objectTypesFileHeaderRow.Add(BROWSER_CATEGORY_1_HEADER);
            _objectTypesFileHeaderRow.Add(BROWSER_CATEGORY_2_HEADER);
            _objectTypesFileHeaderRow.Add(BROWSER_CATEGORY_3_HEADER);
        }

        /// <summary>
        /// Builds one object-types row per part type. It adds one cell for each header in header
        /// order, so every row lines up with _objectTypesFileHeaderRow.
        /// </summary>
        private IList<IList<string>> PopulateObjectTypeData()
        {
            var dataRows = new List<IList<string>>();

            foreach (CatalogFeatureType partType in _catalogPartTypes)
            {
                var row = new List<string>();
                // A part type with no stored symbol settings is exported with the
                // SymbolSettings.New() defaults instead of empty cells.
                SymbolSettings lastSymbolSettings = _catalogStorage.GetSymbolSettings(partType.SymbolSettingsKey) ?? SymbolSettings.New();
                
                IList<InFieldAttribute> infoFieldAttributes = _catalogStorage.GetAdditionalInfoFields(partType.Name);
                var infoFieldValues = new Dictionary<string, string>();
                foreach (InFieldAttribute infoFieldAttribute in infoFieldAttributes)
                {
                    // Only the first attribute with a given field name counts for this part type.
                    // The dictionary uses the default case-sensitive keys.
                    if (!infoFieldValues.ContainsKey(infoFieldAttribute.FieldName))
                    {
                        if (infoFieldAttribute is SelectableInFieldAttribute)
                        {
                            var selectableInFieldAttribute = (SelectableInFieldAttribute)infoFieldAttribute;
                            selectableInFieldAttribute.GetSelectableValues(_catalogStorage);   
                            // count tracks the position, so a separator goes between values but
                            // never after the last one. An empty value list yields an empty cell.
                            var builder = new StringBuilder();
                            var count = 1;
                            foreach (string value in selectableInFieldAttribute.SelectableValues)
                            {
                                builder.Append(value);
                                if (count != selectableInFieldAttribute.SelectableValues.Count)
                                {
                                    builder.Append(SelectableAttributeDelimiterCharacter);
                                }
                                count++;
                            }
                            infoFieldValues.Add(infoFieldAttribute.FieldName, builder.ToString());
                        }
                        else
                        {
                        // A free-form field's cell holds its data type word from DataTypeToString,
                        // for example Number for Int.
                        infoFieldValues.Add(infoFieldAttribute.FieldName, DataTypeToString(infoFieldAttribute.AttributeDataType));
                        }
                    }
                }

                // The switch decides each header's cell. Its default branch handles the F: and S:
                // info-field columns.
                foreach (string column in _objectTypesFileHeaderRow)
                {
                    switch (column)
                    {
                        case MAP_OBJECT_CLASS_IDENTIFIER:
                            row.Add(partType.Name);
                            break;
                        case GEOMETRY_COLUMN_HEADER:
                            row.Add(GetGeometryStringFromGeometryType(partType.GeometryType));
                            break;
                        case BROWSER_CATEGORY_1_HEADER:
                            row.Add(partType.BrowserCategory1);
                            break;
                        case BROWSER_CATEGORY_2_HEADER:
                            row.Add(partType.BrowserCategory2);
                            break;
                        case BROWSER_CATEGORY_3_HEADER:
                            row.Add(partType.BrowserCategory3);
                            break;
                        case "BorderColor":
                            {
                                row.Add(lastSymbolSettings.BorderColor ?? String.Empty);
                                break;
                            }
                        case "BorderThickness":
                            {
                                row.Add(lastSymbolSettings.BorderThickness.ToString(CultureInfo.InvariantCulture));
                                break;
                            }
                        // In this file the custom image cell holds only the saved image's file
                        // name, not XML.
                        case CUSTOM_IMAGE_ELEMENT_NAME:
                            {
                                if (lastSymbolSettings.UserDefinedImage == null)
                                {
                                    row.Add(string.Empty);
                                    break;
                                }

                                string exportableSymbolSettingsValue =
                                    ExportCustomImageToFile(lastSymbolSettings, partType.Name);
                                row.Add(exportableSymbolSettingsValue);
                                break;
                            }
                        case "Fill":
                            {
                                row.Add(lastSymbolSettings.Fill ?? String.Empty);
                                break;
                            }
                        case "IconIndex":
                            {
                                row.Add(lastSymbolSettings.IconIndex.ToString(CultureInfo.InvariantCulture));
                                break;
                            }
                        case "SimpleSymbolType":
                            {
                                row.Add(lastSymbolSettings.SimpleSymbolType.ToString());
                                break;
                            }
                        case CUSTOM_IMAGE_SYMBOL_SIZE_ELEMENT_NAME:
                            {
                                row.Add(lastSymbolSettings.SymbolSize.ToString());
                                break;
                            }
                        case "SymbolType":
                            {
                                row.Add(lastSymbolSettings.SymbolType.ToString());
                                break;
                            }
                        case "Transparency":
                            {
                                row.Add(lastSymbolSettings.Transparency.ToString(CultureInfo.InvariantCulture));
                                break;
                            }
                        // Strips the prefix and looks up this part type's value. A field defined
                        // only by another part type gets an empty cell: header S:Color with no
                        // Color field here gives an empty string.
                        default:
                            {
                                string matchedColumn = column.Replace("F:", String.Empty);
                                matchedColumn = matchedColumn.Replace("S:", String.Empty);
                                string matchedValue;
                                if (infoFieldValues.TryGetValue(matchedColumn, out matchedValue))
                                {
                                    row.Add(matchedValue);
                                    break;
                                }
                                row.Add(string.Empty);
                                break;
                            }
                    }
                }
                dataRows.Add(row);
            }
            return dataRows;
        }

        /// <returns>The objects csv file, but not the object types file</returns>
        private List<IList<string>> PopulateRowList()
        {
            // Gathering starts at 10, and PopulateObjectDataValues raises progress up to 60.
            ReportProgress(10);
            ReportStatus(String.Format("Gathering {0} information..", Properties.Resources.MapObjectIdentifierLower));
            // The list's count becomes _totalPartTypes, the denominator for gathering progress.
            IList<CatalogFeatureType> partTypeList = _catalogStorage.GetListOfPartTypes();
            _totalPartTypes = partTypeList.Count;

            _concurrentPartRows = new ConcurrentBag<IList<string>>();
            // Parallel.ForEach fetches each part type's key list lazily as it pulls items. One
            // PopulateObjectDataValues call on a pool thread handles each list, and all calls
            // share _concurrentPartRows and the objects header row.
            Parallel.ForEach(
                partTypeList.Select(partType => _catalogStorage.GetListOfParts(partType.Name)), PopulateObjectDataValues);
            // Copies the bag into a list, in the bag's order rather than part-type order.
            return _concurrentPartRows.ToList();
        }

        /// <summary>
        /// Turns one part type's key list into objects-file rows, one per part, stored in
        /// _concurrentPartRows. It then reports progress and a status that names the part type.
        /// </summary>
        private void PopulateObjectDataValues(Object partsListObject)
        {
            // A cancel before starting returns without counting this part type toward progress.
            if (CancelPending)
            {
                return;
            }
            // Anything that is not a List<Key> is ignored, with no rows and no progress step.
            List<Key> partKeyList = partsListObject as List<Key>;
            if (partKeyList == null)
            {
                return;
            }

            // Remembers the last part that produced a row, for the status message.
            Key aPartKey = Key.Empty;
            // Holds the first non-blank symbol string for this part type, so an I: column receives
            // it in one row only and is blank in the rest.
            string lastSymbolSettings = null;

            foreach (Key partKey in partKeyList)
            {
                // Null and empty keys are skipped and produce no row.
                if (partKey == null || partKey == Key.Empty)
                {
                    continue;
                }
                CatalogFeature part = _catalogStorage.GetPart(partKey);
                IList<CatalogAttributeValue> categoryValues = _catalogStorage.GetCategoryValues(partKey);
                // ToDictionary throws if one part has two values with the same category name,
                // ignoring case.
                var categoryValueDictionary = categoryValues.ToDictionary(x => x.CatalogAttributeKey.CategoryName,
                                                                          x => x.Value,
                                                                          StringComparer.OrdinalIgnoreCase);

                #region INFIELD ATTRIBUTES

                // Info field values are added only where no category of the same name exists,
                // compared ignoring case. A stored category value therefore wins over the field's
                // description.
                IList<InFieldAttribute> infoFieldAttributes = _catalogStorage.GetAdditionalInfoFields(part.FeatureType.Name);
                
                foreach(InFieldAttribute infoFieldAttribute in infoFieldAttributes)
                {
                    if(!categoryValueDictionary.ContainsKey(infoFieldAttribute.FieldName))
                    {
                        if (infoFieldAttribute is SelectableInFieldAttribute)
                        {
                            var selectableInFieldAttribute = (SelectableInFieldAttribute)infoFieldAttribute;
                            selectableInFieldAttribute.GetSelectableValues(_catalogStorage);   
                            // Joined the same way as in PopulateObjectTypeData, with the separator
                            // between values only.
                            var builder = new StringBuilder();
                            var count = 1;
                            foreach (string value in selectableInFieldAttribute.SelectableValues)
                            {
                                builder.Append(value);
                                if (count != selectableInFieldAttribute.SelectableValues.Count)
                                {
                                    builder.Append(SelectableAttributeDelimiterCharacter);
                                }
                                count++;
                            }
                            categoryValueDictionary.Add(infoFieldAttribute.FieldName, builder.ToString());
                        }
                        else
                        {
                        // A free-form field gets its data type word, for example Decimal for
                        // Double.
                        categoryValueDictionary.Add(infoFieldAttribute.FieldName, DataTypeToString(infoFieldAttribute.AttributeDataType));
                    }
                #endregion
                }
                }

                var partNameDelimList = new List<string>();

                // A cancel here drops the current part's row and the rest of this list, and
                // progress is not advanced.
                if (CancelPending)
                {
                    return;
                }
                // Cells follow _objectsFileHeaderRow order, so each row lines up with the header.
                foreach (string columnHeader in _objectsFileHeaderRow)
                {
                    // our field lists them as F:FieldName and S:FieldName
                    // so we need to remove those identifiers in order to look up the field name to pull the value
                    string columnName = columnHeader.Replace("F:", String.Empty);
                    // Replace removes every F: and S: in the header, not just a leading prefix, so
                    // F:Size becomes Size.
                    columnName = columnName.Replace("S:", String.Empty);
                    string value;
                    // The lookup ignores case. A missing key leaves value null, which is written
                    // as an empty cell.
                    categoryValueDictionary.TryGetValue(columnName, out value);
                    // The switch cases compare exactly, unlike the lookup above.
                    switch (columnName)
                    {
                        case MAP_OBJECT_CLASS_IDENTIFIER:
                            partNameDelimList.Add(part.FeatureType.Name);
                            break;
                        case GEOMETRY_COLUMN_HEADER:
                            partNameDelimList.Add(GetGeometryStringFromGeometryType(part.FeatureType.GeometryType));
                            break;

                        // we intercept the value if we see "I:" otherwise we just add it normally
                        case "I:":
                            // Only the first part whose symbol string comes back non-blank gets
                            // it. If GetSymbolSettingsAsString returns empty, the next part tries
                            // again.
                            if (String.IsNullOrWhiteSpace(lastSymbolSettings))
                            {
                                lastSymbolSettings = GetSymbolSettingsAsString(part);
                                partNameDelimList.Add(lastSymbolSettings);
                            }
                            else
                            {
                                partNameDelimList.Add(string.Empty);
                            }
                            break;
                        default:
                            partNameDelimList.Add(String.IsNullOrEmpty(value) ? String.Empty : value);
                            break;
                    }
                }
                // ConcurrentBag.Add lets parallel workers store rows without extra locking.
                _concurrentPartRows.Add(partNameDelimList);
                aPartKey = partKey;
            }
            _partTypesGathered++;
            // Maps gathering into the range 10 to 60: with 3 of 6 part types done, 3/6*100/2 + 10
            // = 35.
            ReportProgress((int)(((double)_partTypesGathered / _totalPartTypes * 100 / 2.0) + 10));
            // If no part produced a row, for example because the list was empty, an error is
            // reported instead of a status.
            if (aPartKey != null && aPartKey != Key.Empty)
            {
                ReportStatus("Gathering " + _catalogStorage.GetPart(aPartKey).FeatureType.Name + " " + Properties.Resources.MapObjectIdentifierPluralLower);
            }
            else
            {
                ReportError(new BackgroundIoErrorArgs(String.Format("Could not determine {0}.", Properties.Resources.MapObjectClassDisplayIdentifierLower) , BackgroundIoError.Undefined));
            }
        }

        /// <summary>
        /// Point, polyline and polygon map to their identifiers, and every other type maps to an
        /// empty string.
        /// </summary>
        private string GetGeometryStringFromGeometryType(GeometryType geometryType)
        {
            switch (geometryType)
            {
                case GeometryType.Point:
                    return POINT_GEOMETRY_IDENTIFIER;
                case GeometryType.Polyline:
                    return LINE_GEOMETRY_IDENTIFIER;
                case GeometryType.Polygon:
                    return POLYGON_GEOMETRY_IDENTIFIER;
                default:
                    return String.Empty;
            }
        }

        /// <summary>
        /// Builds the I: cell from the symbol settings of the part's type. Point icons give an icon
        /// index, while simple symbols and icons on other geometry give serialized SymbolSettings
        /// XML. Custom symbols give a small XML wrapper that names a saved image file. The result
        /// is empty when the type or its settings are missing.
        /// </summary>
        private string GetSymbolSettingsAsString(CatalogFeature catalogFeature)
        {
            CatalogFeatureType catalogFeatureType = _catalogStorage.GetPartType(catalogFeature.FeatureType.Name);
            if (catalogFeatureType != null)
            {
                SymbolSettings symbolSettings = _catalogStorage.GetSymbolSettings(catalogFeatureType.SymbolSettingsKey);
                if (symbolSettings == null)
                {
                    return String.Empty;
                }
                switch (symbolSettings.SymbolType)
                {
                    case SymbolType.Icon:
                        {
                            if (catalogFeature.FeatureType.GeometryType == GeometryType.Point)
                            {
                                // An index of 0 or less gives an empty string.
                                return symbolSettings.IconIndex > 0
                                           ? symbolSettings.IconIndex.ToString(CultureInfo.InvariantCulture)
                                           : String.Empty;
                            }
                            return GetExportableSimpleSymbolString(symbolSettings);
                        }
                    case SymbolType.Simple:
                        {
                            return GetExportableSimpleSymbolString(symbolSettings);
                        }
                    // Saves the image to disk as a side effect and puts its file name and the
                    // symbol size into the XML.
                    case SymbolType.Custom:
                        {
                            string exportableSymbolSettingsValue = ExportCustomImageToFile(symbolSettings,
                                                                                           catalogFeatureType.Name);
                            return GetCustomImageXmlString(symbolSettings.SymbolSize, exportableSymbolSettingsValue);
                        }
                        // Any other SymbolType value throws ArgumentOutOfRangeException.
                        default:
                        throw new ArgumentOutOfRangeException();
                }
            }
            return String.Empty;
        }

        /// <summary>
        /// Saves the symbol's image into the export folder as the type name plus the format's
        /// extension, and returns only the file name. Returns empty when there is no image.
        /// </summary>
        private string ExportCustomImageToFile(SymbolSettings symbolSettings, string objectTypeName)
        {
            if (symbolSettings.UserDefinedImage == null)
            {
                return string.Empty;
            }
            // A null type name gets a random file name, so Save still has a target.
            if (objectTypeName == null)
            {
                objectTypeName = Path.GetRandomFileName();
            }
            
            var image = symbolSettings.UserDefinedImage.Image;
            string extension;
            // An unknown format throws before anything is written.
            switch (symbolSettings.UserDefinedImage.StorableImageFormat)
            {
                case StorableImageFormat.Bmp:
                    extension = ".bmp";
                    break;
                case StorableImageFormat.Gif:
                    extension = ".gif";
                    break;
                case StorableImageFormat.Jpeg:
                    extension = ".jpg";
                    break;
                case StorableImageFormat.Png:
                    extension = ".png";
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
            var fileName = objectTypeName;
            // ChangeExtension replaces any text after the last dot, so a type named Valve.v2 with
            // a Png image is saved as Valve.png.
            fileName = Path.ChangeExtension(fileName, extension);

            // This is the same folder that DoInBackground creates: DirectoryName plus Filename
            // without its extension.
            var directory = Path.GetFileNameWithoutExtension(Filename);
            if(String.IsNullOrEmpty(directory))
            {
                directory = String.Empty;
            }
            fileName = Path.Combine(DirectoryName, directory, fileName);

            // Retries once after 100 ms on ExternalException, the error GDI+ raises when a save
            // fails. A second failure propagates to the caller.
            try
            {
                image.Save(fileName, symbolSettings.UserDefinedImage.ImageFormat);
            }
            catch (System.Runtime.InteropServices.ExternalException externalException)
            {
                ErrorLogger.Error("Error saving image for export " + fileName, externalException);
                // sleeping is a little hacky
                System.Threading.Thread.Sleep(100);
                image.Save(fileName, symbolSettings.UserDefinedImage.ImageFormat);
            }
            // Only the name is returned, so CSV cells refer to the image relative to the export
            // folder.
            var objectXmlElementValue = Path.GetFileName(fileName);

            return objectXmlElementValue;
        }

        /// <summary>
        /// Serializes the settings to XML with XmlSerializer after clearing UserDefinedImage and
        /// Key on the passed instance itself. The caller's object keeps those fields null
        /// afterwards.
        /// </summary>
        private string GetExportableSimpleSymbolString(SymbolSettings symbolSettings)
        {
            symbolSettings.UserDefinedImage = null;
            symbolSettings.Key = null;

            var xmlSerializer = new XmlSerializer(typeof(SymbolSettings));
            var writer = new StringBuilder();
            XmlWriter w = XmlWriter.Create(writer);
            xmlSerializer.Serialize(w, symbolSettings);
            w.Close();
            return writer.ToString();
        }

        /// <summary>
        /// Produces CustomImage containing File and SymbolSize elements, preceded by an XML
        /// declaration. The size is written as the IconSize enum name.
        /// </summary>
        private string GetCustomImageXmlString(IconSize symbolSize, string filename)
        {
            var stringBuilder = new StringBuilder();
            var xmlWriter = XmlWriter.Create(stringBuilder);

            xmlWriter.WriteStartDocument();
            xmlWriter.WriteStartElement(CUSTOM_IMAGE_ELEMENT_NAME);
            xmlWriter.WriteElementString(CUSTOM_IMAGE_FILEPATH_ELEMENT_NAME, filename);
            xmlWriter.WriteElementString(CUSTOM_IMAGE_SYMBOL_SIZE_ELEMENT_NAME, symbolSize.ToString());
            xmlWriter.WriteEndElement();
            xmlWriter.WriteEndDocument();
            xmlWriter.Close();
            return stringBuilder.ToString();
        }

        /// <summary>
        /// Int, Double and DateTime map to Number, Decimal and Date. Any other value becomes Text.
        /// </summary>
        public static string DataTypeToString(AttributeDataType fieldType)
        {
            switch (fieldType)
            {
                case AttributeDataType.Int:
                    return "Number";
                case AttributeDataType.Double:
                    return "Decimal";
                case AttributeDataType.DateTime:
                    return "Date";
                default:
                    return "Text";
            }
        }

        /// <summary>
        /// Runs the export: checks and prepares the output folder, writes the object-types CSV,
        /// then gathers parts and writes the objects CSV.
        /// </summary>
        protected override void DoInBackground(BackgroundIoArgs e)
        {
            var catalogFilename = Path.GetFileNameWithoutExtension(Filename);

            // GetFileNameWithoutExtension returns null only when Filename is null.
            if (catalogFilename == null)
            {
                ReportError(
                    new BackgroundIoErrorArgs(
                        "Could not determine output file name from filename " + Filename,
                        BackgroundIoError.UnhandledExceptionOccured));
                return;
            }
            // For example, Filename parts.cat with DirectoryName out gives the folder out/parts.
            string fullDirectory = Path.Combine(DirectoryName, catalogFilename);

            // An existing folder, or a file with that name, is deleted only when Overwrite is set.
            // Otherwise an error is reported and nothing is written.
            if (Directory.Exists(fullDirectory))
            {
                if (Overwrite)
                {
                    Directory.Delete(fullDirectory, true);
                }
                else
                {
                    ReportError(
                        new BackgroundIoErrorArgs("The directory already exists and will not be overwritten",
                                                  BackgroundIoError.UnhandledExceptionOccured));
                    return;
                }
            }
            else if (File.Exists(fullDirectory))
            {
                if (Overwrite)
                {
                    File.Delete(fullDirectory);
                }
                else
                {
                    ReportError(
                        new BackgroundIoErrorArgs("The file already exists and will not be overwritten",
                                                  BackgroundIoError.UnhandledExceptionOccured));
                    return;
                }
            }
            ReportStatus("Creating " + fullDirectory);
            // Created before the rows are built, so custom images saved during row building have a
            // folder to go into.
            Directory.CreateDirectory(fullDirectory);

            // Must come first, because both row builders read the header lists and
            // _catalogPartTypes that it fills.
            PopulateColumnHeaders();

            IList<IList<string>> objectTypeData = PopulateObjectTypeData();

            CsvPayload objectTypesPayload = new CsvPayload(_objectTypesFileHeaderRow);

            foreach (var csvRow in objectTypeData)
            {
                objectTypesPayload.AddData(csvRow);
            }
            // The object-types file is fully written before part gathering begins.
            var objectTypesFile = Path.Combine(fullDirectory, ObjectTypeFilename);
            using (var outputStream = new StreamWriter(objectTypesFile))
            {
                var csvObjectTypesExporter = new CsvExporter(outputStream);
                csvObjectTypesExporter.ProgressChanged += OnCsvExportProgressChanged;
                csvObjectTypesExporter.ExportCsvPayload(objectTypesPayload);
            }

            // Progress drops back to 10 here after the object-types export reached 100.
            IList<IList<string>> rows = PopulateRowList();
            // On cancel the whole folder is deleted, including the finished object-types file.
            if (CancelPending)
            {
                Directory.Delete(fullDirectory, true);
                ReportStatus("Cancel complete");
                return;
            }


            ReportStatus(String.Format("{0} data collected", Properties.Resources.MapObjectIdentifier));
            var csvObjectsPayload = new CsvPayload(_objectsFileHeaderRow);

            foreach (var csvRow in rows)
            {
                csvObjectsPayload.AddData(csvRow);
            }
            // The objects file takes Filename with a .csv extension, so parts.cat becomes
            // parts.csv inside the folder.
            var objectsFile = Path.Combine(fullDirectory, Path.ChangeExtension(Filename, ".csv"));

            using (var outputStream = new StreamWriter(objectsFile))
            {
                var csvObjectsExporter = new CsvExporter(outputStream);
                csvObjectsExporter.ProgressChanged += OnCsvExportProgressChanged;
                csvObjectsExporter.ExportCsvPayload(csvObjectsPayload);
            }
            ReportProgress(100);
            ReportStatus("Export complete");
        }

        private void OnCsvExportProgressChanged(object sender, ProgressEventArgs e)
        {
            // Maps CSV writing into the range 60 to 100: 50 percent gives 50/2.5 + 60 = 80. Both
            // CSV exports use this handler.
            ReportProgress((int) (e.ProgressPercent/2.5 + 60));
        }
    }
}
