/*
 * Imports catalog part types, parts, attribute fields, selectable option lists and category values
 * from a delimited text file into an ICatalogStorage. ParseCsvFile counts the lines, optionally
 * deletes every existing part type, validates the header row, then splits each data row with a
 * regex built from the culture's list separator and hands it to AddPartToCatalog. That method
 * resolves the type from the first two cells, creates the type with a symbol when it is new, skips
 * duplicate parts on request, and interprets the remaining cells by their header prefix. Progress
 * and failing line numbers are reported through events while rows are read, and setting
 * StopParsing ends the loop early.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Features.Catalog.Csv
{
    /// <summary>
    /// The true flag makes any use of this class a compile-time error rather than a warning.
    /// </summary>
    [Obsolete ("Use CatalogCsvImporter instead", true)]
    public class CsvParser
    {
        #region Events Delegates

        public delegate void UpdateProgressEventHandler(object sender, float percentComplete);
        public delegate void UpdateParseErrorsEventHandler(object sender);

        #endregion Events Delegates

        #region Field

        /// <summary>
        /// Template filled with the list separator. Each match begins at line start or at a
        /// separator, followed by either a double-quoted field whose embedded quotes are doubled,
        /// or a run of characters that are not the separator. Because of that leading alternative,
        /// every match after the first carries its separator, which the callers strip.
        /// </summary>
        private const string CSV_PARSE_REGEX = "(?:^|{0})(\\\"(?:[^\\\"]+|\\\"\\\")*\\\"|[^{0}]*)";
        private readonly ICatalogStorage _catalog;
        /// <summary>
        /// Static, so the count is shared by every instance; it includes the header line and is the
        /// divisor for progress.
        /// </summary>
        private static int _totalLines;
        /// <summary>
        /// Static like the line count and recomputed after each data row.
        /// </summary>
        private static int _totalImported;
        /// <summary>
        /// Set only by the path overload of ParseCsvFile; the StreamReader overload reads whatever
        /// value the last call left here.
        /// </summary>
        private bool _overwriteData;
        private bool _checkForDuplicates;

        /// <summary>
        /// Header prefix marking a column that defines a typed attribute field; the cell holds the
        /// data type word, not a value.
        /// </summary>
        private const string FIELD_DELIMITER = "F:";
        /// <summary>
        /// Header prefix marking a column that defines a selectable field; the cell holds a
        /// comma-separated option list.
        /// </summary>
        private const string SELECTABLE_FIELD_DELIMTER = "S:";
        /// <summary>
        /// Exact header name of the column holding an icon index or icon name for a new part type.
        /// </summary>
        private const string ICON_DELIMITER = "I:";

        public List<int> LinesWithParseErrors;

        /// <summary>
        /// Tested before each data row is processed, so setting it from an event handler stops the
        /// import after the current row.
        /// </summary>
        public bool StopParsing;

        #endregion Field

        #region Private Fields

        /// <summary>
        /// Name of the part type whose icon was last looked up; a repeated lookup for the same name
        /// returns without creating a symbol.
        /// </summary>
        private string _lastIconSearchedFor;

        #endregion Private Fields

        #region Events

        public event UpdateProgressEventHandler UpdateProgress;
        public event Action UpdateParseErrors;

        protected virtual void OnUpdate(int currentRow)
        {
            if (UpdateProgress != null)
            {
                // The cast comes before the division so the result is fractional: with 11 total
                // lines, row 11 reports 1.0 and row 6 about 0.55.
                UpdateProgress(this, (float)currentRow / _totalLines);
            }
        }

        protected virtual void LinesWithParseErrorsUpdated()
        {
            if (UpdateParseErrors != null)
            {
                UpdateParseErrors();
            }
        }

        #endregion Events

        #region Properties

        public int TotalLines
        {
            get { return _totalLines; }
        }

        public int TotalImported
        {
            get { return _totalImported; }
        }

        #endregion Properties

        #region Constructor

        public CsvParser(ICatalogStorage catalogStorage)
        {
            _catalog = catalogStorage;
            LinesWithParseErrors = new List<int>();
            StopParsing = false;
        }

        #endregion Constructor

        #region Public Methods

        public void ParseCsvFile(string filePath, bool checkForDuplicates, bool overwriteData)
        {
            _overwriteData = overwriteData;

            // Only the last three characters are compared, case-insensitively, so a name ending in
            // ".CSV" passes.
            if (filePath.Substring(filePath.Length - 3).ToLower() != "csv")
            {
                throw new CsvParseException("Invalid file format.  File passed was not a .csv file.");
            }

            try
            {
                using (var fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read))
                using (var streamReader = new StreamReader(fileStream))
                {
                    ParseCsvFile(streamReader, checkForDuplicates);
                }
            }
            catch (Exception ex)
            {
                // Every exception from opening or parsing, including the header errors thrown by
                // the StreamReader overload, surfaces as a CsvParseException with this message and
                // the original exception passed along.
                throw new CsvParseException("Failed to open file.\nCheck if file is already in use.", ex);
            }
        }

        /// <summary>
        /// Reads the whole stream once to count lines, then rewinds it for parsing.
        /// DiscardBufferedData is needed after each seek, or the reader would keep returning text
        /// it had already buffered; the stream must therefore be seekable.
        /// </summary>
        private void GetTotalLineCount(StreamReader reader)
        {
            _totalLines = 0;
            reader.DiscardBufferedData();
            reader.BaseStream.Seek(0, SeekOrigin.Begin);
            reader.BaseStream.Position = 0;
            while (!reader.EndOfStream)
            {
                reader.ReadLine();
                _totalLines++;
            }

            reader.DiscardBufferedData();
            reader.BaseStream.Seek(0, SeekOrigin.Begin);
            reader.BaseStream.Position = 0;
        }

        public void ParseCsvFile(StreamReader readFile, bool checkForDuplicates)
        {
            // Leaves the reader at the start of the stream, so the header is read next wherever
            // the caller left it.
            GetTotalLineCount(readFile);

            _checkForDuplicates = checkForDuplicates;

            LinesWithParseErrors.Clear();

            //if this is set it deletes all current objects in the catalog before import.
            if (_overwriteData)
            {
                // This runs before the header is read or validated, so an invalid header still
                // leaves the catalog emptied of part types.
                foreach (CatalogFeatureType type in _catalog.GetListOfPartTypes())
                {
                    _catalog.Delete(type);
                }
            }

            var readLine = readFile.ReadLine();
            string line;
            var headerColumns = new List<string>();
            var row = new List<string>();
            // Starts at 1 for the header line, so rowCount is the file line number of the row
            // being processed.
            var rowCount = 1;
            // The separator comes from the current culture, so a comma-separated file splits into
            // columns only where the culture's list separator is a comma.
            var listSeparator = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator;
            var csvRegex = string.Format(CSV_PARSE_REGEX, listSeparator);
            if (readLine != null)
            {
                line = readLine;
            }
            else
            {
                throw new CsvParseException("Invalid CSV file format.");
            }

            // Each match is one header cell; a match of one character or less is treated as an
            // empty column, which for columns after the first means the separator alone.
            var headerCollection = Regex.Matches(line, csvRegex);
            for (var i = 0; i < headerCollection.Count; i++)
            {
                if (headerCollection[i].ToString().Length > 1)
                {
                    // Each match except the first keeps its leading separator, which is stripped
                    // here. Quoted headers keep their quotes.
                    var newHeader = headerCollection[i].ToString().StartsWith(listSeparator, StringComparison.Ordinal) ?
                        headerCollection[i].ToString().Substring(listSeparator.Length) :
                        headerCollection[i].ToString();

                    if (!headerColumns.CaseInsensativeContains(newHeader))
                    {
                        headerColumns.Add(newHeader.TrimToSafeLength());
                    }
                    else
                    {
                        // Any repeated header aborts the whole import before a data row is read.
                        throw new CsvParseException("Invalid CSV file.\nDuplicate header values are not valid.");
                    }
                }
                else
                {
                    throw new CsvParseException("Invalid CSV file.\nA header column cannot be left empty.");
                }
            }

            // Two layouts are accepted: at least three columns with the class identifier first and
            // "geometry" second, or the display identifier first with no further requirement.
            // Comparisons ignore case, and only the first column is trimmed.
            if (!(headerColumns.Count >= 3 && headerColumns[0].ToLower().Trim() == Properties.Resources.MapObjectClassIdentifier.ToLower() && headerColumns[1].ToLower() == "geometry") &&
                !(headerColumns[0].ToLower().Trim() == Properties.Resources.MapObjectClassDisplayIdentifier.ToLower()))
            {
                throw new CsvParseException("Invalid CSV file.\nA valid CSV file must contain a PartType and Geometry\n in the first and second columns");
            }

            // StopParsing is tested after ReadLine, so when it is set one further line has been
            // read but not processed.
            while ((line = readFile.ReadLine()) != null && !StopParsing)
            {
                rowCount++;
                headerCollection = Regex.Matches(line, csvRegex);
                for (var i = 0; i < headerCollection.Count; i++)
                {
                    // Zero-length matches are skipped, while an empty field after a separator is
                    // one character long here and becomes an empty cell.
                    if (headerCollection[i].ToString().Length > 0)
                    {
                        row.Add(headerCollection[i].ToString().StartsWith(listSeparator, StringComparison.Ordinal) ?
                            headerCollection[i].ToString().Substring(listSeparator.Length) :
                           headerCollection[i].ToString());

                        // A cell wrapped in quotes is unwrapped and doubled quotes are collapsed:
                        // "a ""b""" becomes a "b".
                        if (row[row.Count - 1].Length > 0 && row[row.Count - 1][0] == '"' && row[row.Count - 1][row[row.Count - 1].Length - 1] == '"')
                        {
                            row[row.Count - 1] = row[row.Count - 1].Substring(1, row[row.Count - 1].Length - 2);
                            row[row.Count - 1] = row[row.Count - 1].Replace("\"\"", "\"");
                        }
                    }
                }

                // Because of short-circuit evaluation, AddPartToCatalog runs only when the row has
                // at least three cells, non-empty type and geometry, and no more cells than
                // headers; failing any of these marks the row as an error.
                bool doAddPart = row.Count > 2 &&
                                 row[0].Length > 0 &&
                                 row[1].Length > 0 &&
                                 row.Count <= headerColumns.Count &&
                                 AddPartToCatalog(row, headerColumns);

                if (!doAddPart)
                {
                    // A row with no cells, such as a blank line, is not reported as an error.
                    if (row.Count > 0)
                    {
                        LinesWithParseErrors.Add(rowCount);
                        LinesWithParseErrorsUpdated();
                    }
                }

                row.Clear();
                // Recomputed from rowCount, which includes the header line, and the running error
                // count.
                _totalImported = rowCount - LinesWithParseErrors.Count;
                OnUpdate(rowCount);
            }
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// An unknown geometry word becomes GeometryType.Null, which the caller treats as a row
        /// error.
        /// </summary>
        private CatalogFeatureType StringToPartType(string partType, string geometry)
        {
            CatalogFeatureType type;
            // Every type created here is bound to the catalog id that is current at call time.
            var currentCatalog = _catalog.GetCatalogId();
            // The geometry cell is matched after lowering and trimming; "Line" maps to Polyline.
            switch (geometry.ToLower().Trim())
            {
                case "point":
                    type = new CatalogFeatureType(partType, GeometryType.Point, currentCatalog);
                    break;

                case "line":
                    type = new CatalogFeatureType(partType, GeometryType.Polyline, currentCatalog);

                    break;

                case "polygon":
                    type = new CatalogFeatureType(partType, GeometryType.Polygon, currentCatalog);
                    break;

                default:
                    type = new CatalogFeatureType(partType, GeometryType.Null, currentCatalog);
                    break;
            }

            return type;
        }

        private bool AddPartToCatalog(List<string> row, List<string> headerColumns)
        {
            var currentPartType = StringToPartType(row[0], row[1]);
            if (currentPartType.GeometryType == GeometryType.Null)
            {
                return false;
            }

            // A new type is added together with a symbol; for an existing type the symbol search
            // is skipped and the duplicate check may apply.
            if (!_catalog.DoesPartTypeExist(currentPartType.Name))
            {
                // IndexOf needs an exact "I:" header. Index 0 is excluded because column 0 is the
                // part type, and the index must fall inside this row's cells.
                var possiblePartIconIndex = headerColumns.IndexOf(ICON_DELIMITER);
                if (possiblePartIconIndex > 0 && possiblePartIconIndex < row.Count)
                {
                    var iconTryUp = row[possiblePartIconIndex];

                    // The lookup sets SymbolSettingsKey on currentPartType, and this happens
                    // before the type is added on the next line.
                    TryToFindPartTypeIcon(ref currentPartType, iconTryUp);
                }
                else
                {
                    TryToFindPartTypeIcon(ref currentPartType);
                }

                _catalog.Add(currentPartType);
            }
            else if (_checkForDuplicates)
            {
                // Compares the cells from column 2 on with existing parts of the same type; both
                // ranges hold row.Count − 2 items, which the row check in the caller keeps within
                // the header count. A match returns true, so the row counts as imported although
                // nothing is added.
                if (DoesPartExist(row.GetRange(2, row.Count - 2), headerColumns.GetRange(2, row.Count - 2), currentPartType.Name))
                {
                    return true;
                }
            }

            // Added before the column loop, whose category values reference newPart.Key.
            var newPart = new CatalogFeature(currentPartType, Key.Empty);
            _catalog.Add(newPart);

            for (int i = 2; i < row.Count; i++)
            {
                // A header "F:Name" defines a field called Name whose type comes from the cell.
                // Example: header "F:Depth" with cell "dec" adds a Double field called Depth,
                // unless that field already exists for the type.
                if (headerColumns[i].Count() > 1 && headerColumns[i].Substring(0, 2) == FIELD_DELIMITER)
                {
                    AttributeDataType type;
                    bool doNotAdd = false;
                    switch (row[i].ToLower().Trim())
                    {
                        case "number":
                        case "int":
                            type = AttributeDataType.Int;
                            break;

                        case "dec":
                        case "decimal":
                        case "double":
                            type = AttributeDataType.Double;
                            break;

                        case "date":
                        case "time":
                        case "datetime":
                            type = AttributeDataType.DateTime;
                            break;

                        case "": //don't save empty datatypes as strings....they're blank
                            doNotAdd = true;
                            type = AttributeDataType.String;
                            break;

                        default:
                            type = AttributeDataType.String;
                            break;
                    }

                    var fieldName = headerColumns[i].Substring(2);
                    fieldName = fieldName.TrimToSafeLength();
                    if (!_catalog.DoesAdditionalInfoFieldExist(currentPartType.Name, fieldName) && !doNotAdd)
                    {
                        _catalog.Add(new InFieldAttribute(fieldName, currentPartType.Name, type, AttributeType.UserEntered));
                    }
                }
                else if (headerColumns[i].Count() > 1 && headerColumns[i].Substring(0, 2) == SELECTABLE_FIELD_DELIMTER)
                {
                    var fieldName = headerColumns[i].Substring(2);
                    fieldName = fieldName.TrimToSafeLength();
                    if (!_catalog.DoesAdditionalInfoFieldExist(currentPartType.Name, fieldName))
                    {
                        _catalog.Add(new SelectableInFieldAttribute(fieldName, currentPartType.Name));

                        var fields = _catalog.GetAdditionalInfoFields(currentPartType.Name);
                        // The field is fetched back from storage by name and type; if it is not
                        // found, neither saving nor deleting takes place.
                        var newSelectable = fields.FirstOrDefault(field => field.FieldName == fieldName && field is SelectableInFieldAttribute) as SelectableInFieldAttribute;

                        var currentText = new System.Text.StringBuilder();
                        var textValues = new List<string>();

                        // Example: the cell "Red, Blue" yields the options "Red" and "Blue"; each
                        // piece is compared with earlier values untrimmed and stored trimmed.
                        foreach (var currentChar in row[i])
                        {
                            if (currentChar != ',')
                            {
                                currentText.Append(currentChar);
                            }
                            else
                            {
                                if (!textValues.CaseInsensativeContains(currentText.ToString()))
                                {
                                    textValues.Add(currentText.ToString().Trim());
                                }

                                currentText.Clear();
                            }
                        }

                        if (currentText.Length > 0)
                        {
                                textValues.Add(currentText.ToString().Trim());
                        }

                        // A selectable field that ends up with no options is removed again, so an
                        // empty S: cell leaves no field behind.
                        if (newSelectable != null && textValues.Count > 0)
                        {
                            newSelectable.Save(_catalog, textValues);
                        }
                        else if (newSelectable != null)
                        {
                            _catalog.Delete(newSelectable);
                        }
                    }
                }
                else if (headerColumns[i] != ICON_DELIMITER && row[i].Length > 0)
                {
                    var category = AddNewCatalogCategory(headerColumns[i], currentPartType.Name);
                    if (category != null)
                    {
                        _catalog.Add(new CatalogAttributeValue(category, newPart.Key, row[i].TrimToSafeLength()));
                    }
                }
            }

            // The only false result from this method is an unknown geometry word; skipped columns
            // do not mark the row as an error.
            return true;
        }

        /// <summary>
        /// Counts as a match if an existing part of this type has the same number of stored
        /// categories and, for each name in the row, an equal value. Names missing from the
        /// existing part are counted as differences.
        /// </summary>
        public bool DoesPartExist(List<string> partToAddCategoryValues, List<string> partToAddCategoryNames, string partTypeName)
        {
            // Both lists come from the same row.Count − 2 range in AddPartToCatalog, so this
            // cannot fire for calls from there.
            if (partToAddCategoryNames.Count != partToAddCategoryValues.Count)
            {
                throw new CsvParseException("Internal error when checking if part exists");
            }

            //convert the passed list as a dictionary so we can compare both
            //lists without worrying about the order of the items match
            Dictionary<string, string> partToAddCategoriesDictionary = new Dictionary<string, string>();
            // Only plain category columns with non-empty values take part: reserved tags, the icon
            // column and F:/S: columns are left out, which matches what AddPartToCatalog stores as
            // category values.
            for (int i = 0; i < partToAddCategoryNames.Count; i++)
            {
                if (!ReservedAttributes.IsReservedDataTag(partToAddCategoryNames[i]) &&
                    partToAddCategoryValues[i].Length > 0 &&
                    partToAddCategoryNames[i] != ICON_DELIMITER &&
                    !partToAddCategoryNames[i].StartsWith(FIELD_DELIMITER, StringComparison.Ordinal) &&
                    !partToAddCategoryNames[i].StartsWith(SELECTABLE_FIELD_DELIMTER, StringComparison.Ordinal))
                {
                    partToAddCategoriesDictionary.Add(partToAddCategoryNames[i], partToAddCategoryValues[i]);
                }
            }

            foreach (var catalogPartKey in _catalog.GetListOfParts(partTypeName))
            {
                //convert parts found to dictionary so finding the correct value is easy.
                var currentPartValuesDictionary = _catalog.GetCategoryValues(catalogPartKey).ToDictionary(
                    x => x.CatalogAttributeKey.CategoryName,
                    x => x.Value);

                // Example: row values Size 4 and Material PVC match only a part with exactly two
                // stored categories holding those names and values; a part that also has a third
                // category is skipped here.
                if (currentPartValuesDictionary.Count != partToAddCategoriesDictionary.Count)
                {
                    continue;
                }

                //compare attribute names and values with those that we're trying to add.  if difference exists skip this part type.
                bool allEqual = true;
                string value;
                foreach (KeyValuePair<string, string> currentPart in partToAddCategoriesDictionary)
                {
                    if (currentPartValuesDictionary.TryGetValue(currentPart.Key, out value))
                    {
                        if (currentPart.Value != value)
                        {
                            allEqual = false;
                        }
                    }
                    else
                    {
                        allEqual = false;
                    }
                }

                if (allEqual)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Search order: a name containing "valve" gets a fixed icon; otherwise the whole lowered
        /// name is tried, then each space-separated word, until TryGetIconIndex returns above zero.
        /// Example: "Fire Hydrant" tries "fire hydrant", then "fire", then "hydrant". Zero means
        /// not found and produces a Simple symbol instead. Either way the symbol is added to the
        /// catalog before its Key is assigned to the type.
        /// </summary>
        private void TryToFindPartTypeIcon(ref CatalogFeatureType currentFeatureType)
        {
            if (_lastIconSearchedFor == currentFeatureType.Name)
            {
                return;
            }

            _lastIconSearchedFor = currentFeatureType.Name;

            var currentSymbol = SymbolSettings.New();
            var myReader = new IconPackReader(Locations.IconPackZipFile);

            if (currentFeatureType.Name.ToLower().Contains("valve"))
            {
                currentSymbol.IconIndex = myReader.GetIconIndex(IconType.MapIcon, IconSize.Size10X10, "147-Valve.jpg");
            }
            else
            {
                currentSymbol.IconIndex = myReader.TryGetIconIndex(currentFeatureType.Name.ToLower().Trim());
            }

            if (currentSymbol.IconIndex == 0)
            {
                var featureTypes = currentFeatureType.Name.Split(new[] { ' ' });
                foreach (var type in featureTypes)
                {
                    currentSymbol.IconIndex = myReader.TryGetIconIndex(type.ToLower().Trim());

                    if (currentSymbol.IconIndex > 0)
                    {
                        break;
                    }
                }
            }

            if (currentSymbol.IconIndex == 0)
            {
                //icon not found for the part name, use default
                currentSymbol.SymbolType = SymbolType.Simple;
                _catalog.Add(currentSymbol);
                currentFeatureType.SymbolSettingsKey = currentSymbol.Key;
                return;
            }

            currentSymbol.SymbolType = SymbolType.Icon;
            _catalog.Add(currentSymbol);
            currentFeatureType.SymbolSettingsKey = currentSymbol.Key;
        }

        /// <summary>
        /// Used when the row has an icon column. A number below 157 is taken directly as the icon
        /// index; other text is looked up whole, then word by word, and if nothing matches the
        /// name-based overload is used instead.
        /// </summary>
        private void TryToFindPartTypeIcon(ref CatalogFeatureType currentFeatureType, string iconToFind)
        {
            if (_lastIconSearchedFor == currentFeatureType.Name)
            {
                return;
            }

            if (string.IsNullOrEmpty(iconToFind))
            {
                TryToFindPartTypeIcon(ref currentFeatureType);
                return;
            }

            _lastIconSearchedFor = currentFeatureType.Name;

            int iconIndexToFind;
            var currentSymbol = SymbolSettings.New();
            var myReader = new IconPackReader(Locations.IconPackZipFile);

            if (int.TryParse(iconToFind, out iconIndexToFind) && iconIndexToFind < 157)
            {
                currentSymbol.SymbolType = SymbolType.Icon;
                currentSymbol.IconIndex = iconIndexToFind;
                _catalog.Add(currentSymbol);
                currentFeatureType.SymbolSettingsKey = currentSymbol.Key;
                return;
            }

            currentSymbol.IconIndex = myReader.TryGetIconIndex(iconToFind.ToLower().Trim());
            if (currentSymbol.IconIndex == 0)
            {
                var featureTypes = iconToFind.Split(new[] { ' ' });
                foreach (var type in featureTypes)
                {
                    currentSymbol.IconIndex = myReader.TryGetIconIndex(type.ToLower().Trim());
                    if (currentSymbol.IconIndex > 0)
                    {
                        break;
                    }
                }

                if (currentSymbol.IconIndex == 0)
                {
                    // Cleared so that the fallback's early-return check does not see this type's
                    // name and skip its search.
                    _lastIconSearchedFor = null;
                    TryToFindPartTypeIcon(ref currentFeatureType);
                    return;
                }
            }

            currentSymbol.SymbolType = SymbolType.Icon;
            _catalog.Add(currentSymbol);
            currentFeatureType.SymbolSettingsKey = currentSymbol.Key;
        }

        /// <summary>
        /// Returns the key even when the category already exists, so values can still be stored
        /// under it; returns null only for reserved names. A newly created category also fills the
        /// first empty slot among BrowserCategory1 to 3 on the part type, so the first three
        /// categories created for a type become its browser categories.
        /// </summary>
        private CatalogAttributeKey AddNewCatalogCategory(string categoryName, string partTypeName)
        {
            if (ReservedAttributes.IsReservedDataTag(categoryName))
            {
                return null;
            }

            CatalogAttributeKey key = new CatalogAttributeKey(categoryName, partTypeName);
            CatalogAttribute category = new CatalogAttribute(key, AttributeDataType.String);
            if (!_catalog.DoesCategoryExist(key))
            {
                _catalog.Add(category);
                var p = _catalog.GetPartType(partTypeName);
                if (string.IsNullOrEmpty(p.BrowserCategory1))
                {
                    p.BrowserCategory1 = category.CatalogAttributeKey.CategoryName;
                    _catalog.Modify(p);
                }
                else if (string.IsNullOrEmpty(p.BrowserCategory2))
                {
                    p.BrowserCategory2 = category.CatalogAttributeKey.CategoryName;
                    _catalog.Modify(p);
                }
                else if (string.IsNullOrEmpty(p.BrowserCategory3))
                {
                    p.BrowserCategory3 = category.CatalogAttributeKey.CategoryName;
                    _catalog.Modify(p);
                }
            }

            return key;
        }

        #endregion Private Methods
    }
}
