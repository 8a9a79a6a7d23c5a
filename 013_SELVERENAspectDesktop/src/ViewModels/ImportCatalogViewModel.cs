/*
 * Checks and starts a catalog import from a folder of CSV files: an objects file and an optional
 * object-types file. Every property change runs ValidateImportFiles again, which fills
 * FilepathErrorMessage and may choose default file names. A message starting with WARNING_PREFIX
 * is only advice, while any other message blocks OnCanBeginWork and BeginWork. Once the checks
 * pass, GetBackgroundWorker passes the chosen names and options to a CatalogCsvImporter bound to
 * the current catalog's storage.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.Desktop.Properties;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Features.Catalog.Csv;
using SELVEREN.Aspect.Properties;
using Resources = SELVEREN.Aspect.Properties.Resources;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class ImportCatalogViewModel : BackgroundIoLightboxViewModel
    {
        /// <summary>
        /// Marks a message that does not block. OnCanBeginWork and BeginWork search the message for
        /// this text and let the import go ahead when they find it.
        /// </summary>
        public const string WARNING_PREFIX = "Warning: ";
        private bool _appendDataSelected;
        private bool _overwriteData;
        private string _filepathErrorMessage;
        private ICommand _browseCmd;
        private ICommand _browseObjectTypeFileCmd;
        private string _objectTypeFileName;
        private bool _includeObjectTypesFile;
        private bool _includeObjectsFile;
        private bool _checkForDuplicates;
        /// <summary>
        /// True while this class is changing its own properties. The PropertyChanged handler skips
        /// validation during that time, which keeps ValidateImportFiles from re-entering itself
        /// through its own assignments.
        /// </summary>
        private bool _stopRecurse = false;

        public ImportCatalogViewModel()
            : base(IoType.Import)
        {
            // The handler is attached before OnLightboxLoad runs, so property changes raised
            // during that call are already validated.
            PropertyChanged += OnPropertyChanged;
            OnLightboxLoad(null);
        }

        /// <summary>
        /// Handles the propery changed event of any property on this view model
        /// </summary>
        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName != FilepathErrorMessage && !_stopRecurse)
            {
                // Without the flag, each property that ValidateImportFiles assigns would raise
                // PropertyChanged and start another validation pass.
                _stopRecurse = true;
                ValidateImportFiles();
                _stopRecurse = false;
            }
        }

        protected override void OnFolderPathChanged()
        {
            // Both names are cleared under the flag so that neither assignment starts its own
            // pass. One validation then runs for the new folder.
            _stopRecurse = true;
            FileName = null;
            ObjectTypeFileName = null;
            _stopRecurse = false;

            ValidateImportFiles();
        }
        
        private void ValidateImportFiles()
        {
            // Cleared first so that no message from an earlier pass survives. Each later check
            // either sets a new message or leaves it empty.
            FilepathErrorMessage = null;

            if (String.IsNullOrWhiteSpace(FolderPath))
            {
                FilepathErrorMessage = "Select a directory to import";
                return;
            }
            if (!Directory.Exists(FolderPath))
            {
                FilepathErrorMessage = "Directory does not exist";
                return;
            }
            // The three early returns handle an empty path, a missing folder and a folder with no
            // CSV file, in that order.
            var files = Directory.GetFiles(FolderPath, "*.csv");
            if (files.Length == 0)
            {
                FilepathErrorMessage = "Directory does not contain a CSV file";
                return;
            }
            // True when any CSV in the folder has the exporter's object-type file name, compared
            // without regard to case.
            bool isObjectType = files.Any(file =>
            {
                var filename = Path.GetFileName(file);
                if (filename != null)
                    return filename.ToLower().Equals(CatalogCsvExporter.ObjectTypeFilename.ToLower());
                return false;
            });

            string types = Resources.MapObjectClassDisplayIdentifierLower;
            string identifierPlural = Resources.MapObjectIdentifierPlural;
            string identifier = Resources.MapObjectIdentifierLower;    
            
            if (!String.IsNullOrWhiteSpace(ObjectTypeFileName))
            {
                // A name the user gave counts as the object-type file when it exists in the folder
                // and its extension is exactly ".csv" (this test is case-sensitive). Otherwise it
                // is an error only while object types are included and the name exists neither as
                // given nor inside the folder.
                if (File.Exists(Path.Combine(FolderPath, ObjectTypeFileName)) && Path.GetExtension(ObjectTypeFileName) == ".csv")
                {
                    isObjectType = true;
                }
                else if (!File.Exists(ObjectTypeFileName) && !File.Exists(Path.Combine(FolderPath, ObjectTypeFileName)) && IncludeObjectTypesFile)
                {
                    FilepathErrorMessage = Resources.MapObjectClassDisplayIdentifierPlural + " file does not exist";
                    return;
                }
            }

            // With two CSV files: if object types are included but neither file was identified as
            // one, the user must name it. If object types are excluded, a warning says the objects
            // file may be ambiguous, and validation goes on.
            if (files.Length == 2)
            {
                if (!isObjectType && IncludeObjectTypesFile)
                {
                    FilepathErrorMessage = "The " + types + " file could not be determined.  Please specify the " + types + " file";
                    MoreOptionsVisible = true;
                    return;
                }
                if (!IncludeObjectTypesFile && !isObjectType)
                {
                    FilepathErrorMessage = WARNING_PREFIX + " multiple CSV files found, please ensure the correct file is imported.";
                    MoreOptionsVisible = true;
                }
            }
            else if (files.Length == 1)
            {
                // One CSV file cannot fill both roles, so the message names the missing one. If
                // the single file is the object-type file, the objects file is reported missing.
                if (IncludeObjectsFile && IncludeObjectTypesFile)
                {
                    if (isObjectType)
                    {
                        FilepathErrorMessage = "Directory does not contain required "+identifier+" file";
                        return;
                    }
                    FilepathErrorMessage = "Directory does not contain required " + types + " file";
                    return;
                }
                // With neither file included there is nothing to import.
                if (!IncludeObjectsFile && !IncludeObjectTypesFile)
                {
                    FilepathErrorMessage = "Please select files to include in import";
                    return;
                }
                 
                // When only object types are wanted, the single CSV file must be the object-type
                // file.
                if (IncludeObjectTypesFile && !isObjectType)
                {
                    FilepathErrorMessage = "Missing "+types+" file";
                    return;
                }
            }
            else
            {
                // Three or more CSV files only produce a warning and fall through, so the checks
                // below still choose and verify the names.
                FilepathErrorMessage = WARNING_PREFIX + " directory contains multiple CSV files.\nPlease ensure the import filename is correct.";
                MoreOptionsVisible = true;
            }

            // A detected object-type file fills ObjectTypeFileName with the exporter's standard
            // name when the user gave none. A name the user already chose is kept.
            if (isObjectType)
            {
                if (String.IsNullOrWhiteSpace(ObjectTypeFileName))
                {
                    ObjectTypeFileName = CatalogCsvExporter.ObjectTypeFilename;
                }
            }
            else if(IncludeObjectTypesFile)
            {
                FilepathErrorMessage = "Could not find " + types + " file";
                MoreOptionsVisible = true;
                return;
            }

            // With no objects file named, the first CSV that is not the standard object-type file
            // is chosen. For example, a folder holding the standard object-type file and one other
            // CSV picks the other CSV. Validation ends here whether or not a file was found.
            if (String.IsNullOrWhiteSpace(FileName))
            {
                foreach (var file in files)
                {
                    // Both sides are lower-cased before comparing. While the objects file is
                    // excluded, no file is chosen.
                    if (Path.GetFileName(file.ToLower()) != CatalogCsvExporter.ObjectTypeFilename.ToLower() && IncludeObjectsFile)
                    {
                        FileName = Path.GetFileName(file);
                        break;
                    }
                }
                if (String.IsNullOrWhiteSpace(FileName) && IncludeObjectsFile)
                {
                    FilepathErrorMessage = "Could not find " + types + " file";
                }
                return;
            }

            // Any directory part of a name the user gave is dropped, leaving a bare file name that
            // the check below resolves against FolderPath.
            var fileName = Path.GetFileName(FileName);
            if (String.IsNullOrWhiteSpace(fileName))
            {
                FilepathErrorMessage = "Filename appears to be invalid";
            }
            else
            {
                FileName = fileName;
            }

            if (IncludeObjectsFile)
            {
                if (String.IsNullOrWhiteSpace(FileName))
                {
                    FilepathErrorMessage = "Please specify an "+identifierPlural+" file";
                    return;
                }

                // After trimming, File.Exists(FileName) looks in the process's current directory,
                // so the folder-relative test is the one that normally finds the file.
                if (!File.Exists(FileName) && !File.Exists(Path.Combine(FolderPath, FileName)))
                {
                    FilepathErrorMessage = FileName + " file does not exist";
                }
            }
        }

        public bool IncludeObjectTypesFile
        {
            get { return _includeObjectTypesFile; }
            set
            {
                _includeObjectTypesFile = value;
                RaisePropertyChanged("IncludeObjectTypesFile");
            }
        }

        /// <summary>
        /// Runs under the flag because it writes FilepathErrorMessage and MoreOptionsVisible. Every
        /// return path clears the flag again.
        /// </summary>
        protected override bool OnCanBeginWork()
        {
            _stopRecurse = true;
            // A blocking message left by validation stops the start, while a warning lets it
            // through.
            if (!String.IsNullOrWhiteSpace(FilepathErrorMessage) && !FilepathErrorMessage.Contains(WARNING_PREFIX))
            {
                _stopRecurse = false;
                return false;
            }

            string extension;
            if (IncludeObjectsFile)
            {
                // Path.GetExtension gives null only for a null name. A name with no extension
                // gives an empty string, which fails the ".csv" comparison below. That comparison
                // ignores case, so "DATA.CSV" passes.
                extension = Path.GetExtension(FileName);
                if (extension == null)
                {
                    FilepathErrorMessage = "The import file must be a csv file";
                    _stopRecurse = false;
                    return false;
                }

                if (extension.ToLower() != ".csv")
                {
                    FilepathErrorMessage = "The import file must be a csv file";
                    MoreOptionsVisible = true;
                    _stopRecurse = false;
                    return false;
                }
            }

            // The bare names are compared exactly, so "a.csv" and "A.csv" count as different
            // files.
            var objectTypeName = Path.GetFileName(ObjectTypeFileName);
            if (FileName == objectTypeName && IncludeObjectsFile && IncludeObjectTypesFile)
            {
                FilepathErrorMessage = "The " + Resources.MapObjectClassDisplayIdentifierLower + " file cannot be the same as the " + Resources.MapObjectIdentifierLower + " file";
                MoreOptionsVisible = true;
                _stopRecurse = false;
                return false;
            }

            if (!String.IsNullOrWhiteSpace(FilepathErrorMessage) && !FilepathErrorMessage.Contains(WARNING_PREFIX))
                FilepathErrorMessage = null;
            _stopRecurse = false;
            return true;
        }

        /// <summary>
        /// Gets CatalogManager from the application kernel and imports into the storage of its
        /// current catalog.
        /// </summary>
        protected override IBackgroundIo GetBackgroundWorker()
        {
            var currentCatalog = App.Kernel.Get<CatalogManager>();

            var catalogStorage = currentCatalog.CurrentCatalog.Storage;

            // Copies the overwrite choice into the base class's Overwrite before the importer is
            // created.
            Overwrite = OverwriteDataSelected;

            // The constructor receives the objects file name, the folder and the overwrite flag.
            // The object-type name, both include flags and the duplicate check are set as
            // properties.
            var importer = new CatalogCsvImporter(catalogStorage, FileName, FolderPath, OverwriteDataSelected)
            {
                ObjectTypesFileName = ObjectTypeFileName,
                ImportObjectTypesFile = IncludeObjectTypesFile,
                ImportObjectsFile = IncludeObjectsFile,
                CheckForDuplicates = CheckForDuplicates
            };
            return importer;
        }

        /// <summary>
        /// Restores the defaults: the last import folder, append mode, both files included and
        /// extra options hidden.
        /// </summary>
        protected override void OnReset(Dictionary<string, object> bundle)
        {
            FolderPath = Settings.Default.LastImportDirectory;
            AppendDataSelected = true;
            IncludeObjectsFile = true;
            IncludeObjectTypesFile = true;
            MoreOptionsVisible = false;
        }

        /// <summary>
        /// Stored apart from OverwriteDataSelected. Only the overwrite flag reaches the importer
        /// and the confirmation prompt.
        /// </summary>
        public bool AppendDataSelected
        {
            get { return _appendDataSelected; }
            set
            {
                _appendDataSelected = value;
                RaisePropertyChanged("AppendDataSelected");
            }
        }
        
        public bool OverwriteDataSelected
        {
            get { return _overwriteData; }
            set
            {
                _overwriteData = value;
                RaisePropertyChanged("OverwriteDataSelected");
            }
        }

        public string FilepathErrorMessage
        {
            get { return _filepathErrorMessage; }
            set
            {
                _filepathErrorMessage = value;
                RaisePropertyChanged("FilepathErrorMessage");
            }
        }

        public ICommand BrowseCsvFile
        {
            // Created on first access and reused after that. It can run only while the objects
            // file is included.
            get { return _browseCmd ?? (_browseCmd = new RelayCommand(OnBrowseForCsvFile, CanBrowseForCsvFile)); }
        }

        public ICommand BrowseObjectTypeFileCmd
        {
            // Created the same way, and enabled only while object types are included.
            get { return _browseObjectTypeFileCmd ?? (_browseObjectTypeFileCmd = new RelayCommand(BrowseObjectTypeFile, CanBrowseObjectTypeFile)); }
        }

        private bool CanBrowseObjectTypeFile()
        {
            return IncludeObjectTypesFile;
        }

        private void BrowseObjectTypeFile()
        {
            string importDir = GetLastImportDirectory();
            var open = new System.Windows.Forms.OpenFileDialog
            {
                InitialDirectory = importDir,
                Filter = "csv files (*.csv)|*.csv",
            };

            if (open.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // Choosing a file also moves FolderPath, which triggers OnFolderPathChanged and
                // clears both names, so the chosen name is set after it. Validation then chooses
                // the objects file again.
                FolderPath = Path.GetDirectoryName(open.FileName);
                ObjectTypeFileName = Path.GetFileName(open.FileName);
            }
        }

        public string ObjectTypeFileName
        {
            get { return _objectTypeFileName; }
            set
            {
                _objectTypeFileName = value;
                RaisePropertyChanged("ObjectTypeFileName");
            }
        }

        public bool IncludeObjectsFile
        {
            get { return _includeObjectsFile; }
            set
            {
                _includeObjectsFile = value;
                RaisePropertyChanged("IncludeObjectsFile");
            }
        }

        public bool CheckForDuplicates
        {
            get { return _checkForDuplicates; }
            set
            {
                _checkForDuplicates = value;
                RaisePropertyChanged("CheckForDuplicates");
            }
        }

        private bool CanBrowseForCsvFile()
        {
            return IncludeObjectsFile;
        }

        private void OnBrowseForCsvFile()
        {
            string importDir = GetLastImportDirectory();
            var open = new System.Windows.Forms.OpenFileDialog
            {
                InitialDirectory = importDir,
                Filter = "csv files (*.csv)|*.csv",
            };

            if (open.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // Same order as BrowseObjectTypeFile: FolderPath is assigned first and the file
                // name after it.
                FolderPath = Path.GetDirectoryName(open.FileName);
                FileName = Path.GetFileName(open.FileName);
            }
        }

        /// <summary>
        /// Validates once more just before starting, since the folder contents may have changed
        /// since the last pass.
        /// </summary>
        protected override bool BeginWork()
        {
            ValidateImportFiles();
            if(!String.IsNullOrWhiteSpace(FilepathErrorMessage) && !FilepathErrorMessage.Contains(WARNING_PREFIX) )
                return false;


            // Overwriting needs explicit confirmation. The dialog's default button is No, and a
            // Cancel result is treated the same as No.
            if (OverwriteDataSelected)
            {
                var result = System.Windows.Forms.MessageBox.Show("You are about to overwrite all existing data in the catalog, this cannot be undone. \n\nAre you sure you want to continue?", "Overwrite Catalog?", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question,System.Windows.Forms.MessageBoxDefaultButton.Button2);
                if (result == System.Windows.Forms.DialogResult.No || result == System.Windows.Forms.DialogResult.Cancel)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Falls back from the current folder, to the saved last import folder, to the process
        /// working directory. For example, an empty FolderPath and an empty setting open the dialog
        /// in Environment.CurrentDirectory.
        /// </summary>
        private string GetLastImportDirectory()
        {
            string directory = FolderPath;
            if (String.IsNullOrWhiteSpace(directory))
            {
                directory = Settings.Default.LastImportDirectory;
            }
            if (String.IsNullOrWhiteSpace(directory))
            {
                var working = Environment.CurrentDirectory;
                directory = working;
            }
            return directory;
        }

        /// <summary>
        /// Returns no bundle, so no start-up data is passed when this lightbox opens.
        /// </summary>
        public static Dictionary<string, object> CreateLightboxBundle()
        {
            return null;
        }
    }
}
