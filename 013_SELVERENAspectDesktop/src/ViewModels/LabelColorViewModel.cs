/*
 * View model for a lightbox where the user picks a label color. OnLightboxLoad reads a layer
 * manager, an edits tracker and the selected graphic from a bundle built by GetLightboxBundle,
 * then shows the current color, taken from the graphic or from storage. Hiding the lightbox saves
 * the chosen color through the edits tracker on the label graphic that belongs to the selection,
 * and then raises HideRequested. MoreColorsSelected switches between two color views, updating the
 * toggle text and both visibility properties.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using ESRI.ArcGIS.Client;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Desktop.ArcGIS.Editing;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Logging;
// ReSharper disable UnusedMember.Global

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class LabelColorViewModel : ViewModelBase, ILightbox
    {
        #region Constants

        /// <summary>
        /// The keys shared by GetLightboxBundle and OnLightboxLoad; both must use these same
        /// strings.
        /// </summary>
        public const string MULTILAYER_MANAGER_KEY = "MultiLayerManager";
        public const string EDITS_TRACKER_KEY = "EditsTracker";
        public const string SELECTED_PART_KEY = "SelectedGraphic";

        #endregion

        #region Instance variables

        private EditsTracker _editTracker;
        /// <summary>
        /// This initial text matches MoreColorsSelected starting as false.
        /// </summary>
        private string _labelColorSelectorText = "More Colors";
        private ICommand _hideCmd;
        private bool _moreColorsSelected;
        private MultiLayerManager _multiLayerManager;
        private Color _selectedLabelColor;
        private Graphic _selectedPart;

        #endregion

        #region Properties

        public ICommand HideLightboxCommand
        {
            get { return _hideCmd ?? (_hideCmd = new RelayCommand(HideLightbox)); }
        }

        public bool MoreColorsSelected
        {
            get { return _moreColorsSelected; }
            set
            {
                _moreColorsSelected = value;

                // The toggle names the other view: "Standard Colors" while more colors are shown,
                // "More Colors" otherwise.
                LabelColorSelectorText = value ? "Standard Colors" : "More Colors";

                RaisePropertyChanged("MoreColorsSelected");
                // Both visibility properties are computed from MoreColorsSelected and have no
                // setters, so their change notifications are raised here.
                RaisePropertyChanged("MoreColorsVisibility");
                RaisePropertyChanged("StandardColorsVisibility");
            }
        }

        public string LabelColorSelectorText
        {
            get { return _labelColorSelectorText; }
            set
            {
                _labelColorSelectorText = value;
                RaisePropertyChanged("LabelColorSelectorText");
            }
        }

        public Visibility MoreColorsVisibility
        {
            get
            {
                if (!MoreColorsSelected)
                {
                    return Visibility.Collapsed;
                }

                return Visibility.Visible;
            }
        }

        public Visibility StandardColorsVisibility
        {
            get
            {
                if (!MoreColorsSelected)
                {
                    return Visibility.Visible;
                }

                return Visibility.Collapsed;
            }
        }

        public Color SelectedLabelColor
        {
            get { return _selectedLabelColor; }
            set
            {
                // An equal color returns early, so selecting the current color again raises no
                // notification.
                if (_selectedLabelColor == value)
                {
                    return;
                }

                _selectedLabelColor = value;
                RaisePropertyChanged("SelectedLabelColor");
            }
        }

        #endregion

        #region Events

        public event EventHandler<LightboxHideEventArgs> HideRequested;

        #endregion

        #region Lightbox impl

        public void OnLightboxLoad(System.Collections.Generic.Dictionary<string, object> bundle)
        {
            object multiLayerManagerObj;
            // A missing key leaves the out value null. The as-casts then give null, and a null
            // edits tracker fails at the ProjectStorage read further down.
            bundle.TryGetValue(MULTILAYER_MANAGER_KEY, out multiLayerManagerObj);

            object editTrackerObj;
            bundle.TryGetValue(EDITS_TRACKER_KEY, out editTrackerObj);

            object selectedGraphicObj;
            bundle.TryGetValue(SELECTED_PART_KEY, out selectedGraphicObj);
            _selectedPart = selectedGraphicObj as Graphic;

            _editTracker = (EditsTracker) editTrackerObj;
            _multiLayerManager = (multiLayerManagerObj as MultiLayerManager);

            // Set through the property so that the view is notified of the starting color.
            SelectedLabelColor = GetLabelColorFromGraphic(_selectedPart, _editTracker.ProjectStorage);
        }

        private void HideLightbox()
        {
            // Saves on every hide, even when the color was left unchanged.
            SaveLabelColor(_selectedLabelColor, _selectedPart);

            // With no subscribers the event is null, and it is skipped.
            if (HideRequested != null)
            {
                HideRequested(this, LightboxHideEventArgs.Empty);
            }
        }

        private void SaveLabelColor(Color selectedLabelColor, Graphic graphic)
        {
            SaveLabelColor(selectedLabelColor, graphic, _editTracker, _multiLayerManager);
        }

        #endregion

        #region Helpers

        /// <summary>
        /// A LabelGraphic is edited directly, while a SpatialFeatureGraphic or an
        /// AttachedGeometryGraphic is mapped to its feature's label graphic through the layer
        /// manager. If nothing resolves, including for a null graphic, the failure is logged and no
        /// edit is made.
        /// </summary>
        public static void SaveLabelColor(Color color, Graphic graphic, EditsTracker editsTracker,
            MultiLayerManager layerManager)
        {
            var labelGraphic = graphic as LabelGraphic;
            if (labelGraphic == null)
            {
                var spatialFeatureGraphic = graphic as SpatialFeatureGraphic;
                if (spatialFeatureGraphic != null)
                {
                    labelGraphic = layerManager.FindLabelGraphicFromProjectPart(spatialFeatureGraphic.SpatialFeature);
                }
                else
                {
                    var attachedGeomGraphic = graphic as AttachedGeometryGraphic;
                    if (attachedGeomGraphic != null)
                    {
                        var spatialFeatureModel = attachedGeomGraphic.SpatialFeature;
                        labelGraphic = layerManager.FindLabelGraphicFromProjectPart(spatialFeatureModel);
                    }
                }
            }

            if (labelGraphic != null)
            {
                editsTracker.EditLabelColor(color, labelGraphic);
            }
            else
            {
                ErrorLogger.Error("Failed to save label color for graphic " + graphic);
            }
        }

        /// <summary>
        /// For a LabelGraphic, the solid foreground brush on its symbol wins; otherwise the label
        /// stored under its part key is used. The other two graphic types look up the stored label
        /// by feature key. Any other case falls back to white.
        /// </summary>
        public static Color GetLabelColorFromGraphic(Graphic selectedPart, IProjectStorage projectStorage)
        {
            // LabelGraphic, SpatialFeatureGraphic or AttachedGeometryGraphic
            var labelGraphic = selectedPart as LabelGraphic;
            if (labelGraphic != null)
            {
                // try to pull the label color from the graphic.
                if (labelGraphic.Symbol != null && labelGraphic.Symbol.Foreground is SolidColorBrush)
                {
                    return ((SolidColorBrush) labelGraphic.Symbol.Foreground).Color;
                }
                else
                {
                    // fetch the FeatureLabel from storage
                    var featLabel = projectStorage.GetFeatureLabel(labelGraphic.PartKey);
                    if (featLabel != null)
                    {
                        // Stored label colors are hex strings, converted here.
                        return ColorHelper.GetColorFromHexString(featLabel.Color);
                    }
                }
            }

            var spatialFeatGraphic = selectedPart as SpatialFeatureGraphic;
            if (spatialFeatGraphic != null)
            {
                var featLabel = projectStorage.GetFeatureLabel(spatialFeatGraphic.SpatialFeature.Key);
                if (featLabel != null)
                {
                    return ColorHelper.GetColorFromHexString(featLabel.Color);
                }
            }

            var attachedGeomGraphic = selectedPart as AttachedGeometryGraphic;
            if (attachedGeomGraphic != null)
            {
                var spatialFeat = attachedGeomGraphic.SpatialFeature;
                var featLabel = projectStorage.GetFeatureLabel(spatialFeat.Key);
                if (featLabel != null)
                {
                    return ColorHelper.GetColorFromHexString(featLabel.Color);
                }
            }

            // Reached for a null selection, an unmatched graphic type or a missing stored label.
            return Colors.White;
        }

        /// <summary>
        /// The keys must be the same constants that OnLightboxLoad reads back.
        /// </summary>
        public static System.Collections.Generic.Dictionary<string, object> GetLightboxBundle(
            Graphic selectedGraphic, EditsTracker editTracker, MultiLayerManager layerManager)
        {
            var bundle = new System.Collections.Generic.Dictionary<string, object>
            {
                {MULTILAYER_MANAGER_KEY, layerManager},
                {EDITS_TRACKER_KEY, editTracker},
                {SELECTED_PART_KEY, selectedGraphic}
            };

            return bundle;
        }

        #endregion
    }
}
