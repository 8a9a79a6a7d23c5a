/*
 * Holds the name and creator of a parts catalog, validates them for the view, and can import parts
 * from a chosen folder into a catalog in the background. The folder is picked through a Windows
 * Forms folder dialog or cleared, and both of those commands are disabled while IsImporting is
 * true. StartImport loads the target catalog through CatalogManager and queues
 * ImportPartsFromImportFile. That method reports progress through ImportProgressPercent, then
 * unloads the catalog and invokes the caller's callback when it finishes.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Features.Catalog.Csv;
using SELVEREN.Common.Logging;
using Ninject;
using Ninject.Parameters;
using Forms = System.Windows.Forms;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class CatalogInfoViewModel : ItemInfoViewModel
    {
        #region Fields (8) 

        private CatalogManager _catalogManager;
        private ICommand _clearImportFileCommand;
        private string _createdBy;
        private Action _importCompleteCallback;
        private string _importFolder;
        private bool _isImporting;
        private double _importProgressPercent;
        private ICommand _selectImportFileCommand;

        #endregion Fields 

        #region Constructors (1) 

        /// <summary>
        /// The base class receives the name and the uniqueness predicate; createdBy may be null or
        /// empty here, and validation reports that instead.
        /// </summary>
        public CatalogInfoViewModel(Predicate<string> isNameUniquePredicate, string name, string createdBy) : base(isNameUniquePredicate, name)
        {
            if (isNameUniquePredicate == null)
            {
                throw new ArgumentNullException("isNameUniquePredicate");
            }

            CreatedBy = createdBy;
        }

        #endregion Constructors 

        #region Properties (7) 

        public ICommand ClearImportFileCommand
        {
            get { return _clearImportFileCommand ?? (_clearImportFileCommand = new RelayCommand(ClearImportFile, CanClearImportFile)); }
        }

        public string CreatedBy
        {
            get { return _createdBy; }
            set
            {
                _createdBy = value;
                RaisePropertyChanged("CreatedBy");
            }
        }

        public string ImportFolder
        {
            get { return _importFolder; }
            set
            {
                _importFolder = value;
                RaisePropertyChanged("ImportFolder");
            }
        }

        public bool IsImporting
        {
            get { return _isImporting; }
            set
            {
                _isImporting = value;
                RaisePropertyChanged("IsImporting");
            }
        }

        public bool IsNew { get; set; }

        /// <summary>
        /// Percent out of 100.
        /// </summary>
        public double ImportProgressPercent
        {
            get { return _importProgressPercent; }
            set
            {
                _importProgressPercent = value;
                RaisePropertyChanged("ImportProgressPercent");
            }
        }

        public ICommand SelectImportFileCommand
        {
            get { return _selectImportFileCommand ?? (_selectImportFileCommand = new RelayCommand(SelectImportFile, CanSelectImportFile)); }
        }

        #endregion Properties 

        #region Indexers (1) 

        public override string this[string columnName]
        {
            get
            {
                // An error from base validation is returned unchanged before the checks of this
                // class run.
                string result = base[columnName];

                if (!string.IsNullOrEmpty(result))
                {
                    return result;
                }

                switch (columnName)
                {
                    case "CreatedBy":
                        if (String.IsNullOrEmpty(CreatedBy))
                        {
                            return "Please enter a creator name.";
                        }
                        break;
                    case "ImportFolder":
                        // An empty ImportFolder passes; a non-empty one must name an existing
                        // directory.
                        if (!string.IsNullOrEmpty(ImportFolder) && !Directory.Exists(ImportFolder))
                        {
                            return "Please select a valid import directory or clear the current import folder.";
                        }
                        break;
                }
                // For other columns or values that pass, this returns the base result, which is
                // null or empty.
                return result;
            }
        }

        #endregion Indexers 

        #region Methods (8) 

        // Public Methods (1) 

        public void StartImport(Action importCompleteCallback, Guid catalogId)
        {
            // The callback is stored for the worker, which calls it when the import ends.
            _importCompleteCallback = importCompleteCallback;
            _catalogManager = App.Kernel.Get<CatalogManager>();
            // The catalog list is refreshed before loading by id, so the lookup sees the current
            // set of catalogs.
            _catalogManager.RefreshCatalogs();
            _catalogManager.LoadPartCatalog(catalogId);

            // Returns immediately; the import runs on a thread-pool thread against the catalog
            // loaded above.
            ThreadPool.QueueUserWorkItem(ImportPartsFromImportFile);
        }

        // Private Methods (7) 

        private bool CanClearImportFile()
        {
            // Both folder commands are disabled while an import runs so ImportFolder cannot change
            // under the worker.
            return !IsImporting;
        }

        private bool CanSelectImportFile()
        {
            return !IsImporting;
        }

        private void ClearImportFile()
        {
            // Sets an empty string rather than null; validation accepts either one.
            ImportFolder = string.Empty;
        }

        private void ImportPartsFromImportFile(object state)
        {
            try
            {
                IsImporting = true; //isImporting must be true before calling OnImportProgressChanged
                // The catalog was just created, so the import overwrites nothing.
                var partImporter = new CatalogCsvImporter(_catalogManager.CurrentCatalog.Storage, overwrite:false);
                partImporter.ProgressChanged += OnImportProgressChanged;
                partImporter.ErrorOccured += OnImportErrorOccured;
                partImporter.ImportDirectory(ImportFolder);
                if (partImporter.Errors != null && partImporter.Errors.Count > 0)
                {
                    // A single error is shown with its own message; several errors produce one
                    // generic warning, and the details are in the log written by
                    // OnImportErrorOccured.
                    string message = partImporter.Errors.Count == 1 ? partImporter.Errors[0].Message : "There were errors during import (see error log for more detail).";
                    MessageBox.Show(message, Properties.Resources.ProductName, MessageBoxButton.OK, MessageBoxImage.Warning);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                MessageBox.Show("Import error: " + ex.Message, Properties.Resources.ProductName, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            finally
            {
                // The catalog is unloaded and the callback is invoked in every outcome; the
                // callback runs on the worker thread, before IsImporting turns false.
                _catalogManager.UnloadCurrentCatalog();

                if (_importCompleteCallback != null)
                {
                    _importCompleteCallback();
                }
                IsImporting = false;
            }
        }

        private void OnImportErrorOccured(object sender, BackgroundIoErrorArgs e)
        {
            // Logs each importer error as it happens; the summary shown to the user is built later
            // from partImporter.Errors.
            ErrorLogger.Error(e.Message);
        }

        private void OnImportProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // The integer percentage from the event is stored in the double property.
            ImportProgressPercent = e.ProgressPercentage;
        }

        private void SelectImportFile()
        {
            // The dialog opens at the current folder; any result other than OK leaves ImportFolder
            // unchanged.
            var folderDialog = new Forms.FolderBrowserDialog
            {
                SelectedPath = ImportFolder
            };
            Forms.DialogResult dialogResult = folderDialog.ShowDialog();
            if (dialogResult == Forms.DialogResult.OK)
            {
                ImportFolder = folderDialog.SelectedPath;
            }
        }

        #endregion Methods 
    }
}
