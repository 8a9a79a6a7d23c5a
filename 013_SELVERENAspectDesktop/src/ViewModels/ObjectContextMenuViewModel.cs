/*
 * Backs the right-click menu for a single map graphic. The view calls Reset with the map view
 * model and the clicked graphic; Reset stores both, looks up the current project's storage and
 * sets the displayed name from the feature label. Each lazily created RelayCommand checks
 * IsStateValid and, for the editing commands, the map's edit mode before it allows its action.
 * Label and coverage graphics are resolved through the project storage to the part graphic that
 * owns them before they are deleted or recoloured. The actions themselves are delegated to the map
 * view model's commands.
 */
using GalaSoft.MvvmLight;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Desktop.ArcGIS;
using ESRI.ArcGIS.Client;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Logging;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class ObjectContextMenuViewModel : ViewModelBase
    {
        #region private

        private IMapViewModel _mapViewModel;
        private Graphic _currentGraphic;
        private string _selectedName;
        private IProjectStorage _projectStorage;
        private ICommand _viewAttributesCommand;
        private ICommand _deleteCommand;
        private ICommand _symbologyCmd;
        private ICommand _coverageCmd;
        private ICommand _labelColorCmd;
        private ICommand _addAreaCmd;

        #endregion

        #region public methods

        /// <summary>
        /// The suffix depends on _currentGraphic, so the graphic must be assigned before this
        /// setter runs. Example: label text "Valve 12" on a coverage graphic shows "Valve 12
        /// (Coverage)".
        /// </summary>
        public string SelectedName
        {
            get { return _selectedName; }
            private set 
            {
                _selectedName = value;

                if (_currentGraphic is AttachedGeometryGraphic)
                {
                    _selectedName += " (Coverage)";
                }
                else if (_currentGraphic is LabelGraphic)
                {
                    _selectedName += " (Label)";
                }

                RaisePropertyChanged("SelectedName");
            }
        }

        public ICommand ViewAttributesCommand
        {
            get
            {
                // Created on first access and then reused; RelayCommand asks CanViewAttributes
                // whenever WPF requery runs.
                return _viewAttributesCommand ?? (_viewAttributesCommand = new RelayCommand(ViewAttributes, CanViewAttributes));
            }
        }

        public ICommand DeleteCommand
        {
            get
            {
                return _deleteCommand ?? (_deleteCommand = new RelayCommand(Delete, CanDelete));
            }
        }

        /// <summary>
        /// Reset raises a notification for this value, because it reads through to the map view
        /// model and can change between menu openings.
        /// </summary>
        public bool InEditMode
        {
            get
            {
                if (_mapViewModel == null)
                    return false;
                return _mapViewModel.EditingEnabled;
            }
        }

        public ICommand ChangeSymbologyCommand
        {
            get
            {
                return _symbologyCmd ?? (_symbologyCmd = new RelayCommand(ChangeSymbology, CanChangeSymbology));
            }
        }

        /// <summary>
        /// Requires a valid state, a map that can switch to Select mode, edit mode, and a coverage
        /// graphic.
        /// </summary>
        private bool CanChangeSymbology()
        {
            if (!IsStateValid())
            {
                return false;
            }
            if (!_mapViewModel.SetMapModeCommand.CanExecute(MapMode.Select))
            {
                return false;
            }
            if (!InEditMode)
            {
                return false;
            }
            //only for attached geometry graphic
            if (_currentGraphic is AttachedGeometryGraphic)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Switches the map to Select mode and marks the graphic selected before the symbology
        /// command receives it.
        /// </summary>
        private void ChangeSymbology()
        {
            _mapViewModel.SetMapModeCommand.Execute(MapMode.Select);
            _currentGraphic.Selected = true;
            _mapViewModel.SymbologySelectedCommand.Execute(_currentGraphic);
        }

        public ICommand AddValveCoverageCommand
        {
            get
            {
                return _coverageCmd ?? (_coverageCmd = new RelayCommand(AddCoverage, CanAddCoverage));
            }
        }

        private bool CanAddCoverage()
        {
            if (!IsStateValid())
            {
                return false;
            }

            if (!InEditMode)
            {
                return false;
            }

            // The map view model decides whether the graphic's part type supports valve coverage.
            if (!_mapViewModel.CheckIfSelectedPartCanHaveValveCoverage(_currentGraphic))
            {
                return false;
            }

            return true;
        }

        private void AddCoverage()
        {
            _mapViewModel.SelectedGraphic = _currentGraphic;
            // The command is checked again at execution time because the map mode may have changed
            // since the menu was enabled.
            if (_mapViewModel.SetMapModeCommand.CanExecute(MapMode.AddCoverage))
            {
                _mapViewModel.SetMapModeCommand.Execute(MapMode.AddCoverage);
            }
        }

        public ICommand EditLabelColorCommand
        {
            get
            {
                return _labelColorCmd ?? (_labelColorCmd = new RelayCommand(EditLabelColor, CanEditLabelColor));
            }
        }

        private bool CanEditLabelColor()
        {
            if (!IsStateValid())
            {
                return false;
            }
            if (!_mapViewModel.SetMapModeCommand.CanExecute(MapMode.Select))
            {
                return false;
            }
            if (!InEditMode)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Label colour belongs to the part, so coverage and label graphics are replaced by their
        /// owning part graphic, looked up by feature key.
        /// </summary>
        private void EditLabelColor()
        {
            if (_currentGraphic is AttachedGeometryGraphic)
            {
                _currentGraphic = _mapViewModel.LayerManager.FindPartGraphicFromProjectPart(_projectStorage.GetFeature(((AttachedGeometryGraphic)_currentGraphic).SpatialFeature.Key));
            }

            // This check runs after the coverage lookup, so it only applies when the graphic was a
            // label from the start.
            if (_currentGraphic is LabelGraphic)
            {
                _currentGraphic = _mapViewModel.LayerManager.FindPartGraphicFromProjectPart(_projectStorage.GetFeature(((LabelGraphic)_currentGraphic).PartKey));
            }

            _mapViewModel.SelectedGraphic = _currentGraphic;

            // The lightbox command receives the part graphic; if it cannot run, the selection made
            // above is cleared again.
            if (_mapViewModel.ShowLabelColorLightboxCommand.CanExecute(_currentGraphic))
            {
                _mapViewModel.ShowLabelColorLightboxCommand.Execute(_currentGraphic);
            }
            else
            {
                _mapViewModel.SelectedGraphic = null;
            }
        }

        public ICommand AddAreaCommand
        {
            get
            {
                return _addAreaCmd ?? (_addAreaCmd = new RelayCommand(AddArea, CanAddArea));
            }
        }

        private bool CanAddArea()
        {
            if (!IsStateValid())
            {
                return false;
            }
            if (!_mapViewModel.SetMapModeCommand.CanExecute(MapMode.Select))
            {
                return false;
            }
            if (!InEditMode)
            {
                return false;
            }
            if (!_mapViewModel.CanGraphicHaveAdditionalArea(_currentGraphic))
            {
                return false;
            }

            return true;
        }

        private void AddArea()
        {
            _mapViewModel.SelectedGraphic = _currentGraphic;
            // Adding an area also requires the map's add-area button to be visible, and not only
            // the checks made in CanAddArea.
            if (_mapViewModel.IsAddAreaButtonVisible && _mapViewModel.SetMapModeCommand.CanExecute(MapMode.AddArea))
            {
                _mapViewModel.SetMapModeCommand.Execute(MapMode.AddArea);
            }
        }

        private bool CanDelete()
        {
            if (!IsStateValid())
            {
                return false;
            }
            if (!InEditMode)
            {
                return false;
            }
            //no deleting labels for now; we maintain our sync between the layer graphics and feature labels on delete
            if (_currentGraphic is LabelGraphic)
            {
                return false;
            }
            return true;
        }

        private void Delete()
        {
            Graphic graphicToDelete = _currentGraphic;

            // A label is replaced by its owning part graphic, so the delete acts on the real
            // feature.
            if (_currentGraphic is LabelGraphic)
            {
                graphicToDelete = _mapViewModel.LayerManager.FindPartGraphicFromProjectPart(
                    _projectStorage.GetFeature(((LabelGraphic) _currentGraphic).PartKey));
            }

            // DeleteSelectedCommand works on the selection, so the target must be selected first.
            graphicToDelete.Select();

            if (_mapViewModel.DeleteSelectedCommand.CanExecute(null))
            {
                _mapViewModel.DeleteSelectedCommand.Execute(null);
            }
            else
            {
                // When deletion is refused, the graphic is unselected so it does not remain
                // selected in the map.
                ErrorLogger.Error("Failed to delete graphic using context menu");
                graphicToDelete.UnSelect();
            }

            // Clearing the graphic makes IsStateValid fail, which disables every command until the
            // next Reset.
            _currentGraphic = null;
        }

        private bool CanViewAttributes()
        {
            if (!IsStateValid())
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Every CanExecute method checks this first, so no command runs before Reset or after
        /// Delete.
        /// </summary>
        private bool IsStateValid()
        {
            if (_mapViewModel == null || _currentGraphic == null)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Attributes are always shown for a part graphic; attached and label graphics are resolved
        /// to the part graphic that shares their spatial feature.
        /// </summary>
        private void ViewAttributes()
        {
            var selectedSpatialFeature = _currentGraphic as SpatialFeatureGraphic;
            if (selectedSpatialFeature != null)
            {
                _mapViewModel.ShowAttributes(selectedSpatialFeature);
                return;
            }

            var attached = _currentGraphic as AttachedGeometryGraphic;
            if (attached != null)
            {
                //this is ok - the attached graphics share the same wrapped project spatial feature as the main part graphic
                var part = _mapViewModel.LayerManager.FindPartGraphicFromProjectPart(attached.SpatialFeature);
                _mapViewModel.ShowAttributes(part);
                return;
            }

            var label = _currentGraphic as LabelGraphic;
            if (label != null)
            {
                //same as above - the label graphic is just a visual representation of the part or attached graphic; it has no real spatial backing
                var part = _mapViewModel.LayerManager.FindPartGraphicFromProjectPart(label.SpatialFeature);
                _mapViewModel.ShowAttributes(part);
            }

        }

        /// <summary>
        /// Resets the object context menu to the state it needs to be at for a new graphic; should be called from the view when our context menu appears
        /// </summary>
        public void Reset(IMapViewModel mapViewModel, Graphic graphic)
        {
            // Storage is fetched from the current project on each reset, so a menu opened after
            // switching projects uses the new project.
            _mapViewModel = mapViewModel;
            _currentGraphic = graphic;
            _projectStorage = App.Kernel.Get<ProjectManager>().CurrentProject.Storage;
            FeatureLabel label = null;
            // Part and coverage graphics look up the label by feature key; label graphics carry
            // their label directly. Any other graphic gets an empty name.
            if (graphic is SpatialFeatureGraphic)
            {
                label = _projectStorage.GetFeatureLabel(((SpatialFeatureGraphic)graphic).SpatialFeature.Key);
            }
            else if (graphic is AttachedGeometryGraphic)
            {
                label = _projectStorage.GetFeatureLabel(((AttachedGeometryGraphic)graphic).SpatialFeature.Key);
            }
            else if (graphic is LabelGraphic)
            {
                label = ((LabelGraphic)graphic).FeatureLabel;
            }

            SelectedName = label != null ? label.Text : string.Empty;

            RaisePropertyChanged("InEditMode");

            // Forces WPF to call every command's CanExecute again, so the menu reflects the new
            // graphic and edit mode.
            CommandManager.InvalidateRequerySuggested();
        }

        #endregion
    }
}
