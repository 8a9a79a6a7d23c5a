/*
 * Drives the catalog management window. It holds a CatalogPartTypesViewModel that forwards part
 * added or deleted events to the callbacks given by the window, and it shows the current catalog's
 * name. Import and export open lightboxes through the base class. Import is routed to a
 * free-version notice when the license is missing or free. While any lightbox is visible, the
 * ribbon is disabled. When the import lightbox closes, the part types view model is rebuilt so
 * that imported parts appear.
 */
using System;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Desktop;
using SELVEREN.Common.Licensing;
using SELVEREN.Aspect.Projects;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class PartsEditViewModel : LightboxHostViewModelBase
    {
        #region private fields

        private readonly Action _gridUpdateAction;
        private readonly EventHandler _partAddedAction;
        private readonly EventHandler _partDeletedAction;
        private readonly LicenseProvider<AspectLicense> _licenseProvider;
        private CatalogPartTypesViewModel _partTypesViewModel;
        private ICommand _exportToFileCommand;
        private ICommand _importCatalogCommand;
        private bool _ribbonEnabled;
        private string _catalogName;
        private CatalogInfo _currentCatalog;

        #endregion

        #region ctor

        /// <summary>
        /// The base receives ManageCatalogsWindow, so only messages for this window or Generic
        /// messages open lightboxes here.
        /// </summary>
        public PartsEditViewModel(Action gridUpdateAction, EventHandler onPartAdded, EventHandler onPartDeleted, LicenseProvider<AspectLicense> licenseProvider)
            : base(LightboxHost.ManageCatalogsWindow)
        {
            RibbonEnabled = true;
            this._gridUpdateAction = gridUpdateAction;
            this._partAddedAction = onPartAdded;
            this._partDeletedAction = onPartDeleted;
            this._licenseProvider = licenseProvider;
            // Subscribes before anything is shown, so the ribbon state always follows lightbox
            // visibility.
            LightboxContentChanged += OnLightboxContentChanged;

            LoadPartTypesViewModel();

            // Reads the name from the catalog that is current at construction; CatalogName is not
            // updated here if the catalog changes later.
            var currentCatalog = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
            _currentCatalog = currentCatalog.GetCatalogInfo();

            CatalogName = _currentCatalog.Name;
        }

        #endregion

        /// <summary>
        /// Example: when a lightbox opens, IsVisible is true and the ribbon is disabled; when it
        /// hides with null content, the ribbon is enabled again.
        /// </summary>
        private void OnLightboxContentChanged(object sender, LightboxContentChangedArgs e)
        {
            RibbonEnabled = !e.IsVisible;
        }

        #region public properties

        public CatalogPartTypesViewModel PartTypesViewModel
        {
            get { return _partTypesViewModel; }
            set
            {
                _partTypesViewModel = value;
                RaisePropertyChanged("PartTypesViewModel");
            }
        }

        public ICommand ExportToFileCommand
        {
            get { return _exportToFileCommand ?? (_exportToFileCommand = new RelayCommand(ExportCatalogClicked)); }
        }

        public bool RibbonEnabled
        {
            get { return _ribbonEnabled; }
            set { _ribbonEnabled = value; RaisePropertyChanged("RibbonEnabled"); }
        }

        public ICommand ImportCatalogCommand
        {
            get { return _importCatalogCommand ?? (_importCatalogCommand = new RelayCommand(ImportCatalogClicked)); }
        }

        public string CatalogName
        {
            get { return _catalogName; }
            set { _catalogName = value; RaisePropertyChanged("CatalogName"); }
        }

        private void ImportCatalogClicked()
        {
            var license = _licenseProvider.GetStoredLicense();
            // A missing stored license is treated like the free product level.
            if (license == null || license.ProductLevel == AspectProductLevel.Free)
            {
                ShowLightbox(Lightboxes.FreeVersionOnlyLightbox);
            }
            else
            {
                ShowLightbox(Lightboxes.ImportCatalog);
            }
        }

        /// <summary>
        /// CurrentLightbox is still set when the base class calls this hook, so its Type identifies
        /// which lightbox is closing.
        /// </summary>
        protected override void OnLightboxHide(Lightbox hideEventArgs, LightboxHideEventArgs lightboxHideEventArgs)
        {
            //if the current lightbox is the import lightbox, then upon hide we need to reload our parts
            if (CurrentLightbox != null && (CurrentLightbox.Type == Lightboxes.ImportCatalog))
            {
                LoadPartTypesViewModel();
            }
        }

        #endregion

        #region private methods

        /// <summary>
        /// Builds a fresh view model that receives the grid update action and the part callbacks,
        /// then replaces the current one.
        /// </summary>
        internal void LoadPartTypesViewModel()
        {
            var partTypesViewModel = new CatalogPartTypesViewModel
            {
                GridUpdateAction = _gridUpdateAction
            };

            partTypesViewModel.PartAdded += _partAddedAction;
            partTypesViewModel.PartDeleted += _partDeletedAction;

            // Detaches the callbacks from the old instance before it is replaced, so a discarded
            // view model no longer forwards part events.
            if (PartTypesViewModel != null)
            {
                PartTypesViewModel.PartAdded -= _partAddedAction;
                PartTypesViewModel.PartDeleted -= _partDeletedAction;
            }

            PartTypesViewModel = partTypesViewModel;
        }

        /// <summary>
        /// Export needs no license check, unlike import.
        /// </summary>
        private void ExportCatalogClicked()
        {
            ShowLightbox(Lightboxes.ExportCatalog);
        }
        #endregion
    }
}
