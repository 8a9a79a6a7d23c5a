/*
 * Drives a lightbox that copies the attribute filter of one source layer onto other layers the
 * user picks in a list box. OnLightboxLoad reads the source layer and managers from a bundle made
 * by GetLightboxBundle and lists the other layers that have spatial feature layers. The view then
 * hands its list box in through ListBoxLoadedCommand, and selection is kept in step with a
 * three-state select-all flag. CopyCommand builds the new filters on a BackgroundWorker, applies
 * them on completion and closes the lightbox; while the worker field is non-null, copy and close
 * are both disabled.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;


using SELVEREN.Aspect.CAD;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Desktop.Converters;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class FilterCopierViewModel : ViewModelBase, ILightbox
    {
        public event EventHandler<LightboxHideEventArgs> HideRequested;

        /// <summary>
        /// Keys that OnLightboxLoad reads from the bundle; GetLightboxBundle writes the same keys,
        /// so the two must change together.
        /// </summary>
        public const string LAYER_KEY = "Layer";
        public const string LAYER_MANAGER_KEY = "LayerManager";
        public const string CATALOG_MANAGER_KEY = "CatalogManager";

        /// <summary>
        /// One collection instance for the whole lifetime: OnLightboxLoad clears and refills it
        /// instead of replacing it, so the property needs no change notification.
        /// </summary>
        private readonly ObservableCollection<MultiLayer> _layersToCopyTo = new ObservableCollection<MultiLayer>();
        private ILayerManager _layerManager;
        private MultiLayer _layerToCopyFrom;
        private IList<MultiLayer> _selectedLayers;
        private ICommand _closeCommand;
        private ICommand _listBoxLoadedCommand;
        /// <summary>
        /// Set only by OnListboxLoaded; the IsSelectAllChecked setter uses it without a null check,
        /// so that setter relies on the list box having loaded first.
        /// </summary>
        private IListBox _listBox;

        private Cursor _cursor = Cursors.Arrow;

        private ICommand _okCommand;
        private ICatalogManager _catalogManager;

        private bool? _isSelectAllChecked;
        private ICommand _listBoxUnloadedCommand;
        /// <summary>
        /// Doubles as a busy flag: it is non-null from CopySelectedFilters until
        /// OnCreateCopiedFiltersCompleted clears it.
        /// </summary>
        private BackgroundWorker _backgroundWorker;

        public ObservableCollection<MultiLayer> LayersToCopyTo
        {
            get { return _layersToCopyTo; }
        }

        public MultiLayer Layer
        {
            get { return _layerToCopyFrom; }
            set
            {
                _layerToCopyFrom = value;
                RaisePropertyChanged(() => Layer);
            }
        }

        public IList<MultiLayer> SelectedLayers 
        {
            get { return _selectedLayers; }
            set
            {
                _selectedLayers = value;
                RaisePropertyChanged(() => SelectedLayers);
            }
        }

        public ICommand CloseCommand
        {
            get
            {
                // Created once on first read so the view binds to a single command;
                // CanCloseLightbox is its CanExecute.
                return _closeCommand ?? (_closeCommand = new RelayCommand(CloseLightbox, CanCloseLightbox));
            }
        }

        private bool CanCloseLightbox()
        {
            // At the moment the only thing stopping closure is the copying of filters
            // if _backgroundWorker exists then the copying is actively being done.
            if(_backgroundWorker != null)
            {
                return false;
            }

            return true;
        }

        public ICommand ListBoxLoadedCommand
        {
            get
            {
                return _listBoxLoadedCommand ?? (_listBoxLoadedCommand = new RelayCommand<IListBox>(OnListboxLoaded));
            }
        }

        public ICommand ListBoxUnloadedCommand
        {
            get
            {
                 return _listBoxUnloadedCommand ?? (_listBoxUnloadedCommand = new RelayCommand<IListBox>(OnListboxUnloaded));
            }
        }

        public ICommand CopyCommand
        {
            get
            {
                return _okCommand ?? (_okCommand = new RelayCommand(CopySelectedFilters,CanCopyFilter));
            }
        }

        /// <summary>
        /// Three-state select-all flag: true selects every item, false clears the selection, and
        /// null flips an all-or-nothing selection to the opposite while leaving a partial selection
        /// untouched.
        /// </summary>
        public bool? IsSelectAllChecked
        {
            get { return _isSelectAllChecked; }
            set
            {
                _isSelectAllChecked = value;

                if(_isSelectAllChecked.HasValue)
                {
                    if (_isSelectAllChecked.Value)
                    {
                        // SelectAll may raise SelectionChanged, whose handler sets this property
                        // again; this count check turns that nested call into a no-op instead of a
                        // second SelectAll.
                        if(_listBox.SelectedItems.Count != LayersToCopyTo.Count)
                        {
                            _listBox.SelectAll();
                        }
                    }
                    else
                    {
                        // Same guard for clearing: a nested false arriving from SelectionChanged
                        // finds no selected items and does nothing.
                        if (_listBox.SelectedItems == null || _listBox.SelectedItems.Count != 0)
                        {
                            _listBox.UnselectAll();
                        }
                    }
                }
                else
                {
                    // Example: with 5 layers all selected, null calls UnselectAll; if
                    // SelectionChanged then sets false, the stored value is overwritten and the
                    // property reads false afterwards. With 2 of 5 selected nothing changes.
                    if (_listBox.SelectedItems != null)
                    {
                        if (_listBox.SelectedItems.Count == LayersToCopyTo.Count)
                        {
                            _listBox.UnselectAll();
                        }
                        else if (_listBox.SelectedItems.Count == 0)
                        {
                            _listBox.SelectAll();
                        }
                    }
                }
                RaisePropertyChanged(() => IsSelectAllChecked);
            }
        }

        public Cursor Cursor
        {
            get { return _cursor; }
            set 
            {
                _cursor = value;
                RaisePropertyChanged(() => Cursor);
            }
        }

        #region Events and EventHandlers

        /// <summary>
        /// Copy is allowed only with a loaded list box, at least one selected item, a source layer
        /// and no copy in progress.
        /// </summary>
        private bool CanCopyFilter()
        {
            // The copy and cancel button should not be clickable until the process is complete, and closed

            if (_listBox == null)
            {
                return false;
            }

            if (_listBox.SelectedItem == null)
            {
                return false;
            }

            if (Layer == null)
            {
                return false;
            }

            return _backgroundWorker == null;
        }

        private void CopySelectedFilters()
        {
            // The wait cursor stays until OnCreateCopiedFiltersCompleted restores the arrow.
            Cursor = Cursors.Wait;

            // A new worker for each copy; assigning it here disables both Copy and Close until
            // completion.
            _backgroundWorker = new BackgroundWorker();
            _backgroundWorker.WorkerReportsProgress = true;
            _backgroundWorker.RunWorkerCompleted +=OnCreateCopiedFiltersCompleted;
            _backgroundWorker.DoWork += CreateCopiedFilters;
            _backgroundWorker.ProgressChanged += OnCopyProgressChanged;

            // The selection is copied into a plain list on the UI thread so the worker never
            // touches the list box; items that are not MultiLayer are logged and left out.
            var selectedLayers = new List<MultiLayer>();

            foreach (var selectedLayer in _listBox.SelectedItems)
            {
                var results = selectedLayer as MultiLayer;
                if (results != null)
                {
                    selectedLayers.Add(results);
                }
                else
                {
                    ErrorLogger.Warn("Unknown layer type " + selectedLayer.GetType());
                }
                
            }

            // This list arrives as e.Argument in CreateCopiedFilters.
            _backgroundWorker.RunWorkerAsync(selectedLayers);
        }

        private void OnCopyProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            ErrorLogger.Debug("Copying layers progress " + e.ProgressPercentage + "%");
        }

        /// <summary>
        /// Runs on the thread that started the worker, so this is where the copied filters are
        /// assigned to the target layers; clearing the worker field first re-enables Copy and
        /// Close.
        /// </summary>
        private void OnCreateCopiedFiltersCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Should wait to close until the work is completed, so it can change some of the items
            // to be thread safe, and look ok.
            _backgroundWorker = null;

            if (e.Error != null)
            {
                ErrorLogger.Warn("Failed to copy filters: " + e.Error.Message);
            }

            // The set the results of the query.
            var completedAttributeFilters = e.Error == null ? e.Result as List<Tuple<SpatialFeatureLayer,IAttributeFilter>> : null;
            // Result is read only when Error is null, because BackgroundWorker throws on reading
            // Result after failed work; on failure or a non-list result no filter is applied.
            if (completedAttributeFilters != null)
            {
                foreach (var filterPair in completedAttributeFilters)
                {
                    filterPair.Item1.Filter = filterPair.Item2;
                }
            }

            // The lightbox closes whether or not the copy succeeded; failures are only logged or
            // shown in a message box.
            Cursor = Cursors.Arrow;

            CloseLightbox();
        }

        /// <summary>
        /// Runs on the worker thread and only builds filters: each target with a spatial feature
        /// layer gets a new filter made from the source layer's filter against the target's layer
        /// key and storage, paired with that target for assignment on completion.
        /// </summary>
        private void CreateCopiedFilters(object sender, DoWorkEventArgs e)
        {
            var completedFiltering = new List<Tuple<SpatialFeatureLayer, IAttributeFilter>>();

            var layerToCopyFiltersFrom = Layer.FeaturesLayer as SpatialFeatureLayer;

            var selectedLayers = e.Argument as List<MultiLayer>;
            // Returning without setting Result leaves it null, so the completion handler applies
            // nothing and just closes.
            if (selectedLayers == null)
            {
                ErrorLogger.Warn("No layers selected to copy");
                return;
            }

            // A source whose features layer is not a SpatialFeatureLayer yields an empty result
            // list.
            if (layerToCopyFiltersFrom != null)
            {
                var i = 0;
                foreach (var valueItem in selectedLayers)
                {
                    var multiLayer = valueItem;
                    var selectableLayer = multiLayer.FeaturesLayer as SpatialFeatureLayer;
                    if (selectableLayer != null)
                    {
                        var copiedFilter = LayerFilterEditorViewModel.CreateEditableFilterFromAttributeFilter(
                            layerToCopyFiltersFrom.Filter, selectableLayer.LayerKey,
                            selectableLayer.Storage, _catalogManager, false);
                        
                        // A filter that cannot be built for this target is reported and skipped,
                        // and the remaining targets still run.
                        if (copiedFilter == null)
                        {
                            var message = string.Format("Failed to copy filter from {0} to {1}", Layer.LayerName, multiLayer.LayerName);
                            
                            ErrorLogger.Warn(message);

                            MessageBox.Show(message, SELVEREN.Aspect.Properties.Resources.ProductName, MessageBoxButton.OK, MessageBoxImage.Asterisk);

                            // Don't let it Crash, continue to the next guy, since all we do is report
                            continue;
                        }

                        completedFiltering.Add(
                            new Tuple<SpatialFeatureLayer,IAttributeFilter>(selectableLayer,copiedFilter.GetAttributeFilter()));
                    }

                    i++;

                    // Percent done as a truncated integer: with 3 targets, after the first one the
                    // value is (1 / 3.0) * 100 = 33.33, reported as 33.
                    _backgroundWorker.ReportProgress((int)((i/(double)selectedLayers.Count) * 100));
                }
            }

            e.Result = completedFiltering;
        }

        /// <summary>
        /// Stores the view's list box, subscribes to its selection changes and sets the select-all
        /// flag from the current selection: none gives false, all gives true, anything else gives
        /// null.
        /// </summary>
        private void OnListboxLoaded(IListBox listbox)
        {
            _listBox = listbox;
            _listBox.SelectionChanged += OnListboxSelectionChanged;

            if(_listBox.SelectedItems == null || _listBox.SelectedItems.Count == 0)
            {
                IsSelectAllChecked = false;
            }
            else if (_listBox.SelectedItems.Count == LayersToCopyTo.Count)
            {
                IsSelectAllChecked = true;
            }
            else
            {
                IsSelectAllChecked = null;
            }
        }

        /// <summary>
        /// Mirrors user selection into the flag; since the setter's guards do nothing for an all,
        /// empty or partial selection reported this way, this never changes what is selected.
        /// </summary>
        private void OnListboxSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (_listBox.SelectedItems.Count == LayersToCopyTo.Count)
            {
                IsSelectAllChecked = true;
            }
            else if (_listBox.SelectedItems.Count == 0)
            {
                IsSelectAllChecked = false;
            }
            else
            {
                IsSelectAllChecked = null;
            }
        }

        /// <summary>
        /// Unsubscribes from the stored list box rather than the argument, pairing with the
        /// subscription in OnListboxLoaded.
        /// </summary>
        private void OnListboxUnloaded(IListBox listbox)
        {
            _listBox.SelectionChanged -= OnListboxSelectionChanged;
        }

        /// <summary>
        /// Asks the hosting lightbox to hide; with no subscriber nothing happens.
        /// </summary>
        private void CloseLightbox()
        {
            if (HideRequested != null)
            {
                HideRequested(this, LightboxHideEventArgs.Empty);
            }
        }

        #endregion

        #region ILightbox Members

        /// <summary>
        /// Needs all three bundle keys: a missing key throws KeyNotFoundException and a value of
        /// the wrong type throws InvalidCastException. Targets are every object layer other than
        /// the source, compared with !=, whose FeaturesLayer is a SpatialFeatureLayer.
        /// </summary>
        public void OnLightboxLoad(Dictionary<string, object> bundle)
        {
            if (bundle == null)
            {
                throw new ArgumentNullException("Lightbox bundle cannot be null when using the FilterCopier Lightbox");
            }

            _layerManager = (ILayerManager)bundle[LAYER_MANAGER_KEY];
            _catalogManager = (ICatalogManager) bundle[CATALOG_MANAGER_KEY];

            Layer = ((MultiLayer) bundle[LAYER_KEY]);

            LayersToCopyTo.Clear();

            foreach (var layer in _layerManager.ObjectLayers)
            {
                if (layer != Layer)
                {
                    var selectableLayer = layer.FeaturesLayer as SpatialFeatureLayer;
                    if (selectableLayer != null)
                    {
                        LayersToCopyTo.Add(layer);
                    }
                }
            }
        }

        /// <summary>
        /// Builds the bundle that OnLightboxLoad expects, for passing to
        /// LightboxFactory.GetLightbox with Lightboxes.FilterCopier.
        /// </summary>
        public static Dictionary<string, object> GetLightboxBundle(MultiLayer layerToCopyFrom, ILayerManager layerManager, ICatalogManager catalogManager)
        {
            return new Dictionary<string, object>
            {
                {LAYER_KEY, layerToCopyFrom},
                {LAYER_MANAGER_KEY, layerManager },
                { CATALOG_MANAGER_KEY, catalogManager}
            };
        }

        #endregion
    }
}
