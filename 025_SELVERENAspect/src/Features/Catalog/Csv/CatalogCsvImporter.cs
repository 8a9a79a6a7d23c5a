/*
 * Imports a catalog from CSV files into ICatalogStorage. An optional object types file defines
 * part types with their symbols, fields and categories, and a parts file turns each row into a
 * CatalogFeature. ImportDirectory or a constructor sets the file names and flags, and Import then
 * runs the object types file before the parts file so that parts can find their types. In both
 * files, header prefixes decide whether a column becomes a typed field, a pick-list field, a
 * symbol cell or a plain category. Parts are processed in parallel, one object type per task,
 * sharing one LoopArgs progress counter and the per-type duplicate cache that is cleared after
 * each import.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Properties;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common;
using SELVEREN.Common.Csv;
using ESRI.ArcGIS.Mobile.Geometries;

namespace SELVEREN.Aspect.Features.Catalog.Csv
{
    /// <summary>
    /// Works on the catalog passed to a constructor and reports progress, status and errors through
    /// the BackgroundIoBase members. Filename and DirectoryName must both be set before Import
    /// runs.
    /// </summary>
    public class CatalogCsvImporter : BackgroundIoBase
    {
        /// <summary>
        /// Header prefix for a typed in-field attribute, for example "F:Depth". The cell beneath it
        /// names the data type.
        /// </summary>
        public const string FIELD_DELIMITER = "F:";
        /// <summary>
        /// Header prefix for a pick-list field, for example "S:Material". The cell beneath it holds
        /// the comma-separated choices.
        /// </summary>
        public const string SELECTABLE_FIELD_DELIMTER = "S:";
        /// <summary>
        /// Splits the choices in an S: cell; "Steel, Iron" yields "Steel" and "Iron" once trimmed.
        /// </summary>
        public const char SELECTABLE_FIELD_VALUE_DELIMITER = ',';
        /// <summary>
        /// An exact header of "I:" marks the parts-file column that holds symbol data for the row's
        /// type.
        /// </summary>
        public const String ICON_DELIMITER = "I:";

        readonly ICatalogStorage _catalog;

        /// <summary>
        /// Divides the CSV parser's 0–100 progress by 4, so parsing fills 0–25% before the importer
        /// reports 25 itself.
        /// </summary>
        double _csvImportProgressFactor = 4.0;
        /// <summary>
        /// Duplicate-check cache: for each part type name, the category values of every part known
        /// so far. It is shared by the parallel part loop and cleared at the end of Import.
        /// </summary>
        Dictionary<string, List<ImportPart>> _partsByPartType = new Dictionary<string, List<ImportPart>>();

        /// <summary>
        /// Lower-case alternative to "object type" that the parts file accepts as the first header.
        /// </summary>
        string PART_TYPE_HEADER = "part type";

        /// <summary>
        /// Sets the file and folder up front, so Import can run without ImportDirectory. By default
        /// only the parts file is imported.
        /// </summary>
        public CatalogCsvImporter(ICatalogStorage catalog, string filename, string directory, bool overwrite)
        {
            Filename = filename;
            DirectoryName = directory;
            _catalog = catalog;
            Overwrite = overwrite;
            ImportObjectTypesFile = false;
            ImportObjectsFile = true;
            ObjectTypesFileName = CatalogCsvExporter.ObjectTypeFilename;
        }

        /// <summary>
        /// Leaves Filename and DirectoryName unset, so ImportDirectory, or setting them directly,
        /// must come before Import.
        /// </summary>
        public CatalogCsvImporter(ICatalogStorage catalogStorage, bool overwrite)
        {
            Overwrite = overwrite;
            _catalog = catalogStorage;
            ImportObjectTypesFile = false;
            ImportObjectsFile = true;
            ObjectTypesFileName = CatalogCsvExporter.ObjectTypeFilename;
        }

        /// <summary>
        /// When false (the default), AddPartToCatalog never calls DoesPartExist and every row is
        /// added.
        /// </summary>
        public bool CheckForDuplicates { get; set; }

        public string ObjectTypesFileName { get; set; }

        public bool ImportObjectTypesFile { get; set; }

        public bool ImportObjectsFile { get; set; }

        /// <summary>
        /// Chooses which CSV files in a folder to import and then runs Import on the calling
        /// thread. A folder must hold one or two .csv files; when it holds two, one must be the
        /// object types file.
        /// </summary>
        public void ImportDirectory(string directoryName)
        {
            if (string.IsNullOrWhiteSpace(directoryName))
            {
                ReportError(new BackgroundIoErrorArgs("Directory cannot be empty", (int) BackgroundIoErrorIdentifiers.InvalidInputFile));
                return;
            }

            DirectoryName = directoryName;
            // Only the top folder is searched; subfolders are ignored.
            var files = Directory.GetFiles(directoryName, "*.csv");
            // Zero files, or three or more, leave nothing clear to import, so the run stops before
            // any data is touched.
            if (files.Length == 0 || files.Length > 2)
            {
                ReportError(new BackgroundIoErrorArgs("Could not determine CSV files to import.  They either don't exist or the input is ambiguous", (int) BackgroundIoErrorIdentifiers.InvalidInputFile));
                return;
            }

            // File names are compared case-insensitively, so "OBJECTTYPES.CSV" still matches the
            // exporter's name.
            var isObjectTypeFile = files.Any(file =>
                                                 {
                                                     var f = Path.GetFileName(file);
                                                     return f != null && f.ToLower().Equals(CatalogCsvExporter.ObjectTypeFilename.ToLower());
                                                 });
            if (isObjectTypeFile)
            {
                ImportObjectTypesFile = true;
            }

            // With two files, the object types file is imported first and the other file becomes
            // the parts file.
            if (files.Length == 2)
            {
                if (!isObjectTypeFile)
                {
                    ReportError(new BackgroundIoErrorArgs("Could not determine CSV files to import.  Multiple csv files found", (int) BackgroundIoErrorIdentifiers.InvalidInputFile));
                    return;
                }

                // The object types file is skipped here, and the first other name found is taken
                // as Filename.
                foreach (var file in files)
                {
                    var f = Path.GetFileName(file);
                    if (string.IsNullOrWhiteSpace(f))
                    {
                        ReportError(new BackgroundIoErrorArgs("Could not determine CSV files to import.  Multiple csv files found", (int) BackgroundIoErrorIdentifiers.InvalidInputFile));
                        return;
                    }
                    if (!f.ToLower().Equals(CatalogCsvExporter.ObjectTypeFilename.ToLower()))
                    {
                        Filename = f;
                        ImportObjectsFile = true;
                        break;
                    }
                }
            }
            else if (files.Length == 1)
            {
                // A single file is either the object types file alone or the parts file alone, and
                // the flags are set to match.
                if (isObjectTypeFile)
                {
                    ImportObjectTypesFile = true;
                    ImportObjectsFile = false;
                }
                else
                {
                    ImportObjectTypesFile = false;
                    ImportObjectsFile = true;
                    Filename = Path.GetFileName(files[0]);
                }

            }

            // Guards against flags left on by the constructor while no parts file name was found.
            if (ImportObjectsFile && string.IsNullOrWhiteSpace(Filename))
            {
                ReportError(new BackgroundIoErrorArgs("Could not determine CSV file to import.", (int) BackgroundIoErrorIdentifiers.InvalidInputFile));
                return;
            }

            // Runs synchronously. DoInBackground is the background path to the same method.
            Import();
        }

        /// <summary>
        /// Background entry point; the importer's settings must already be in place.
        /// </summary>
        protected override void DoInBackground(BackgroundIoArgs e)
        {
            Import();
        }

        /// <summary>
        /// Runs the whole import: an optional wipe of the catalog, then the object types file, then
        /// the parts file, then final progress and status. Each file is read from a copy prefixed
        /// with "." in the same folder, and the copy is deleted in a finally block even when
        /// reading throws an IOException.
        /// </summary>
        void Import()
        {
            // Progress starts at 0 and is later driven by the CSV parser, by row counts and by
            // LoopArgs before the final 100.
            ReportProgress(0);

            var filePath = Path.Combine(DirectoryName, Filename);
            // Overwrite deletes every existing part type before anything is read, but only when
            // the files to import exist. If cancellation arrives partway through, the method
            // returns with only some types deleted and nothing imported.
            if (Overwrite && (!ImportObjectTypesFile || File.Exists(Path.Combine(DirectoryName, ObjectTypesFileName))) && (!ImportObjectsFile || File.Exists(filePath)))
            {
                ReportStatus("Removing existing data");
                foreach (CatalogFeatureType partType in _catalog.GetListOfPartTypes())
                {
                    if (CancelPending)
                    {
                        return;
                    }
                    _catalog.Delete(partType);
                }
            }
            // The start time for the elapsed seconds in the final status, such as "Import complete
            // (3.2 sec)".
            var now = DateTime.Now;

            // Both files are checked for existence before any reading, so a missing parts file
            // stops the run before the object types are imported.
            if (ImportObjectTypesFile)
            {
                var otFilePath = Path.Combine(DirectoryName, ObjectTypesFileName);
                if (!File.Exists(otFilePath))
                {
                    ReportError(new BackgroundIoErrorArgs("Could not find the csv file " + otFilePath, (int)BackgroundIoErrorIdentifiers.InputReadFailure));
                    return;
                }

                if (ImportObjectsFile && !File.Exists(filePath))
                {
                    ReportError(new BackgroundIoErrorArgs("Could not find the csv file " + filePath, (int)BackgroundIoErrorIdentifiers.InputReadFailure));
                    return;
                }

                // Any leftover copy is deleted first because File.Copy without the overwrite flag
                // throws when the target already exists.
                var otCopyPath = Path.Combine(DirectoryName, "." + ObjectTypesFileName);
                if (File.Exists(otCopyPath))
                {
                    File.Delete(otCopyPath);
                }
                File.Copy(otFilePath, otCopyPath);
                try
                {
                    using (var inputStream = new StreamReader(otCopyPath))
                    {
                        ImportObjectTypes(inputStream);
                    }
                }
                catch (IOException ex)
                {
                    ReportError(new BackgroundIoErrorArgs(ex.Message, ex, (int)BackgroundIoErrorIdentifiers.InputReadFailure));
                }
                finally
                {
                    // The copy is removed on both success and failure. An exception other than
                    // IOException still propagates after this cleanup.
                    File.Delete(otCopyPath);
                }
            }

            // Unlike the object types branch, this branch does not check the source file here;
            // File.Copy throws if it is missing.
            if (ImportObjectsFile)
            {
                var copyPath = Path.Combine(DirectoryName, "." + Filename);
                if (File.Exists(copyPath))
                {
                    File.Delete(copyPath);
                }
                File.Copy(filePath, copyPath);

                try
                {
                    using (var inputStream = new StreamReader(copyPath))
                    {
                        ImportCatalogFromCsv(inputStream);
                    }
                }
                catch (IOException ex)
                {
                    ReportError(new BackgroundIoErrorArgs(ex.Message, ex, (int)BackgroundIoErrorIdentifiers.InputReadFailure));
                }
                finally
                {
                    File.Delete(copyPath);
                }
            }
            // Reported even after a read error or a cancellation inside the import methods,
            // because those paths return normally.
            ReportProgress(100);
            
            TimeSpan span = DateTime.Now - now;
            var elapsedSeconds = span.TotalSeconds.ToString("0.#");

            // Chooses the final status from the Errors collection that ReportError fills during
            // the run.
            if (Errors != null && Errors.Count > 0)
            {
                ReportStatus("Completed with errors");
            }
            else
            {
                ReportStatus("Import complete (" + elapsedSeconds + " sec)");
            }
            // Clearing the cache keeps parts from this run out of the next run's duplicate checks.
            _partsByPartType.Clear();
        }

        /// <summary>
        /// Reads the object types file. Parse errors are reported and do not stop the run; the
        /// header must start with "Object Type" and "Geometry" and have at least three columns.
        /// Each non-empty row creates or updates one part type through SaveObjectTypeToCatalog.
        /// </summary>
        public void ImportObjectTypes(StreamReader inputStream)
        {
            //Validate input
            if (inputStream == null)
            {
                ReportError(new BackgroundIoErrorArgs("Could not determine CSV import stream", (int) BackgroundIoErrorIdentifiers.InputReadFailure));
                return;
            }

            // The parser's progress is scaled into 0–25% by OnCsvImportProgressChanged.
            var csvImporter = new CsvImporter(inputStream);
            csvImporter.ProgressChanged += OnCsvImportProgressChanged;
            ReportStatus("Beginning import " + ObjectTypesFileName);
            var payload = csvImporter.ExtractCsvPayload();
            // Each parse error is reported with the first line number it lists. Rows the parser
            // did return are still processed.
            if (payload.ParseErrors != null)
            {
                foreach (CsvParseError csvParseError in payload.ParseErrors)
                {
                    ReportError(new BackgroundIoErrorArgs("CSV parse error line " + csvParseError.LineNumbers[0] + ": " + csvParseError.Message, (int) BackgroundIoErrorIdentifiers.GeneralError));
                }
            }

            if (payload.CsvPayload.Header == null || payload.CsvPayload.Header.Count < 3)
            {
                ReportError(new BackgroundIoErrorArgs("Invalid header in csv file", (int) BackgroundIoErrorIdentifiers.InvalidInputData));
                return;
            }

            // Make sure the header has the proper structure
            if (payload.CsvPayload.Header[0].ToLower().Trim() != "Object Type".ToLower() ||
                payload.CsvPayload.Header[1].ToLower().Trim() != "Geometry".ToLower())
            {
                // Only the first two header cells are checked here, after trimming and lowering;
                // the other columns are matched later by exact name.
                ReportError(new BackgroundIoErrorArgs("The csv file does not conform to the requirements of a " + Resources.ProductName+ " catalog csv file", (int) BackgroundIoErrorIdentifiers.InvalidInputData));
                return;
            }

            // The last cancellation point before rows are written; after this the loop has no
            // cancellation check.
            if (CancelPending)
            {
                return;
            }

            //Initial status update is 25%
            ReportProgress(25);

            // Count of data rows, used to scale progress. rowNumber starts at 2, so with 10 rows
            // the first saved row reports 2/10*100/1.5+25 ≈ 38.
            var count = payload.CsvPayload.Data.Count;
            var rowNumber = 2;  //Top of the spreadsheet is one + header+ 0 based list = 2
            foreach (IList<string> values in payload.CsvPayload.Data)
            {
                // Copies of the row and header are passed on, so changes made later cannot reach
                // the parsed payload.
                var data = new List<string>(values);
                var header = new List<string>(payload.CsvPayload.Header);

                //Empty column,
                bool hasData = data.Any(field => !String.IsNullOrEmpty(field));
                
                // A row whose cells are all empty is reported as a status and not as an error, and
                // the row counter still advances.
                if (!hasData)
                {
                    ReportStatus("No data on line " + rowNumber);
                    rowNumber++;
                    continue;
                }

                // Each row is saved on its own, so a bad row is reported and skipped without
                // stopping the rest.
                SaveObjectTypeToCatalog(data, header, rowNumber);
                
                //Second status update is 75%
                ReportProgress((int)((((double)rowNumber / count * 100) / 1.5) + 25));
                rowNumber++;
            }
            ReportStatus("Completed " + Resources.MapObjectClassDisplayIdentifierLower + " file import");
        }

        /// <summary>
        /// Turns one object types row into a part type and its symbol settings. Columns 0 and 1
        /// give the name and geometry, and the other headers are matched by exact, case-sensitive
        /// name. Unknown headers become F: fields, S: fields or categories. A new type is added to
        /// the catalog before its columns are read, so category helpers can modify it, and its
        /// settings are stored at the end.
        /// </summary>
        void SaveObjectTypeToCatalog(List<string> row, List<string> header, int lineNumber)
        {
            // A row with more cells than the header has columns has no header name for its extra
            // cells, so it is rejected.
            if (row.Count > header.Count)
            {
                ReportError(new BackgroundIoErrorArgs("Invalid row on line " + lineNumber, (int)BackgroundIoErrorIdentifiers.GeneralError));
                return;
            }

            // Geometry text other than point, line or polygon gives GeometryType.Null, which
            // rejects the row.
            CatalogFeatureType currentFeatureType = StringToPartType(row[0], row[1]);
            if (currentFeatureType.GeometryType == GeometryType.Null)
            {
                ReportError(new BackgroundIoErrorArgs("Line " + lineNumber + ": Could not determine Geometry Type", (int)BackgroundIoErrorIdentifiers.GeneralError));
                return;
            }

            // An existing type is reloaded from the catalog, so its stored browser categories and
            // settings key are kept and updated, not replaced.
            bool isNew = false;
            if (_catalog.DoesPartTypeExist(currentFeatureType.Name))
            {
                currentFeatureType = _catalog.GetPartType(currentFeatureType.Name);
            }
            else
            {
                isNew = true;
                _catalog.Add(currentFeatureType);

            }

            // A new type gets fresh settings. An existing type reuses its stored settings, or
            // fresh ones when its key finds nothing.
            var columnNumber = 0;
            SymbolSettings settings;
            if (isNew)
            {
                settings = SymbolSettings.New();
            }
            else
            {
                settings = _catalog.GetSymbolSettings(currentFeatureType.SymbolSettingsKey) ?? SymbolSettings.New();
            }

            // columnNumber moves in step with the header, so each header name pairs with the cell
            // at the same index.
            foreach (var headerValue in header)
            {
                // A blank cell changes nothing, so an existing type keeps its old value for that
                // column.
                if (String.IsNullOrWhiteSpace(row[columnNumber]))
                {
                    columnNumber++;
                    continue;
                }

                // Case-sensitive match: "bordercolor" is not a known column and falls to the
                // default branch as a category.
                switch (headerValue)
                {
                    case "Object Type":
                        break;

                    case "Geometry":
                        break;

                    // A browser category is set only if neither of the other two slots already
                    // holds the same name. If BrowserCategory2 is "Size", a "Size" cell here is
                    // ignored.
                    case "BrowserCategory1":
                        if (currentFeatureType.BrowserCategory2 != row[columnNumber] &&
                            currentFeatureType.BrowserCategory3 != row[columnNumber])
                        {
                            currentFeatureType.BrowserCategory1 = row[columnNumber];
                        }
                        break;

                    case "BrowserCategory2":
                        if (currentFeatureType.BrowserCategory1 != row[columnNumber] &&
                            currentFeatureType.BrowserCategory3 != row[columnNumber])
                        {
                            currentFeatureType.BrowserCategory2 = row[columnNumber];
                        }
                        break;

                    case "BrowserCategory3":
                        if (currentFeatureType.BrowserCategory1 != row[columnNumber] &&
                            currentFeatureType.BrowserCategory2 != row[columnNumber])
                        {
                            currentFeatureType.BrowserCategory3 = row[columnNumber];
                        }
                        break;

                    case "BorderColor":
                        settings.BorderColor = row[columnNumber];
                        break;

                    case "BorderThickness":
                        int bordThick;
                        if (Int32.TryParse(row[columnNumber], out bordThick))
                        {
                            settings.BorderThickness = bordThick;
                        }
                        break;

                    // The cell is a file path relative to DirectoryName. The symbol type becomes
                    // Custom even when GetStorableImageFromFilepath returns null.
                    case "CustomImage":
                        var image = GetStorableImageFromFilepath(row[columnNumber]);
                        settings.UserDefinedImage = image;
                        settings.SymbolType=SymbolType.Custom;
                        break;

                    case "Fill":
                        settings.Fill = row[columnNumber];
                        break;

                    case "IconIndex":
                        int icon;
                        if (Int32.TryParse(row[columnNumber], out icon))
                        {
                            settings.IconIndex = icon;
                        }
                        else
                        {
                            ReportError(new BackgroundIoErrorArgs("Could not determine icon index for " + currentFeatureType.Name,(int)BackgroundIoErrorIdentifiers.GeneralError));
                        }
                        break;

                    // Text that is not a SimpleSymbolType name falls back by keyword: "Large
                    // square" gives Square, and any other text gives Circle.
                    case "SimpleSymbolType":
                        SimpleSymbolType simpleType;
                        if (Enum.TryParse(row[columnNumber], out simpleType))
                        {
                            settings.SimpleSymbolType = simpleType;
                        }
                        else
                        {
                            settings.SimpleSymbolType = row[columnNumber].ToLower().Contains("square") ? SimpleSymbolType.Square : SimpleSymbolType.Circle;
                        }
                        break;

                    // Text that Enum.TryParse does not accept as an IconSize is read as an integer
                    // and placed in a size band; text that is neither is reported as an error.
                    case "SymbolSize":
                        IconSize symbolSize;
                        if (Enum.TryParse(row[columnNumber], out symbolSize))
                        {
                            settings.SymbolSize = symbolSize;
                        }
                        else
                        {
                            int size;
                            if (Int32.TryParse(row[columnNumber], out size))
                            {
                                if (size <= 10)
                                {
                                    settings.SymbolSize = IconSize.Size10X10;
                                }
                                else if (size <= 16)
                                {
                                    settings.SymbolSize = IconSize.Size10X10;
                                }
                                else if (size <= 24)
                                {
                                    settings.SymbolSize = IconSize.Size24X24;
                                }
                                else
                                {
                                    settings.SymbolSize = IconSize.Size48X48;
                                }
                            }
                            else
                            {
                                ReportError(new BackgroundIoErrorArgs("Could not determine symbol size for " + currentFeatureType.Name, (int)BackgroundIoErrorIdentifiers.GeneralError)); 
                            }
                        }
                        break;

                    // Fallback keywords are checked in order, so "Custom icon" gives Custom, "My
                    // icon" gives Icon, and anything else gives Simple.
                    case "SymbolType":
                        SymbolType symbolType;
                        if (Enum.TryParse(row[columnNumber], out symbolType))
                        {
                            settings.SymbolType = symbolType;
                        }
                        else
                        {
                            if (row[columnNumber].ToLower().Contains("custom"))
                            {
                                settings.SymbolType = SymbolType.Custom;
                            }
                            else if (row[columnNumber].ToLower().Contains("icon"))
                            {
                                settings.SymbolType = SymbolType.Icon;
                            }
                            else
                            {
                                settings.SymbolType = SymbolType.Simple;
                            }
                        }
                        break;

                    // An unparsable value is reported and the previous transparency is kept.
                    case "Transparency":
                        int transparency;
                        if (Int32.TryParse(row[columnNumber], out transparency))
                        {
                            settings.Transparency = transparency;
                        }
                        else
                        {
                            ReportError(new BackgroundIoErrorArgs("Could not determine transparency for " + currentFeatureType.Name, (int)BackgroundIoErrorIdentifiers.GeneralError));
                        }
                        break;
                    // Any other header is a field or a category. The prefix is taken only when the
                    // header is longer than two characters, and every "F:" and "S:" is removed
                    // from the name, so "F:Depth" becomes "Depth".
                    default:
                        string fieldStart = string.Empty;
                        if (headerValue.Length>2)
                        {
                            fieldStart = headerValue.Substring(0, 2);
                        }
                        string fieldName = headerValue.Replace(FIELD_DELIMITER, string.Empty);
                        fieldName = fieldName.Replace(SELECTABLE_FIELD_DELIMTER, string.Empty);

                        // "F:" columns create typed fields, "S:" columns create pick lists, and
                        // any other header becomes a string category for this type.
                        switch (fieldStart)
                        {
                            case FIELD_DELIMITER:
                                {
                                    AddInFieldAttribute(fieldName, row[columnNumber], currentFeatureType);
                                    break;
                                }
                            case SELECTABLE_FIELD_DELIMTER:
                                {
                                    AddSelectableInFieldAttribute(fieldName,row[columnNumber], currentFeatureType);
                                    break;
                                }
                            default:
                                {
                                    AddNewCatalogCategory(fieldName, currentFeatureType);
                                    break;
                                }
                        }
                        break;
                }
                columnNumber++;
            }

            // New settings must be stored before their key is copied onto the type, which is then
            // saved. Existing records are modified in place.
            if (isNew)
            {
                _catalog.Add(settings);
                currentFeatureType.SymbolSettingsKey = settings.Key;
                currentFeatureType.Save(_catalog);
            }
            else
            {
                _catalog.Modify(settings);
                _catalog.Modify(currentFeatureType);
            }
        }

        /// <summary>
        /// Creates a user-entered field named by the header minus "F:", typed from the cell:
        /// "decimal" gives Double and "date" gives DateTime. A field that already exists for the
        /// type keeps its original data type.
        /// </summary>
        void AddInFieldAttribute(string fieldName, string fieldValue, CatalogFeatureType currentFeatureType)
        {
            AttributeDataType? additionalInfoFieldDataType = GetDataTypeFromString(fieldValue.ToLower().Trim());
            fieldName = fieldName.Replace(FIELD_DELIMITER, string.Empty);
            if (!_catalog.DoesAdditionalInfoFieldExist(currentFeatureType.Name, fieldName) && additionalInfoFieldDataType.HasValue)
            {
                _catalog.Add(new InFieldAttribute(fieldName, currentFeatureType.Name, additionalInfoFieldDataType.Value, AttributeType.UserEntered));
            }
        }

        /// <summary>
        /// Splits a comma-separated string into trimmed values, skipping any value that
        /// CaseInsensativeContains reports as already present. The check uses the untrimmed text,
        /// while the stored value is trimmed. An empty input returns an empty list, and a trailing
        /// comma adds nothing.
        /// </summary>
        List<string> GetSelectableValuesFromString(string selectableValuesString)
        {
            var stringBuilder = new StringBuilder();
            var vals = new List<string>();
            foreach (var c in selectableValuesString)
            {
                if (c == SELECTABLE_FIELD_VALUE_DELIMITER)
                {
                    if (!vals.CaseInsensativeContains(stringBuilder.ToString()))
                    {
                        vals.Add(stringBuilder.ToString().Trim());
                    }
                    stringBuilder.Clear();
                    continue;
                }

                stringBuilder.Append(c);
            }

            // The text after the last comma is added only when it is not empty.
            if (stringBuilder.Length != 0)
            {
                if (!vals.CaseInsensativeContains(stringBuilder.ToString()))
                {
                    vals.Add(stringBuilder.ToString().Trim());
                }
            }
            return vals;
        }

        /// <summary>
        /// Import the catalog from the csv file
        /// </summary>
        /// <param name="inputStream"></param>
        public void ImportCatalogFromCsv(StreamReader inputStream)
        {
            //Validate input
            if (inputStream == null)
            {
                // A null stream is reported, not thrown, so the caller's status reporting still
                // runs.
                ReportError(new BackgroundIoErrorArgs("Could not determine CSV import stream", (int)BackgroundIoErrorIdentifiers.InputReadFailure));
                return;
            }

            // Reads the parts file. The header is checked more loosely than in the object types
            // file, rows are grouped by the first column, and the groups are imported in parallel.
            // Catalog timestamps are deferred for the whole loop.
            var csvImporter = new CsvImporter(inputStream);
            csvImporter.ProgressChanged += OnCsvImportProgressChanged;
            ReportStatus("Reading " + Filename);
            var payload = csvImporter.ExtractCsvPayload();
            if (payload.ParseErrors != null)
            {
                foreach (var csvParseError in payload.ParseErrors)
                {
                    ReportError(new BackgroundIoErrorArgs("CSV parse error line " + csvParseError.LineNumbers[0] + ": " + csvParseError.Message, (int)BackgroundIoErrorIdentifiers.GeneralError));
                }
            }

            // Fewer than three columns means no category data, so the file is rejected.
            if (payload.CsvPayload.Header == null || payload.CsvPayload.Header.Count < 3)
            {
                ReportError(new BackgroundIoErrorArgs("Invalid header in csv file.  A minimum of 3 columns is required.", (int)BackgroundIoErrorIdentifiers.InvalidInputData));
                return;
            }

            // Make sure the header has the proper structure
            var objType = payload.CsvPayload.Header[0].ToLower().Trim();
            // Column 1 passes as "object type", "part type", or any header containing the
            // product's object identifiers or "type". Column 2 only has to contain "geometry".
            var geom = payload.CsvPayload.Header[1].ToLower().Trim();
            if (objType != "Object Type".ToLower() && objType != PART_TYPE_HEADER)
            {
                if (!objType.Contains(Resources.MapObjectClassDisplayIdentifierLower) &&
                    !objType.Contains(Resources.MapObjectIdentifierLower) &&
                    !objType.Contains("type"))
                {
                    ReportError(new BackgroundIoErrorArgs("Invalid header.  Column 1 does not appear to match Object Type", (int) BackgroundIoErrorIdentifiers.InvalidInputFile));
                    return;
                }
            }

            if (geom != "Geometry".ToLower() && !geom.Contains("Geometry".ToLower()))
            {
                ReportError(new BackgroundIoErrorArgs("Invalid header.  Column 2 must be Geometry", (int) BackgroundIoErrorIdentifiers.InvalidInputFile));
                return;
            }

            if (CancelPending)
            {
                return;
            }

            //Initialize importer
            ReportProgress(25);
            // Grouping uses an exact, case-sensitive key, so "Valve" and "valve" become separate
            // groups and are imported as separate part types.
            var objectTypeData = new Dictionary<string, ObjectTypeCsvData>();
            foreach(IList<string> line in payload.CsvPayload.Data)
            {
                ObjectTypeCsvData data;
                if(!objectTypeData.TryGetValue(line[0],out data))
                {
                    data = new ObjectTypeCsvData(line[0]);
                    data.ObjectTypeData.Add(line);
                    objectTypeData.Add(line[0],data);
                }
                else
                {
                    data.ObjectTypeData.Add(line);
                }
            }

            // Every parallel task gets this same LoopArgs instance, so the completed-row count and
            // progress are shared across threads.
            var loopArg = new LoopArgs(payload.CsvPayload.Data.Count, new List<string>(payload.CsvPayload.Header), ReportProgress);
            
            ReportStatus("Beginning import of " + Resources.MapObjectIdentifierPluralLower + " into catalog");
            try
            {
                // DeferTimeStamp is reset in finally, so an exception inside the loop cannot leave
                // timestamps deferred.
                _catalog.DeferTimeStamp = true;
                // Each object type's rows run on one task, in file order, while different object
                // types may run at the same time. The empty final delegate does nothing per task.
                Parallel.ForEach(objectTypeData.Values,
                                 () => loopArg,
                                 AddObjectTypeToCatalog,
                                 args =>
                                     {
                                     });
            }
            finally
            {
                _catalog.DeferTimeStamp = false;
            }
        }

        /// <summary>
        /// Imports every row of one object type in order and counts the rows that AddPartToCatalog
        /// skips as duplicates. After each row it bumps the shared counter, which reports overall
        /// progress. A cancellation check before each row ends the group early.
        /// </summary>
        LoopArgs AddObjectTypeToCatalog(ObjectTypeCsvData rawData, ParallelLoopState state, LoopArgs args)
        {
            var nonImportedCount = 0;
            foreach (List<string> objectValue in rawData.ObjectTypeData)
            {
                if(CancelPending)
                {
                    return args;
                }
                // AddPartToCatalog returns true only for a row skipped as a duplicate.
                if (AddPartToCatalog(objectValue, args.Header))
                {
                    nonImportedCount++;
                }
                args.SubTotalComplete += 1;
            }

            if(nonImportedCount > 0)
            {
                ReportStatus(rawData.ObjectTypeName + " contained " + nonImportedCount + " duplicate " + Resources.MapObjectIdentifierPluralLower);
            }

            // Rows not skipped as duplicates: with 12 rows and 2 duplicates the status reads
            // "Imported Valve (10)".
            int count = rawData.ObjectTypeData.Count - nonImportedCount;
            ReportStatus("Imported " + rawData.ObjectTypeName + " (" + count + ")");
            return args;
        }

        /// <summary>
        /// Scales the CSV parser's progress: 100% parsed is reported as 25%.
        /// </summary>
        void OnCsvImportProgressChanged(object sender, ProgressEventArgs e)
        {
            ReportProgress((int)(e.ProgressPercent / _csvImportProgressFactor));
        }

        /// <summary>
        /// Builds an unsaved part type in this catalog from a name and geometry text. The geometry
        /// text is trimmed and compared case-insensitively, so "Polygon " matches; "line" maps to
        /// Polyline, and any other text gives GeometryType.Null.
        /// </summary>
        CatalogFeatureType StringToPartType(string partType, string geometry)
        {
            Guid catalogId = _catalog.GetCatalogId();
            switch (geometry.ToLower().Trim())
            {
                case "point":
                    {
                        return new CatalogFeatureType(partType, GeometryType.Point, catalogId);
                    }
                case "line":
                    {
                        return new CatalogFeatureType(partType, GeometryType.Polyline, catalogId);
                    }
                case "polygon":
                    {
                        return new CatalogFeatureType(partType, GeometryType.Polygon, catalogId);
                    }
                default:
                    {
                        return new CatalogFeatureType(partType, GeometryType.Null, catalogId);
                    }
            }
        }

        /// <summary>
        /// Adds one parts-file row as a new CatalogFeature. It creates the part type if needed,
        /// optionally skips duplicates, then walks columns 2 onward to add fields, symbol settings
        /// and category values. It returns true only when the row was skipped as a duplicate; an
        /// empty row or unknown geometry is reported and returns false.
        /// </summary>
        bool AddPartToCatalog(List<string> row, List<string> headerRow)
        {
            //Empty column,
            bool hasData = row.Any(field => !String.IsNullOrEmpty(field));
            if (!hasData)
            {
                ReportError(new BackgroundIoErrorArgs("Failed to import row because it was empty", (int)BackgroundIoErrorIdentifiers.GeneralError));
                return false;
            }

            var currentFeatureType = StringToPartType(row[0], row[1]);
            if (currentFeatureType.GeometryType == GeometryType.Null)
            {
                ReportError(new BackgroundIoErrorArgs("Could not determine Geometry Type for " + currentFeatureType.Name, (int) BackgroundIoErrorIdentifiers.GeneralError));
                return false;
            }

            // The duplicate check runs only for a type that already existed, since a type created
            // for this row has no parts to match.
            if (!_catalog.DoesPartTypeExist(currentFeatureType.Name))
            {
                ReportStatus("Creating part type " + currentFeatureType.Name);
                _catalog.Add(currentFeatureType);
            }
            else
            {
                // Both ranges start at index 2 so values and names line up without the type and
                // geometry columns, and both use the row's length.
                if (CheckForDuplicates && DoesPartExist(row.GetRange(2,row.Count-2), headerRow.GetRange(2, row.Count - 2), currentFeatureType.Name))
                {
                    return true;
                }
                currentFeatureType = _catalog.GetPartType(currentFeatureType.Name);
            }

            // The part is added before its category values, because each CatalogAttributeValue
            // refers to newPart.Key.
            var newPart = new CatalogFeature(currentFeatureType, Key.Empty);
            _catalog.Add(newPart);

            // Columns are handled by header prefix. F: and S: fields are created once per type,
            // whatever the row; blank category cells are skipped.
            for (var x = 2; x < row.Count; x++)
            {
                // The full header, such as "F:Depth", is passed on, and AddInFieldAttribute
                // removes the prefix itself.
                if (headerRow[x].Count() > 1 && headerRow[x].Substring(0, 2) == FIELD_DELIMITER)
                {
                    AddInFieldAttribute(headerRow[x], row[x], currentFeatureType);
                }
                else if (headerRow[x].Count() > 1 && headerRow[x].Substring(0, 2) == SELECTABLE_FIELD_DELIMTER)
                {
                    AddSelectableInFieldAttribute(headerRow[x].Substring(2), row[x], currentFeatureType);
                }
                else if (headerRow[x] == ICON_DELIMITER)
                {
                    // A non-empty I: cell updates the type's symbol. A blank cell only gives the
                    // type default settings when it has none yet.
                    if (!String.IsNullOrWhiteSpace(row[x]))
                    {
                        UpdateSymbolSettingsForPartType(ref currentFeatureType, row[x]);
                        _catalog.Modify(currentFeatureType);
                    }
                    else if (currentFeatureType.SymbolSettingsKey == Key.Empty)
                    {
                        var settings = SymbolSettings.New();
                        _catalog.Add(settings);
                        currentFeatureType.SymbolSettingsKey = settings.Key;
                        _catalog.Modify(currentFeatureType);
                    }
                }
                else if (row[x].Length > 0)
                {
                    // Creates the category for the type if needed. A null key means the header is
                    // a reserved tag and the value is not stored.
                    var catKey = AddNewCatalogCategory(headerRow[x], currentFeatureType);
                    if (catKey != null)
                    {
                        _catalog.Add(new CatalogAttributeValue(catKey, newPart.Key, row[x]));
                    }
                    else
                    {
                        ReportError(new BackgroundIoErrorArgs("Cannot create "+Resources.MapObjectIdentifierLower+" with category name [" + headerRow[x] + "] because it is a reserved name.", (int) BackgroundIoErrorIdentifiers.InvalidInputFile));
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Creates a pick-list field and its values once per type. A field name that already exists
        /// is left as it is, and a field with no values is deleted straight after it is added.
        /// </summary>
        void AddSelectableInFieldAttribute(string fieldName, string selectableValuesString, CatalogFeatureType currentFeatureType)
        {
            // The name loses every "S:" and is then shortened by TrimToSafeLength, so lookups must
            // use this final name.
            fieldName =ExtensionMethods.TrimToSafeLength(fieldName.Replace(SELECTABLE_FIELD_DELIMTER, string.Empty));

            if (_catalog.DoesAdditionalInfoFieldExist(currentFeatureType.Name, fieldName))
            {
                return;
            }
            _catalog.Add(new SelectableInFieldAttribute(fieldName, currentFeatureType.Name));
            // The field is read back from the catalog, since the values are saved through the
            // stored instance and not through the one just created.
            var storedInFieldAttribute = _catalog.GetAdditionalInfoFields(currentFeatureType.Name).FirstOrDefault(field => field.FieldName == fieldName && field is SelectableInFieldAttribute) as SelectableInFieldAttribute;
            var columnValues = GetSelectableValuesFromString(selectableValuesString);

            if (storedInFieldAttribute != null && columnValues.Count > 0)
            {
                storedInFieldAttribute.Save(_catalog, columnValues);
            }
            else if (storedInFieldAttribute != null)
            {
                // An empty cell gives no choices, so the new field is removed and the type gets no
                // empty pick list.
                _catalog.Delete(storedInFieldAttribute);
            }
        }

        /// <summary>
        /// Maps a type word to a data type, ignoring case and spaces: "number" and "int" give Int,
        /// "dec", "decimal", "double" and "float" give Double, "date", "time" and "datetime" give
        /// DateTime, and anything else gives String.
        /// </summary>
        AttributeDataType? GetDataTypeFromString(string row)
        {
            switch (row.ToLower().Trim())
            {
                case "number":
                    {
                        return AttributeDataType.Int;
                    }

                case "int":
                    {
                        return AttributeDataType.Int;
                    }

                case "dec":
                    {
                        return AttributeDataType.Double;
                    }

                case "decimal":
                    {
                        return AttributeDataType.Double;
                    }

                case "double":
                    {
                        return AttributeDataType.Double;
                    }

                case "float":
                    {
                        return AttributeDataType.Double;
                    }

                case "date":
                    {
                        return AttributeDataType.DateTime;
                    }

                case "time":
                    {
                        return AttributeDataType.DateTime;
                    }

                case "datetime":
                    {
                        return AttributeDataType.DateTime;
                    }

                default:
                    {
                        return AttributeDataType.String;
                    }
            }
        }

        /// <summary>
        /// Returns true when an equal set of category values already exists for the type, either in
        /// the catalog or earlier in this import. A part that is not found is added to the cache,
        /// so a later identical row counts as a duplicate. Any exception is reported as a warning
        /// and returns false, so the row is imported.
        /// </summary>
        public bool DoesPartExist(List<string> partToAddCategoryValues, List<string> partToAddCategoryNames, string partTypeName)
        {
            try
            {
                // The names and values must line up index by index; a mismatch throws and lands in
                // the catch below.
                if (partToAddCategoryNames.Count != partToAddCategoryValues.Count)
                {
                    throw new CsvParseException("Header row does not match the values provided when check for part existance");
                }

                // Two columns with the same category name make Dictionary.Add throw, which is
                // reported as a warning.
                var partCategoryValues = new Dictionary<string, string>();
                // Reserved data tags are not part of a part's identity, so they are left out of
                // the comparison, as are blank cells and field, pick-list and icon columns, which
                // are never stored as category values.
                for (int i = 0; i < partToAddCategoryNames.Count; i++)
                {
                    if (!ReservedAttributes.IsReservedDataTag(partToAddCategoryNames[i]) &&
                        partToAddCategoryValues[i].Length > 0 &&
                        partToAddCategoryNames[i] != ICON_DELIMITER &&
                        !partToAddCategoryNames[i].StartsWith(FIELD_DELIMITER, StringComparison.Ordinal) &&
                        !partToAddCategoryNames[i].StartsWith(SELECTABLE_FIELD_DELIMTER, StringComparison.Ordinal))
                    {
                        partCategoryValues.Add(partToAddCategoryNames[i], partToAddCategoryValues[i]);
                    }
                }
                // The cache stores parts as ImportPart, which compares category names and values
                // rather than references.
                var part = new ImportPart(partCategoryValues);

                List<ImportPart> values;
                bool found;
                // The lock guards only the dictionary lookup and store.
                lock (_partsByPartType)
                {
                    found = _partsByPartType.TryGetValue(partTypeName, out values);
                }
                if (found)
                {
                    if (values.Contains(part))
                    {
                        return true;
                    }
                    values.Add(part);
                    return false;
                }
                // On the first check for a type, all its stored parts are loaded with their
                // category values, keyed by category name, so later rows compare against memory
                // and not the catalog.
                var existingParts = _catalog.GetListOfParts(partTypeName);
                values = existingParts.Select(existingPart => _catalog.GetCategoryValues(existingPart).ToDictionary(x=>x.CatalogAttributeKey.CategoryName,x=>x.Value))
                                      .Select(existingCategoryValues => new ImportPart(existingCategoryValues))
                                      .ToList();

                if (values.Contains(part))
                {
                    return true;
                }
                values.Add(part);
                // The loaded list, with the new part added, is stored for the rest of the import.
                lock (_partsByPartType)
                {
                    _partsByPartType[partTypeName] = values;
                }

                return false;
            }
            catch (Exception ex)
            {
                // A failed check counts as "not a duplicate", so the row is still imported.
                ReportError(new BackgroundIoErrorArgs("Could not determine if part in " + partTypeName + " exists", ex, (int) BackgroundIoErrorIdentifiers.GeneralWarning));
                return false;
            }
        }

        /// <summary>
        /// Applies an I: cell to the type's symbol settings. An integer below 157 picks an icon
        /// with a random fill and a black border; text holding XML markers is parsed as XML;
        /// anything else is taken as an image file path. New settings are added and existing ones
        /// modified, and the type's key is pointed at them; the caller then saves the type.
        /// </summary>
        private void UpdateSymbolSettingsForPartType(ref CatalogFeatureType currentFeatureType, string iconToFind)
        {
            if (String.IsNullOrWhiteSpace(iconToFind))
            {
                return;
            }

            int indexToFind;

            // Settings the key does not find are created here with the constructor and added
            // later, so only the key link is new.
            var iconSettings = _catalog.GetSymbolSettings(currentFeatureType.SymbolSettingsKey);
            bool isNew = false;
            if (iconSettings == null)
            {
                isNew = true;
                iconSettings = new SymbolSettings();
            }

            // An integer of 157 or more fails this test and, holding no XML markers, is tried as
            // an image file name.
            if (Int32.TryParse(iconToFind, out indexToFind) && indexToFind < 157)
            {
                iconSettings.SymbolType = SymbolType.Icon;
                iconSettings.IconIndex = indexToFind;
                iconSettings.Fill = ColorHelper.GetRandomColorAsHexString();
                iconSettings.BorderColor = "#000000";
                if (isNew)
                {
                    _catalog.Add(iconSettings);
                }
                else
                {
                    ReportStatus("Updating symbol settings for " + currentFeatureType.Name);
                    _catalog.Modify(iconSettings);
                }
                currentFeatureType.SymbolSettingsKey = iconSettings.Key;
            }
            else if (iconToFind.Contains("<?xml") || 
                iconToFind.Contains("</SymbolSettings>") || 
                iconToFind.Contains("CustomImage"))
            {
                // XML that fails to load or parse is reported, and the type's settings key is left
                // unchanged.
                try
                {
                    // Text holding "CustomImage" is read as an image description, even if it also
                    // looks like a SymbolSettings document.
                    if (iconToFind.Contains("CustomImage"))
                    {
                        LoadCustomImageIntoSymbolSettings(iconToFind, ref iconSettings);
                    }
                    else
                    {
                        LoadSymbolSettingsFromXml(iconToFind, ref iconSettings);
                    }
                    if (isNew)
                    {
                        _catalog.Add(iconSettings);
                    }
                    else
                    {
                        _catalog.Modify(iconSettings);
                    }
                    currentFeatureType.SymbolSettingsKey = iconSettings.Key;
                }
                catch (Exception ex)
                {
                    ReportError(new BackgroundIoErrorArgs("Could not determine icon type for " + currentFeatureType.Name + " from the xml string provided.", ex, (int) BackgroundIoErrorIdentifiers.GeneralError));
                }
            }
            else
            {
                // A missing or unreadable image is reported inside GetStorableImageFromFilepath
                // and yields a null image, while the symbol type still becomes Custom.
                try
                {
                    var image = GetStorableImageFromFilepath(iconToFind);
                    iconSettings.UserDefinedImage = image;
                    iconSettings.SymbolType = SymbolType.Custom;
                    
                    if (isNew)
                    {
                        _catalog.Add(iconSettings);
                    }
                    else
                    {
                        _catalog.Modify(iconSettings);
                    }
                    currentFeatureType.SymbolSettingsKey = iconSettings.Key;

                }
                catch (Exception ex)
                {
                    ReportError(new BackgroundIoErrorArgs("Could not determine icon type for " + currentFeatureType.Name + ": " + ex.Message, ex, (int) BackgroundIoErrorIdentifiers.GeneralError));
                }
            }
        }

        /// <summary>
        /// Loads an image from a path relative to DirectoryName and picks a storage format from its
        /// extension, for example "pump.PNG" gives Png. A missing or unknown extension falls back
        /// to Jpeg, and a failed load is reported and returns null.
        /// </summary>
        private StorableImage GetStorableImageFromFilepath(string iconToFind)
        {
            Image symbolImage;
            string filePath;
            string fileExtention;

            try
            {
                // Path.Combine returns a rooted path as it is, so a cell can also give an absolute
                // path.
                filePath = Path.Combine(DirectoryName, iconToFind);
                symbolImage = Image.FromFile(filePath);
                fileExtention = Path.GetExtension(filePath);
            }
            catch (Exception ex)
            {
                ReportError(new BackgroundIoErrorArgs("Could not determine icon type", ex, (int) BackgroundIoErrorIdentifiers.GeneralError));
                return null;
            }

            if(String.IsNullOrWhiteSpace(fileExtention))
            {
                fileExtention = ".jpg";
            }
            StorableImageFormat format;
            switch (fileExtention.ToLower())
            {
                case ".jpg":
                    {
                        format = StorableImageFormat.Jpeg;
                        break;
                    }

                case ".jpeg":
                    {
                        format = StorableImageFormat.Jpeg;
                        break;
                    }
                case ".png":
                    {
                        format = StorableImageFormat.Png;
                        break;
                    }
                case ".gif":
                    {
                        format = StorableImageFormat.Gif;
                        break;
                    }
                case ".bmp":
                    {
                        format = StorableImageFormat.Bmp;
                        break;
                    }
                default:
                    {
                        format = StorableImageFormat.Jpeg;
                        break;
                    }
            }
            // The loaded Image object is handed to StorableImage, with the format chosen from the
            // file name rather than the image's content.
            return new StorableImage(symbolImage, format);
        }

        /// <summary>
        /// Reads a CustomImage element such as
        /// &lt;CustomImage&gt;&lt;File&gt;pump.png&lt;/File&gt;&lt;SymbolSize&gt;Size24X24&lt;/SymbolSize&gt;&lt;/CustomImage&gt;.
        /// Only the direct children of the first such element are used, and tag names are matched
        /// in any case.
        /// </summary>
        private void LoadCustomImageIntoSymbolSettings(string iconToFind, ref SymbolSettings symbolSettings)
        {
            var customImageDoc = new XmlDocument();
            // With a null resolver, LoadXml does not fetch external DTDs or entities named in the
            // cell.
            customImageDoc.XmlResolver = null;
            customImageDoc.LoadXml(iconToFind);
            var settingsNode = customImageDoc.GetElementsByTagName("CustomImage");
            foreach (XmlNode mainNode in settingsNode)
            {
                foreach (XmlNode node in mainNode)
                {
                    switch (node.Name.ToLower())
                    {
                        case "filename":
                            {
                                var image = GetStorableImageFromFilepath(node.InnerText);
                                symbolSettings.UserDefinedImage = image;
                                symbolSettings.SymbolType = SymbolType.Custom;
                                break;
                            }
                        
                        case "file":
                            {
                                var image = GetStorableImageFromFilepath(node.InnerText);
                                symbolSettings.UserDefinedImage = image;
                                symbolSettings.SymbolType = SymbolType.Custom;
                                break;
                            }

                        case "symbolsize":
                            {
                                IconSize symbolSize;
                                if (Enum.TryParse(node.InnerText, out symbolSize))
                                {
                                    symbolSettings.SymbolSize = symbolSize;
                                }
                                break;
                            }
                    }
                }
                // Stops after the first CustomImage element; any later ones are ignored.
                break;
            }
        }

        /// <summary>
        /// Load symbol settings from the csv file instead of a simple index
        /// </summary>
        /// <param name="iconToFind"> the xml containing symbol settings </param>
        /// <param name="symbolSettings">the symbol settings loaded from the xml</param>
        private void LoadSymbolSettingsFromXml(string iconToFind, ref SymbolSettings symbolSettings)
        {
            // Reads the children of the first SymbolSettings element into the settings. Tag names
            // are matched in any case, and unknown tags are ignored. Some fields keep their old
            // value when they fail to parse, while others take a default.
            var symbolSettingDoc = new XmlDocument();
            symbolSettingDoc.XmlResolver = null;
            symbolSettingDoc.LoadXml(iconToFind);
            // The whole document is searched, so the SymbolSettings element may be nested
            // anywhere, for example below an XML declaration.
            var settingsNode = symbolSettingDoc.GetElementsByTagName("SymbolSettings");
            foreach (XmlNode mainNode in settingsNode)
            {
                foreach (XmlNode node in mainNode)
                {
                    switch (node.Name.ToLower())
                    {
                        case "symboltype":
                            {
                                SymbolType symbolType;
                                if (Enum.TryParse(node.InnerText, out symbolType))
                                {
                                    symbolSettings.SymbolType = symbolType;
                                }
                                break;
                            }
                       
                        case "simplesymboltype":
                            {
                                SimpleSymbolType simpleType;
                                if (Enum.TryParse(node.InnerText, out simpleType))
                                {
                                    symbolSettings.SimpleSymbolType = simpleType;
                                }
                                break;
                            }

                        case "symbolsize":
                            {
                                IconSize symbolSize;
                                if (Enum.TryParse(node.InnerText, out symbolSize))
                                {
                                    symbolSettings.SymbolSize = symbolSize;
                                }
                                break;
                            }

                        case "fill":
                            {
                                symbolSettings.Fill = node.InnerText.Trim();
                                break;
                            }

                        case "bordercolor":
                            {
                                symbolSettings.BorderColor = node.InnerText.Trim();
                                break;
                            }

                        // An unparsable thickness sets 1, not the previous value.
                        case "borderthickness":
                            {
                                int value;
                                if (!Int32.TryParse(node.InnerText.Trim(), out value))
                                {
                                    value = 1;
                                }
                                symbolSettings.BorderThickness = value;
                                break;
                            }

                        case "iconindex":
                            {
                                int value;
                                if (Int32.TryParse(node.InnerText.Trim(), out value))
                                {
                                    symbolSettings.IconIndex = value;
                                }
                                break;
                            }

                        // TryParse leaves 0 in value on failure, so bad text sets transparency to
                        // 0.
                        case "transparency":
                            {
                                int value;
                                Int32.TryParse(node.InnerText.Trim(), out value);
                                symbolSettings.Transparency = value;
                                break;
                            }
                    }
                }
                // Only the first SymbolSettings element is applied.
                break;
            }
        }

        /// <summary>
        /// Writes a string into a new MemoryStream with StreamWriter's default UTF-8 encoding and
        /// rewinds it, so a reader starts at the first character.
        /// </summary>
        public static Stream GenerateStreamFromString(string s)
        {
            var stream = new MemoryStream();
            var writer = new StreamWriter(stream);
            writer.Write(s);
            writer.Flush();
            // The writer is flushed and left undisposed, because disposing it would also close the
            // returned stream.
            stream.Position = 0;
            return stream;
        }

        /// <summary>
        /// Returns the key for a string category of this type, creating the category on first use;
        /// reserved names return null. A newly created category fills the first empty browser
        /// category slot and saves the type: with BrowserCategory1 set and BrowserCategory2 empty,
        /// a new "Size" becomes BrowserCategory2.
        /// </summary>
        private CatalogAttributeKey AddNewCatalogCategory(string categoryName, CatalogFeatureType featureType)
        {
            if(ReservedAttributes.IsReservedDataTag(categoryName))
            {
                return null;
            }
            var catKey = new CatalogAttributeKey(categoryName, featureType.Name);
            // An existing category is reused without touching the browser slots.
            if (!_catalog.DoesCategoryExist(catKey))
            {
                var catalogAttr = new CatalogAttribute(catKey, AttributeDataType.String);
                _catalog.Add(catalogAttr);

                //Cannot have more than 3 default values
                if (String.IsNullOrEmpty(featureType.BrowserCategory1))
                {
                    featureType.BrowserCategory1 = catalogAttr.CatalogAttributeKey.CategoryName;
                    _catalog.Modify(featureType);
                }
                else if (String.IsNullOrEmpty(featureType.BrowserCategory2))
                {
                    featureType.BrowserCategory2 = catalogAttr.CatalogAttributeKey.CategoryName;
                    _catalog.Modify(featureType);
                }
                else if (String.IsNullOrEmpty(featureType.BrowserCategory3))
                {
                    featureType.BrowserCategory3 = catalogAttr.CatalogAttributeKey.CategoryName;
                    _catalog.Modify(featureType);
                }
            }
            // The key is returned for both new and existing categories, so callers can store
            // values either way.
            return catKey;
        }

        /// <summary>
        /// Holds the parts-file rows that share one first-column value, in file order, as one unit
        /// of parallel work.
        /// </summary>
        public class ObjectTypeCsvData
        {
            public ObjectTypeCsvData(string objectTypeName)
            {
                ObjectTypeData = new List<IList<string>>();
                ObjectTypeName = objectTypeName;
            }

            public IList<IList<string>> ObjectTypeData { get; set; }
            public string ObjectTypeName { get; set; }
        }

        /// <summary>
        /// A completed-row counter shared by all parallel tasks. Each update reports overall
        /// progress as a percentage of all rows.
        /// </summary>
        private class LoopArgs
        {
            /// <summary>
            /// Serializes reads and writes of the counter and the progress calls they trigger.
            /// </summary>
            readonly object _locker = new object();
            readonly Action<int> _reportProgressMethod;
            private int _subTotalComplete;

            public LoopArgs(int total, List<string> header, Action<int> reportProgress)
            {
                Total = total;
                Header = header;
                _reportProgressMethod = reportProgress;
            }

            /// <summary>
            /// Kept as a double so the division is not integer division: 50 of 200 rows gives 25,
            /// not 0.
            /// </summary>
            public double Total { get; private set; }

            public List<string> Header { get; private set; }

            /// <summary>
            /// Setting the value reports progress at once, inside the lock, so reports from
            /// different threads never overlap.
            /// </summary>
            public int SubTotalComplete
            {
                get
                {
                    lock (_locker)
                    {
                        return _subTotalComplete;
                    }
                }
                set
                {
                    double percent;
                    lock (_locker)
                    {
                        _subTotalComplete = value;
                        percent = (_subTotalComplete /Total)*100;
                        _reportProgressMethod((int) percent);
                    }
                }
            }
        }

        /// <summary>
        /// One part's category values, compared by content when DoesPartExist searches its cache
        /// lists.
        /// </summary>
        private class ImportPart
        {
            /// <summary>
            /// Category name to value; the reference is kept, not copied.
            /// </summary>
            readonly Dictionary<string,string> _partData;

            public ImportPart(Dictionary<string, string> partData)
            {
                _partData = partData;
            }

            /// <summary>
            /// Two parts are equal when they have as many categories and every category in the
            /// other part exists in this part with the same value, compared case-sensitively.
            /// Reserved tags are left out of the comparison when the part is built in DoesPartExist.
            /// </summary>
            public bool Equals(ImportPart other)
            {
                if (ReferenceEquals(null, other)) return false;
                if (ReferenceEquals(this, other)) return true;
                if (_partData.Count != other._partData.Count) return false;

                foreach (var keyValue in other._partData)
                {
                    if (!_partData.ContainsKey(keyValue.Key))
                    {
                        return false;
                    }
                    if(_partData[keyValue.Key] != keyValue.Value)
                    {
                        return false;
                    }
                }
                return true;
            }

            /// <summary>
            /// Only an object of exactly type ImportPart can be equal; the value comparison is done
            /// by Equals(ImportPart).
            /// </summary>
            public override bool Equals(object obj)
            {
                if (ReferenceEquals(null, obj)) return false;
                if (ReferenceEquals(this, obj)) return true;
                if (obj.GetType() != typeof (ImportPart)) return false;
                return Equals((ImportPart) obj);
            }

            public override int GetHashCode()
            {
                return (_partData != null ? _partData.GetHashCode() : 0);
            }
        }
    }
}
