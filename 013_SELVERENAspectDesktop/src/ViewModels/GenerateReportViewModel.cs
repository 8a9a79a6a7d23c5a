/*
 * Collects report settings in a lightbox dialog and turns the current map view into a ReportInfo
 * for display. A host opens it with the bundle from GetLightboxBundle. OnLightboxLoad stores the
 * map, layer manager, catalog manager, project storage and scale bar, and when asked to
 * invalidate, it rebuilds the attribute names offered as parts-list columns. ViewReport then
 * snapshots the map and scale bar and builds legend rows and parts-list tables, limited to what
 * lies inside the map extent. It raises HideRequested with a bundle that the host reads through
 * TryGetLightboxResult, so OnLightboxLoad has to run before ViewReport.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media.Imaging;

using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Toolkit;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;

using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common;
using SELVEREN.Common.Logging;

using Ninject;

using Point = ESRI.ArcGIS.Mobile.Geometries.Point;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class GenerateReportViewModel : ViewModelBase, ILightbox
    {
        /// <summary>
        /// Bundle keys shared by the static helpers and the instance. MAP, LAYER_MANAGER,
        /// CATALOG_MANAGER, PROJECT_STORAGE, SCALE_BAR and INVALIDATE are written by
        /// GetLightboxBundle and read in OnLightboxLoad. SHOW_REPORT and REPORT_INFO are written by
        /// GetLightboxHideBundle and read in TryGetLightboxResult, so renaming only one side breaks
        /// that hand-off.
        /// </summary>
        private const string SHOW_REPORT_KEY = "ShowReport";
        private const string PROJECT_STORAGE_KEY = "ProjectStorage";
        private const string CATALOG_MANAGER_KEY = "CatalogManager";
        private const string INVALIDATE_KEY = "Invalidate";
        private const string LAYER_MANAGER_KEY = "LayerManager";
        private const string MAP_KEY = "Map";
        private const string REPORT_INFO_KEY = "ReportInfo";
        private const string SCALE_BAR_KEY = "ScaleBar";

        private string _approvedBy;
        private CatalogManager _catalogManager;
        private ICommand _changeLogoCommand;
        private ICommand _clearCommand;
        private string _clientName;
        private ICommand _closeCommand;
        private string _disclaimer;
        private bool _imagesPerPage2;
        private bool _imagesPerPage4;
        private bool _imagesPerPage6;
        private bool _includePartImages;
        private bool _isGeneratingReport;
        private ILayerManager _layerManager;
        private string _legendTitle;
        private IEsriMap _map;
        private string _notes;
        private bool _paperSize11X17ButtonChecked;
        private bool _paperSize8_5X11ButtonChecked;
        private IProjectStorage _projectStorage;
        /// <summary>
        /// Holds the selectable column list. It is replaced by UpdateAttributes on every
        /// invalidating load and stays null until the first one, which keeps ViewReport disabled.
        /// </summary>
        private SelectScheduleAttributesViewModel _reportAttributes;
        private BitmapImage _reportLogo;
        private string _reportRevision;
        private string _reportTitle;
        private ICommand _viewReportCommand;
        private ScaleLine _scaleBar;

        /// <summary>
        /// Defaults are two images per page and 11x17 paper. The logo is built from the
        /// application's pack resource only when a WPF Application exists; otherwise an empty
        /// BitmapImage is used instead of resolving the pack URI.
        /// </summary>
        public GenerateReportViewModel()
        {
            ImagesPerPage2 = true;
            PaperSize11X17ButtonChecked = true;
            ReportLogo = Application.Current != null ? new BitmapImage(new Uri("pack://application:,,,/Images/AspectLogoSmall.png")) : new BitmapImage();
            LegendTitle = "Map Legend";
        }

        /// <summary>
        /// The paper size flags are independent booleans. GetPaperSize checks the 11x17 flag first,
        /// so if both are true 11x17 wins, and if both are false the report falls back to 8.5x11.
        /// </summary>
        public bool PaperSize8_5X11ButtonChecked
        {
            get { return _paperSize8_5X11ButtonChecked; }
            set
            {
                _paperSize8_5X11ButtonChecked = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => PaperSize8_5X11ButtonChecked));
            }
        }

        public bool PaperSize11X17ButtonChecked
        {
            get { return _paperSize11X17ButtonChecked; }
            set
            {
                _paperSize11X17ButtonChecked = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => PaperSize11X17ButtonChecked));
            }
        }

        public string ReportTitle
        {
            get { return _reportTitle; }
            set
            {
                _reportTitle = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ReportTitle));
            }
        }

        public string ClientName
        {
            get { return _clientName; }
            set
            {
                _clientName = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ClientName));
            }
        }

        public string ReportRevision
        {
            get { return _reportRevision; }
            set
            {
                _reportRevision = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ReportRevision));
            }
        }

        public string ApprovedBy
        {
            get { return _approvedBy; }
            set
            {
                _approvedBy = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ApprovedBy));
            }
        }

        public string Disclaimer
        {
            get { return _disclaimer; }
            set
            {
                _disclaimer = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => Disclaimer));
            }
        }

        public string LegendTitle
        {
            get { return _legendTitle; }
            set
            {
                _legendTitle = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => LegendTitle));
            }
        }

        public string Notes
        {
            get { return _notes; }
            set
            {
                _notes = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => Notes));
            }
        }

        public bool IncludePartImages
        {
            get { return _includePartImages; }
            set
            {
                _includePartImages = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => IncludePartImages));
            }
        }

        /// <summary>
        /// Like the paper size flags, these three are plain booleans; ImagesPerPage reads them in
        /// the order 2, 4, 6.
        /// </summary>
        public bool ImagesPerPage2
        {
            get { return _imagesPerPage2; }
            set
            {
                _imagesPerPage2 = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ImagesPerPage2));
            }
        }

        public bool ImagesPerPage4
        {
            get { return _imagesPerPage4; }
            set
            {
                _imagesPerPage4 = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ImagesPerPage4));
            }
        }

        public bool ImagesPerPage6
        {
            get { return _imagesPerPage6; }
            set
            {
                _imagesPerPage6 = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ImagesPerPage6));
            }
        }

        public SelectScheduleAttributesViewModel ReportAttributes
        {
            get { return _reportAttributes; }
            set
            {
                _reportAttributes = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ReportAttributes));
            }
        }

        /// <summary>
        /// Each command is created on first access and cached, so bindings always get the same
        /// instance. WPF re-queries their CanExecute predicates, and OnAttributeSelectionChanged
        /// forces that when the selection changes.
        /// </summary>
        public ICommand ClearCommand
        {
            get { return _clearCommand ?? (_clearCommand = new RelayCommand(Clear, CanClear)); }
        }

        public ICommand ViewReportCommand
        {
            get { return _viewReportCommand ?? (_viewReportCommand = new RelayCommand(ViewReport, CanViewReport)); }
        }

        public ICommand CloseCommand
        {
            get { return _closeCommand ?? (_closeCommand = new RelayCommand(Hide, CanHide)); }
        }

        public ICommand ChangeLogoCommand
        {
            get { return _changeLogoCommand ?? (_changeLogoCommand = new RelayCommand(ChangeLogo)); }
        }

        public BitmapImage ReportLogo
        {
            get { return _reportLogo; }
            set
            {
                _reportLogo = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ReportLogo));
            }
        }

        /// <summary>
        /// Set for the duration of ViewReport. While it is true, CanHide, CanClear and
        /// CanViewReport all return false.
        /// </summary>
        public bool IsGeneratingReport
        {
            get { return _isGeneratingReport; }
            set
            {
                _isGeneratingReport = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => IsGeneratingReport));
            }
        }

        /// <summary>
        /// Picks the first checked option in the order 2, 4, 6. When neither the 2 nor the 4 flag
        /// is set the result is 6, even if the 6 flag is also unset, so the value is always one of
        /// those three.
        /// </summary>
        protected int ImagesPerPage
        {
            get
            {
                if (ImagesPerPage2)
                {
                    return 2;
                }
                if (ImagesPerPage4)
                {
                    return 4;
                }
                return 6;
            }
        }

        /// <summary>
        /// Raised by both Hide overloads. The bundle is null when the dialog closes without a
        /// report, and carries a ReportInfo after ViewReport.
        /// </summary>
        public event EventHandler<LightboxHideEventArgs> HideRequested;

        #region ILightbox Members

        /// <summary>
        /// Reads the bundle built by GetLightboxBundle, and each lookup tolerates a missing key.
        /// The layer manager, map, catalog manager and project storage must arrive with the
        /// expected types, or an ArgumentNullException is thrown. The scale bar is optional and
        /// stays null when absent, while the invalidate entry is unboxed directly as a bool.
        /// </summary>
        public void OnLightboxLoad(Dictionary<string, object> bundle)
        {
            object map;
            bundle.TryGetValue(MAP_KEY, out map);
            object invalidate;
            bundle.TryGetValue(INVALIDATE_KEY, out invalidate);
            object layerManager;
            bundle.TryGetValue(LAYER_MANAGER_KEY, out layerManager);
            object catalogManager;
            bundle.TryGetValue(CATALOG_MANAGER_KEY, out catalogManager);
            object projectStorage;
            bundle.TryGetValue(PROJECT_STORAGE_KEY, out projectStorage);
            object scaleBar;
            bundle.TryGetValue(SCALE_BAR_KEY, out scaleBar);
            _scaleBar = scaleBar as ScaleLine;
            _map = map as IEsriMap;
            _layerManager = layerManager as ILayerManager;
            _projectStorage = projectStorage as IProjectStorage;
            _catalogManager = catalogManager as CatalogManager;
            if (_layerManager == null || _map == null || _catalogManager == null || _projectStorage == null)
            {
                throw new ArgumentNullException();
            }
            // With invalidate false, the previous ReportAttributes and so the user's column
            // selection are kept. With true, the list is rebuilt from the current project and map.
            if (false == (bool) invalidate)
            {
                return;
            }
            SetupForReport();
        }

        #endregion

        private bool CanHide()
        {
            if (IsGeneratingReport)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds a name-to-selected map of candidate parts-list columns, all starting unselected.
        /// A feature type counts if it has features and its layer overlaps the map extent, or
        /// always when the map has no extent; only its first feature's attributes are read,
        /// skipping "Label Position" and image-typed ones. Catalog fields and categories are added
        /// for every type with an existing catalog, visible or not. The ContainsKey checks drop
        /// duplicates, so a name shared by several types appears once.
        /// </summary>
        private void SetupForReport()
        {
            IList<SpatialFeatureType> featureTypes = _projectStorage.GetFeatureLayerList();
            Dictionary<string, bool> allPartAttributes = new Dictionary<string, bool>();
            foreach (SpatialFeatureType featureType in featureTypes)
            {
                IList<SpatialFeature> features = _projectStorage.GetFeatureListByType(featureType.LayerKey);
                if (features != null && features.Count > 0)
                {
                    // The GetLayer result is dereferenced here, so whenever the map has an extent,
                    // each feature type with features is expected to have a layer in the layer
                    // manager.
                    if (_map.Extent == null || _map.Extent.Intersects(_layerManager.GetLayer(featureType.LayerKey).FullExtent))
                    {
                        IList<FeatureAttribute> allAttributes = _projectStorage.GetAttributeListForFeature(features[0].Key);
                        foreach (FeatureAttribute attribute in allAttributes)
                        {
                            if (!allPartAttributes.ContainsKey(attribute.Name) && !"Label Position".Equals(attribute.Name) && attribute.DataType != AttributeDataType.Image)
                            {
                                allPartAttributes.Add(attribute.Name, false);
                            }
                        }
                    }
                }
                if (_catalogManager.HasExistingCatalog(featureType.CatalogId))
                {
                    // LoadPartCatalog switches CurrentCatalog, so it must run before Storage is
                    // read. After the loop, the catalog manager is left on the last catalog loaded
                    // here.
                    _catalogManager.LoadPartCatalog(featureType.CatalogId);
                    CatalogStorage storage = _catalogManager.CurrentCatalog.Storage;
                    foreach (InFieldAttribute attribute in storage.GetAdditionalInfoFields(featureType.Name))
                    {
                        if (!allPartAttributes.ContainsKey(attribute.FieldName))
                        {
                            allPartAttributes.Add(attribute.FieldName, false);
                        }
                    }
                    foreach (CatalogAttribute catalogAttribue in storage.GetCategories(featureType.Name))
                    {
                        if (!allPartAttributes.ContainsKey(catalogAttribue.CatalogAttributeKey.CategoryName))
                        {
                            allPartAttributes.Add(catalogAttribue.CatalogAttributeKey.CategoryName, false);
                        }
                    }
                }
            }
            // "Image" is removed even if a catalog field added it. "Part Geometry" and "Label" are
            // always offered because CreatePartsListDataTableFromMap fills those two columns
            // itself rather than from feature data tags.
            allPartAttributes.Remove("Image");
            if (!allPartAttributes.ContainsKey("Part Geometry"))
            {
                allPartAttributes.Add("Part Geometry", false);
            }
            if (!allPartAttributes.ContainsKey("Label"))
            {
                allPartAttributes.Add("Label", false);
            }
            UpdateAttributes(allPartAttributes);
        }

        /// <summary>
        /// Replaces the logo only when the user confirms a file; cancelling keeps the current one.
        /// The chosen file path becomes the UriSource, and since its host differs from the pack
        /// host, CreateReportInfo passes it on as CompanyLogoSource.
        /// </summary>
        private void ChangeLogo()
        {
            System.Windows.Forms.OpenFileDialog fileOpenDialog = new System.Windows.Forms.OpenFileDialog { Filter = "Image files (.jpg, .jpeg, .bmp, .gif, .png)|*.jpg;*.jpeg;*.bmp;*.gif; *.png" };
            if (fileOpenDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                ReportLogo = new BitmapImage(new Uri(fileOpenDialog.FileName));
            }
        }

        /// <summary>
        /// Closing without a report sends a null bundle, which TryGetLightboxResult treats as a
        /// failed result.
        /// </summary>
        private void Hide()
        {
            Hide(null);
        }

        /// <summary>
        /// Requires an attribute list from an invalidating load and no report in progress.
        /// </summary>
        private bool CanViewReport()
        {
            if (ReportAttributes == null)
            {
                return false;
            }
            if (IsGeneratingReport)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Runs synchronously, building the base ReportInfo, then the native map snapshot, then the
        /// legend. With columns selected, a header table of columns only and a summary table with
        /// rows are built in two passes; images from the second pass are kept only if part images
        /// are requested. With no columns but images requested, the summary pass still runs to
        /// gather images. IsGeneratingReport is cleared before hiding, so the commands are enabled
        /// again if the dialog reopens.
        /// </summary>
        private void ViewReport()
        {
            IsGeneratingReport = true;
            ReportInfo reportInfo = CreateReportInfo();
            reportInfo.ReportMap = LegendIconMaker.GetMapSnapShot(_map.GetNativeMap());
            reportInfo.LegendData = CreateLegendList();
            List<string> attributes = ReportAttributes.GetSelectedAttributes();
            reportInfo.IncludePartsList = attributes != null && attributes.Count > 0;
            if (attributes != null && attributes.Count > 0)
            {
                reportInfo.PartListHeader = CreatePartsListDataTableFromMap(true);
                IList<Tuple<string, ImageAttribute>> allImages;
                reportInfo.PartListSummary = CreatePartsListDataTableFromMap(false, out allImages);
                if (IncludePartImages)
                {
                    reportInfo.PartsImageList = allImages;
                }
            }
            else if (IncludePartImages)
            {
                IList<Tuple<string, ImageAttribute>> allImages;
                reportInfo.PartListSummary = CreatePartsListDataTableFromMap(false, out allImages);
                reportInfo.PartsImageList = allImages;
            }
            IsGeneratingReport = false;
            Hide(GetLightboxHideBundle(reportInfo));
        }

        /// <summary>
        /// Returns PartRecord rows (icon, text) for the legend. There is one row per visible part
        /// layer, or one per sketch graphic inside the map extent, padded with blank records to at
        /// least 12.
        /// </summary>
        private ArrayList CreateLegendList()
        {
            ArrayList legendData = new ArrayList();
            int partTypeCount = 0;
            foreach (MultiLayer layer in _layerManager.ObjectLayers)
            {
                // Layers with nothing visible, with hidden features, or with a known extent
                // outside the map view get no entry. A layer whose FullExtent is null passes the
                // extent check.
                if (layer.TotalVisibleGraphics == 0)
                {
                    continue;
                }
                if (layer.FeaturesLayer.FullExtent != null && (!layer.FeaturesVisible || !layer.FeaturesLayer.FullExtent.Intersects(_map.Extent)))
                {
                    continue;
                }
                FilterableLayer featuresLayer = layer.FeaturesLayer;
                if (featuresLayer == null)
                {                    
                    continue;
                }
                SpatialFeatureLayer spatialFeatureLayer = featuresLayer as SpatialFeatureLayer;
                if (spatialFeatureLayer != null)
                {
                    // Project-level symbol settings take priority. Without them the catalog
                    // settings are used, and the icon is always drawn as a polyline.
                    SymbolSettings symbolSettings = LayerFactory.GetSymbolSettingsForProject(spatialFeatureLayer.LayerKey);
                    if (symbolSettings == null)
                    {
                        symbolSettings = LayerFactory.GetSymbolSettingsForCatalog(spatialFeatureLayer.LayerKey);
                        partTypeCount ++;
                        Bitmap partTypeBitmap = LegendIconMaker.GetBitmapIcon(symbolSettings, IconSize.Normal, GeometryType.Polyline);
                        legendData.Add(new PartRecord(partTypeBitmap, layer.LayerName));
                    }
                    else
                    {
                        // The geometry type comes from the first visible graphic only. Polygons
                        // and polylines get a shape-specific icon and other types the default
                        // icon; a first graphic that is not a SpatialFeatureGraphic also gets the
                        // default icon.
                        List<Graphic> graphics = new List<Graphic>(layer.FeaturesLayer.VisibleGraphics.Values);
                        if (graphics.Count > 0 && graphics[0] is SpatialFeatureGraphic)
                        {
                            GeometryType type = ((SpatialFeatureGraphic) graphics[0]).SpatialFeature.FeatureType.GeometryType;
                            Bitmap partTypeBitmap = type == GeometryType.Polygon || type == GeometryType.Polyline ? LegendIconMaker.GetBitmapIcon(symbolSettings, IconSize.Normal, type) : LegendIconMaker.GetBitmapIcon(symbolSettings, IconSize.Normal);
                            legendData.Add(new PartRecord(partTypeBitmap, layer.LayerName));
                        }
                        else
                        {
                            Bitmap partTypeBitmap = LegendIconMaker.GetBitmapIcon(symbolSettings, IconSize.Normal);
                            legendData.Add(new PartRecord(partTypeBitmap, layer.LayerName));
                        }
                        partTypeCount++;
                    }
                }
                else
                {
                    // Any features layer that is not a SpatialFeatureLayer is cast to
                    // AttachedGeometryLayer. Each of its graphics inside the map extent gets its
                    // own entry, with its label graphic's text or an empty string.
                    AttachedGeometryLayer sketchLayer = (AttachedGeometryLayer)layer.FeaturesLayer;
                    foreach (AttachedGeometryGraphic graphic in sketchLayer.VisibleGraphics.Values)
                    {
                        if(!graphic.Geometry.Extent.Intersects(_map.Extent))
                        {
                            continue;
                        }
                        Bitmap symbolBitmapIcon = LegendIconMaker.GetBitmapIcon(graphic.GetSymbolSettings(), IconSize.Normal, graphic.GeometryType);
                        LabelGraphic label = layer.LabelsLayer.FindGraphic(graphic.SpatialFeature.Key);
                        legendData.Add(label != null ? new PartRecord(symbolBitmapIcon, label.Symbol.Text) : new PartRecord(symbolBitmapIcon, string.Empty));
                        partTypeCount ++;
                    }
                }
            }
            // partTypeCount counts exactly the records added above. For example, 5 entries get 7
            // blank PartRecords for a total of 12, and 12 or more entries get none.
            for (int i = partTypeCount; i < 12; i++)
            {
                legendData.Add(new PartRecord(null, ""));
            }
            return legendData;
        }

        /// <summary>
        /// Does nothing when no handler is subscribed.
        /// </summary>
        private void Hide(Dictionary<string, object> bundle)
        {
            if (HideRequested != null)
            {
                HideRequested(this, new LightboxHideEventArgs(bundle));
            }
        }

        /// <summary>
        /// SHOW_REPORT is true exactly when a ReportInfo is passed.
        /// </summary>
        private Dictionary<string, object> GetLightboxHideBundle(ReportInfo reportInfo)
        {
            return new Dictionary<string, object>
            {
                {SHOW_REPORT_KEY, reportInfo != null},
                {REPORT_INFO_KEY, reportInfo}
            };
        }

        /// <summary>
        /// Copies the dialog fields, project name, location and creator, and the scale bar snapshot
        /// into a new ReportInfo. MapName and MapAddress get the prefixes "Project: " and
        /// "Location: ", and the paper size comes from GetPaperSize.
        /// </summary>
        private ReportInfo CreateReportInfo()
        {
            ProjectInfo projectInfo = _projectStorage.GetProjectInfo();
            ReportInfo reportInfo = new ReportInfo
            {
                ApprovedBy = ApprovedBy,
                Client = ClientName,
                Disclaimer = Disclaimer,
                Notes = Notes,
                Revision = ReportRevision,
                Title = ReportTitle,
                MapLegendHeader = LegendTitle,
                MapName = "Project: " + projectInfo.Name,
                MapAddress = "Location: " + projectInfo.Location,
                CreatedBy = projectInfo.CreatedBy,
                IncludePartImages = IncludePartImages,
                ImagesPerPage = ImagesPerPage,
                ScaleBarImage = LegendIconMaker.GetScaleBarSnapshot(_scaleBar),
                ScaleBar = _scaleBar,
                PaperSize = GetPaperSize()
            };
            //only set if user updated logo from default (otherwise it will have a uri but the host will be this which doesnt exist
            if(Application.Current != null && ReportLogo != null && ReportLogo.UriSource != null && ReportLogo.UriSource.Host != "application:,,,")
                reportInfo.CompanyLogoSource = ReportLogo.UriSource;
            return reportInfo;
        }

        /// <summary>
        /// Only the 11x17 flag is consulted; any other state maps to EightByEleven.
        /// </summary>
        private ReportInfo.ReportSize GetPaperSize()
        {
            if (PaperSize11X17ButtonChecked)
            {
                return ReportInfo.ReportSize.ElevenBySeventeen;
            }
            return ReportInfo.ReportSize.EightByEleven;
        }

        private bool CanClear()
        {
            if (IsGeneratingReport)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Resets only the text fields, the column selection and the part-image flag; paper size,
        /// images per page and the logo are kept. LegendTitle becomes empty rather than its
        /// constructor default. ReportAttributes must be set, since DeselectAll is called on it.
        /// </summary>
        private void Clear()
        {
            ApprovedBy = string.Empty;
            ClientName = string.Empty;
            Disclaimer = string.Empty;
            Notes = string.Empty;
            ReportRevision = string.Empty;
            ReportTitle = string.Empty;
            LegendTitle = string.Empty;
            ReportAttributes.DeselectAll();            
            IncludePartImages = false;
        }

        /// <summary>
        /// Unsubscribing from the old list before replacing it stops a discarded list from still
        /// triggering command re-evaluation. The new list starts from the map built in
        /// SetupForReport.
        /// </summary>
        private void UpdateAttributes(Dictionary<string, bool> allPartAttributes)
        {
            if (ReportAttributes != null)
            {
                ReportAttributes.UpdateSelected -= OnAttributeSelectionChanged;
            }
            ReportAttributes = new SelectScheduleAttributesViewModel(allPartAttributes);            
            ReportAttributes.UpdateSelected += OnAttributeSelectionChanged;
        }

        /// <summary>
        /// Asks WPF to requery the CanExecute of every command, so the enabled state of ViewReport
        /// and the others refreshes after a selection change.
        /// </summary>
        private void OnAttributeSelectionChanged()
        {
            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Builds the bundle that OnLightboxLoad expects. The invalidate value is boxed as a bool,
        /// which OnLightboxLoad unboxes directly.
        /// </summary>
        public static Dictionary<string, object> GetLightboxBundle(IEsriMap map, ILayerManager layerManager, bool invalidate, IProjectStorage projectStorage, CatalogManager catalogManager, ScaleLine scaleBar)
        {
            return new Dictionary<string, object>
            {
                { MAP_KEY, map },
                { LAYER_MANAGER_KEY, layerManager },
                { INVALIDATE_KEY, invalidate },
                { CATALOG_MANAGER_KEY, catalogManager },
                { PROJECT_STORAGE_KEY, projectStorage },
                { SCALE_BAR_KEY, scaleBar }
            };
        }

        /// <summary>
        /// Returns false only for a null bundle, after logging. Otherwise it returns true even when
        /// keys are missing: reportInfo is null if absent or of another type, and showReport is
        /// false when its key is absent.
        /// </summary>
        public static bool TryGetLightboxResult(Dictionary<string, object> bundle, out bool showReport, out ReportInfo reportInfo)
        {
            if (bundle == null)
            {
                ErrorLogger.Error("GenerateReport Lightbox result bundle cannot be null");
                showReport = false;
                reportInfo = null;
                return false;
            }
            object reportInfoResult;
            bundle.TryGetValue(REPORT_INFO_KEY, out reportInfoResult);
            reportInfo = reportInfoResult as ReportInfo;
            object showReportResult;

            if (bundle.TryGetValue(SHOW_REPORT_KEY, out showReportResult))
            {
                showReport = (bool) showReportResult;
            }
            else
            {
                showReport = false;
            }
            return true;
        }

        /// <summary>
        /// Overload that discards the collected images; ViewReport uses it for the header-only
        /// table, where none are gathered anyway.
        /// </summary>
        private DataTable CreatePartsListDataTableFromMap(bool headersOnly)
        {
            IList<Tuple<string, ImageAttribute>> partImages;
            return CreatePartsListDataTableFromMap(headersOnly, out partImages);
        }

        /// <summary>
        /// Builds one string column per selected attribute, in the order GetSelectedAttributes
        /// returns them. labelColumn holds the index of the column named "label" in any letter
        /// case; for ["Part Geometry", "Label", "Material"] it is 1, and with no match it stays -1.
        /// With headersOnly, the empty table is returned right after the columns are added.
        /// </summary>
        private DataTable CreatePartsListDataTableFromMap(bool headersOnly, out IList<Tuple<string, ImageAttribute>> partImages)
        {
            partImages = new List<Tuple<string, ImageAttribute>>();
            IProjectStorage storage = _projectStorage;
            IList<SpatialFeatureType> featureTypes = storage.GetFeatureLayerList();
            List<string> attributes = ReportAttributes.GetSelectedAttributes();
            DataTable partListDataTable = new DataTable();
            int labelColumn = -1;
            int count = 0;
            foreach (string attribute in attributes)
            {
                partListDataTable.Columns.Add(attribute);
                if (attribute.ToLower() == "label")
                {
                    labelColumn = count;
                }
                count++;
            }
            if (headersOnly)
            {
                return partListDataTable;
            }
            partImages.Clear();
            // Rows come only from feature types whose part type is visible, whose layer exists
            // with a features layer, and whose known extent intersects the map extent.
            foreach (SpatialFeatureType featureType in featureTypes)
            {
                MultiLayer layer = _layerManager.GetLayer(featureType.LayerKey);
                if (ManageProjectViewModel.IsPartTypeVisible(featureType.LayerKey, _layerManager) && layer != null && layer.FeaturesLayer != null && layer.FeaturesLayer.FullExtent != null && layer.FeaturesLayer.FullExtent.Intersects(_map.Extent))
                {
                    IList<SpatialFeature> features = storage.GetFeatureListByType(featureType.LayerKey);
                    foreach (SpatialFeature feature in features)
                    {
                        LabelGraphic labelGr = layer.LabelsLayer.FindGraphic(feature.Key);
                        SpatialFeatureGraphic partGr = _layerManager.FindPartGraphicFromProjectPart(feature);
                        FilterableLayer featuresLayer = layer.FeaturesLayer;
                        // Features filtered out of the visible graphics are skipped. A feature is
                        // kept when its label or its part geometry lies inside the map extent.
                        if(featuresLayer != null && !featuresLayer.VisibleGraphics.ContainsKey(feature.Key))
                            continue;
                        if ((labelGr == null || !labelGr.Geometry.Extent.Intersects(_map.Extent)) && !partGr.Geometry.Extent.Intersects(_map.Extent))
                        {
                            continue;
                        }
                        List<string> values = new List<string>();
                        foreach (string attributeName in attributes)
                        {
                            switch (attributeName)
                            {
                                // The cases return a value through continue, so every selected
                                // attribute adds exactly one cell, and the row keeps the same
                                // column order as the table. Image data types log an error and
                                // add an empty cell.
                                case "Part Geometry":
                                    string geometryInfo = GetGeometryInfo(feature.Geometry);
                                    values.Add(geometryInfo);
                                    continue;
                                case "Label":
                                    FeatureLabel label = storage.GetFeatureLabel(feature.Key);
                                    // Falls back to the feature type name when no label is stored.
                                    values.Add(label != null ? label.Text : feature.FeatureType.Name);
                                    continue;
                                case "Coverage":
                                    GeometryAttribute geoAttribute = feature.GetDataTag<GeometryAttribute>(storage, "Coverage");
                                    if (geoAttribute != null)
                                    {
                                        Geometry geo = geoAttribute.Value;
                                        values.Add(GetGeometryInfo(geo));
                                    }
                                    else
                                    {
                                        values.Add(string.Empty);
                                    }
                                    continue;
                                default:
                                    FeatureAttribute attributeValue = feature.GetDataTag(storage, attributeName);
                                    if (attributeValue != null)
                                    {
                                        object value = attributeValue.GetValue();
                                        switch (attributeValue.DataType)
                                        {
                                            // Text uses ToString and integers the invariant
                                            // culture. Decimals keep one to six decimal places, so
                                            // 3 becomes "3.0" and 2.1234567 becomes "2.123457".
                                            // Dates use the current culture's long date pattern.
                                            case AttributeDataType.Text:
                                                values.Add(value == null ? string.Empty : value.ToString());
                                                break;
                                            case AttributeDataType.Integer:
                                                values.Add(value == null ? string.Empty : ((int) value).ToString(CultureInfo.InvariantCulture));
                                                break;
                                            case AttributeDataType.Decimal:
                                                values.Add(value == null ? string.Empty : ((double) value).ToString("0.0#####"));
                                                break;
                                            case AttributeDataType.DateTime:
                                                values.Add(value == null ? string.Empty : ((DateTime) value).ToLongDateString());
                                                break;
                                            case AttributeDataType.JPEGImageFile:
                                            case AttributeDataType.BitmapImageFile:
                                            case AttributeDataType.GIFImageFile:
                                            case AttributeDataType.PNGImageFile:
                                            case AttributeDataType.Image:
                                                ErrorLogger.Error("DataTag Datatype not supported in report at this point: " + attributeName + " type: " + attributeValue.DataType);
                                                values.Add(string.Empty);
                                                break;
                                            default:
                                                // Any other data type throws, and the exception
                                                // propagates out of this method.
                                                throw new ArgumentOutOfRangeException();
                                        }
                                    }
                                    else
                                    {
                                        values.Add(string.Empty);
                                    }
                                    continue;
                            }
                        }
                        // values holds one entry per column, so the row matches the table's column
                        // count.
                        partListDataTable.Rows.Add(values.ToArray());
                        if (IncludePartImages)
                        {
                            // Only JPEG image tags are gathered, and each is paired with the row's
                            // label cell as its part id.
                            IList<JpegImageAttribute> images = feature.GetDataTags<JpegImageAttribute>(storage);
                            if (images != null)
                            {
                                foreach (JpegImageAttribute image in images)
                                {
                                    string partId;
                                    // With labelColumn at -1 the index is out of range, so the
                                    // exception is caught and the image gets an empty part id.
                                    try
                                    {
                                        partId = values[labelColumn];
                                    }
                                    catch
                                    {
                                        partId = string.Empty;
                                    }
                                    // Images whose file is missing are left out. They are logged
                                    // at debug level only when the feature has a label to name
                                    // them.
                                    if (image.Exists)
                                    {
                                        partImages.Add(new Tuple<string, ImageAttribute>(partId, image));
                                    }
                                    else
                                    {
                                        FeatureLabel label = _projectStorage.GetFeatureLabel(feature.Key);
                                        if (label != null)
                                        {
                                            ErrorLogger.Debug(string.Format("Image may be corrupt or gone on part {0} {1} {2}", feature.Key.Id, feature.Key.ClientId, label.Text));
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return partListDataTable;
        }

        /// <summary>
        /// Formats a geometry as text for a parts-list cell. Points are read as coordinates in
        /// spatial reference 102100, converted to WGS84, and printed as latitude (Y) then longitude
        /// (X) with default number formatting. Polylines give length and polygons give area in the
        /// preferred unit, rounded to three decimals; for example, 12.34567 in English units
        /// becomes "12.346 ft". Other geometries, including null, give an empty string.
        /// </summary>
        internal static string GetGeometryInfo(Geometry geometry)
        {            
            if (geometry is Point)
            {
                SpatialReference sr = SpatialReference.Create(102100);
                Coordinate wgs84Coordinate = sr.ToWgs84(((Point) geometry).Coordinate);
                return "Latitude: " + wgs84Coordinate.Y + " Longitude: " + wgs84Coordinate.X;
            }

            // Preferences are resolved from the Ninject kernel only for non-point geometries, so
            // App.Kernel must be set up before lines or polygons are formatted.
            Preferences preferences = App.Kernel.Get<Preferences>();

            if (geometry is Polyline)
            {
                Polyline polyGeometry = (Polyline) geometry;
                string unit = preferences.MeasureUnit == MeasureUnit.English ? " ft" : " m";
                double length = polyGeometry.GetLength(preferences.MeasureUnit);
                string lengthStr = length.ToString("0.###") + unit;
                return lengthStr;
            }
            if (geometry is Polygon)
            {
                Polygon polyGeometry = (Polygon) geometry;
                string area = polyGeometry.GetArea(preferences.MeasureUnit).ToString("0.###") + (preferences.MeasureUnit == MeasureUnit.English ? " ft²" : " m²");
                return area;
            }
            return string.Empty;
        }
    }
}
