/*
 * View model for editing how one catalog feature type is symbolised. The constructor loads that
 * type's SymbolSettings for a catalog id and takes the current catalog storage and the icon pack.
 * Most setters write into the shared SymbolSettings object, save it at once through
 * _catalogStorage.Modify, and raise change notice for their own property and usually
 * SelectedPartIcon, so the preview redraws. SymbolType is held apart in _tempSymbolType, so
 * choosing UserDefined before an image exists is shown but not saved. Dispose frees the icon
 * images cached by AllPartTypeIcons.
 */
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Symbology;
using Ninject;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Projects;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Color = System.Windows.Media.Color;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class PartTypeSymbolSettingsViewModel : ViewModelBase, IDisposable
    {
        #region Private fields

        /// <summary>
        /// Not readonly because RefreshMasterCatalogStorage replaces it; every save after that goes
        /// to the new storage.
        /// </summary>
        private ICatalogStorage _catalogStorage;
        private readonly IconPackReader _iconPack;

        private readonly CatalogFeatureType _featureType;
        private readonly SymbolSettings _symbolSettings;

        private ICommand _selectCustomImageCommand;
        /// <summary>
        /// Built on first read of AllPartTypeIcons and disposed in Dispose.
        /// </summary>
        private IOrderedEnumerable<FeatureTypeIcon> _partTypeIcons;
        private FeatureTypeIcon _selectedIcon;
        /// <summary>
        /// The symbol type the UI shows. It differs from _symbolSettings.SymbolType when
        /// UserDefined is picked with no image loaded.
        /// </summary>
        private SymbolType _tempSymbolType;
        private Visibility _symbologyVisibility;
        private IList<SymbolType> _symbolTypes;
        private IList<IconSize> _symbolSizes;
        private IList<SimpleSymbolType> _simpleSymbolTypes;


        #endregion

        public PartTypeSymbolSettingsViewModel(CatalogFeatureType featureType, Guid partTypeCatalogId)
        {
            _featureType = featureType;
            _catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
            _symbolSettings = LayerFactory.GetSymbolSettingsForCatalog(new LayerKey(_featureType.Name, partTypeCatalogId));
            _tempSymbolType = _symbolSettings.SymbolType;

            _iconPack = App.Kernel.Get<IconPackReader>();
            // Must run after _iconPack is set, because SyncIconIndex reads AllPartTypeIcons, which
            // loads icons from _iconPack.
            SyncIconIndex();
        }

        public Visibility SymbologyVisibility
        {
            get { return _symbologyVisibility; }
            set
            {
                _symbologyVisibility = value;
                RaisePropertyChanged("SymbologyVisibility");
            }
        }

        /// <summary>
        /// Swaps only the storage target; the SymbolSettings object already loaded is not re-read.
        /// </summary>
        public void RefreshMasterCatalogStorage()
        {
            _catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
        }

        /// <summary>
        /// Acts only in Default mode and selects the icon whose IconIndex matches the stored one.
        /// If several match, the last one wins, and each assignment saves. If none match, the first
        /// icon by name is chosen, and its index overwrites the stored IconIndex. First() throws if
        /// the icon list is empty.
        /// </summary>
        private void SyncIconIndex()
        {
            if (_symbolSettings.SymbolType == SymbolType.Default)
            {
                bool found = false;
                foreach (var partTypeIcon in AllPartTypeIcons.Where(partTypeIcon => partTypeIcon.IconIndex == _symbolSettings.IconIndex))
                {
                    SelectedComboBoxIcon = partTypeIcon;
                    found = true;
                }

                if (!found)
                {
                    SelectedComboBoxIcon = AllPartTypeIcons.First();
                }
            }
        }

        public ICommand SelectCustomImageCommand
        {
            get { return _selectCustomImageCommand ?? (_selectCustomImageCommand = new RelayCommand(SelectCustomImage)); }
        }

        public GeometryType GeometryType
        {
            get { return _featureType.GeometryType; }
        }

        public SymbolType SymbolType
        {
            get { return _tempSymbolType; }
            set
            {
                // don't use user defined if there is no user defined image
                if ((value == SymbolType.UserDefined) && (_symbolSettings.UserDefinedImage == null))
                {
                    // Only the shown type changes and nothing is saved. SelectedPartIcon then
                    // matches no branch and returns null until an image is chosen.
                    _tempSymbolType = value;
                }
                else
                {
                    // The type is saved first, so SyncIconIndex then sees it and realigns the
                    // combo box when switching to Default.
                    _symbolSettings.SymbolType = value;
                    _tempSymbolType = value;
                    _catalogStorage.Modify(_symbolSettings);
                    SyncIconIndex();
                }
                RaisePropertyChanged("SymbolType");
                RaisePropertyChanged("SelectedPartIcon");
            }
        }

        public SimpleSymbolType SimpleSymbolType
        {
            get { return _symbolSettings.SimpleSymbolType; }
            set
            {
                _symbolSettings.SimpleSymbolType = value;
                _catalogStorage.Modify(_symbolSettings);
                RaisePropertyChanged("SimpleSymbolType");
                RaisePropertyChanged("SelectedPartIcon");
            }
        }

        public IconSize SymbolSize
        {
            get { return _symbolSettings.SymbolSize; }
            set
            {
                _symbolSettings.SymbolSize = value;
                _catalogStorage.Modify(_symbolSettings);
                RaisePropertyChanged("SymbolSize");
                RaisePropertyChanged("SelectedPartIcon");
            }
        }

        public Color FillColor
        {
            get
            {
                if (_symbolSettings.Fill == null)
                {
                    // An unset fill is defaulted to white in memory; the getter does not save it,
                    // so it reaches storage only with the next Modify.
                    _symbolSettings.Fill = "ffffff";
                }
                return ColorHelper.GetColorFromHexString(_symbolSettings.Fill);
            }
            set
            {
                _symbolSettings.Fill = ColorHelper.ToHexColorString(value);
                _catalogStorage.Modify(_symbolSettings);
                RaisePropertyChanged("FillColor");
                RaisePropertyChanged("SelectedPartIcon");
            }
        }

        public Color BorderColor
        {
            get
            {
                if (_symbolSettings.BorderColor == null)
                {
                    // An unset border colour defaults to black in memory, not saved by this
                    // getter.
                    _symbolSettings.BorderColor = "000000";
                }
                return ColorHelper.GetColorFromHexString(_symbolSettings.BorderColor);
            }
            set
            {
                _symbolSettings.BorderColor = ColorHelper.ToHexColorString(value);
                _catalogStorage.Modify(_symbolSettings);
                RaisePropertyChanged("BorderColor");
            }
        }

        public int BorderWidth
        {
            get
            {
                // A polygon with zero thickness is raised to 1 in memory only, saved by a later
                // setter's Modify.
                if ((_symbolSettings.BorderThickness == 0) && (this.GeometryType == GeometryType.Polygon))
                {
                    _symbolSettings.BorderThickness = 1;
                }

                return _symbolSettings.BorderThickness;
            }
            set
            {
                _symbolSettings.BorderThickness = value;
                _catalogStorage.Modify(_symbolSettings);
                RaisePropertyChanged("BorderWidth");
                RaisePropertyChanged("SelectedPartIcon");
            }
        }

        public IOrderedEnumerable<FeatureTypeIcon> AllPartTypeIcons
        {
            // Fetched once as small default icons sorted by IconName and then cached, so the
            // setter is the only way to replace the list.
            get { return _partTypeIcons ?? (_partTypeIcons = _iconPack.GetPartTypeIcons(IconType.Default, IconSize.Small).OrderBy(name => name.IconName)); }
            set
            {
                _partTypeIcons = value;
                RaisePropertyChanged("AllPartTypeIcons");
            }
        }

        public FeatureTypeIcon SelectedComboBoxIcon
        {
            get { return _selectedIcon; }
            set
            {
                _selectedIcon = value;

                // Clearing the selection leaves the stored IconIndex unchanged.
                if (value != null)
                {
                    _symbolSettings.IconIndex = value.IconIndex;
                    _catalogStorage.Modify(_symbolSettings);
                }

                RaisePropertyChanged("SelectedComboBoxIcon");
                RaisePropertyChanged("SelectedPartIcon");
            }
        }

        public Image SelectedPartIcon
        {
            get
            {
                // The preview is chosen by the shown SymbolType. UserDefined with an image gives
                // that image, Default gives the pack icon at the stored size and index, and Simple
                // gives a generated bitmap drawn as a point whatever the feature geometry. Any
                // other case gives null.
                if ((SymbolType == SymbolType.UserDefined) && (_symbolSettings.UserDefinedImage != null))
                {
                    return _symbolSettings.UserDefinedImage.Image;
                }

                if (SymbolType == SymbolType.Default)
                {
                    return _iconPack.GetIcon(IconType.Default, _symbolSettings.SymbolSize, _symbolSettings.IconIndex);
                }

                if (SymbolType == SymbolType.Simple)
                {
                    return LegendIconMaker.GetBitmapIcon(_symbolSettings, _symbolSettings.SymbolSize, GeometryType.Point);
                }

                return null;
            }
        }

        public IList<SymbolType> SymbolTypes
        {
            // Lists every SymbolType enum value, built once and cached.
            get { return _symbolTypes ?? (_symbolTypes = ((IEnumerable<SymbolType>)Enum.GetValues(typeof(SymbolType))).ToList()); }
        }

        public IList<IconSize> SymbolSizes
        {
            get { return _symbolSizes ?? (_symbolSizes = new List<IconSize> { IconSize.ExtraSmall, IconSize.Small, IconSize.Medium, IconSize.Large }); }
        }

        public IList<SimpleSymbolType> SimpleSymbolTypes
        {
            get { return _simpleSymbolTypes ?? (_simpleSymbolTypes = new List<SimpleSymbolType> { SimpleSymbolType.Shape, SimpleSymbolType.Marker }); }
        }

        #region Methods

        public void SelectCustomImage()
        {
            using (var dialog = new System.Windows.Forms.OpenFileDialog())
            {
                dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
                dialog.Filter = "Image Files (*.png;*.jpg;*.gif;*.bmp)|*.png;*.jpg;*.gif;*.bmp";
                var dialogResult = dialog.ShowDialog();

                if (dialogResult == System.Windows.Forms.DialogResult.OK && !string.IsNullOrEmpty(dialog.FileName))
                {
                    var filename = dialog.FileName;
                    Image loadedImage = Image.FromFile(filename);
                    // Images over 48 px in either side are scaled to fit a 48 px box, keeping
                    // their aspect ratio. For example, 96×48 has a ratio of 2 and becomes 48×24,
                    // 48×96 has a ratio of 0.5 and becomes 24×48, and 100×100 becomes 48×48.
                    if (loadedImage.Width > 48 || loadedImage.Height > 48)
                    {
                        var aspectRatio = (double)loadedImage.Width / loadedImage.Height;
                        int thumbWidth = 48;
                        int thumbHeight = 48;
                        if (loadedImage.Width > loadedImage.Height)
                        {
                            thumbHeight = (int) (thumbHeight/aspectRatio);
                        }
                        else if (loadedImage.Width < loadedImage.Height)
                        {
                            thumbWidth = (int)(thumbWidth * aspectRatio);
                        }

                        loadedImage = loadedImage.GetThumbnailImage(thumbWidth, thumbHeight, ThumbnailCallback, IntPtr.Zero);
                    }

                    var fileInfo = new FileInfo(filename);

                    // Extensions that match no case keep the Bmp default.
                    StorableImageFormat format = StorableImageFormat.Bmp;
                    switch (fileInfo.Extension.TrimToSafeLength())
                    {
                        case ".jpg":
                            format = StorableImageFormat.Jpeg;
                            break;
                        case ".png":
                            format = StorableImageFormat.Png;                     
                            break;
                        case ".gif":
                            format = StorableImageFormat.Gif;
                            break;
                        case ".bmp":
                            format = StorableImageFormat.Bmp;
                            break;
                    }

                    var loadedStorableImage = new StorableImage(loadedImage, format);
                    _symbolSettings.UserDefinedImage = loadedStorableImage;
                    // Saves the image and the UserDefined type together in one Modify call.
                    _symbolSettings.SymbolType = SymbolType.UserDefined;
                    _catalogStorage.Modify(_symbolSettings);
                    RaisePropertyChanged("SelectedPartIcon");
                }
            }
        }

        /// <summary>
        /// Supplies the abort-callback argument that GetThumbnailImage requires.
        /// </summary>
        static private bool ThumbnailCallback()
        {
            return true;
        }

        #endregion

        #region Implementation of IDisposable
        
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Images are freed only if the icon list was built; each is disposed and then cleared.
            // The disposing == false path does nothing.
            if (disposing && _partTypeIcons != null)
            {
                foreach (FeatureTypeIcon icon in _partTypeIcons)
                {
                    icon.IconImage.Dispose();
                    icon.IconImage = null;
                }
            }
        }

        #endregion
    }
}
