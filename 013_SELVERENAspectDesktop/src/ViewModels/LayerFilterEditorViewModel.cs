/*
 * Drives a lightbox that edits one layer's attribute filter. OnLightboxLoad takes the layer from a
 * bundle, and setting Layer converts the layer's stored filter into an editable tree that becomes
 * Filter. Setting Filter counts the matches at once and subscribes to FilterChanged. Each later
 * change recounts, either at once or after a delay on a background thread that hands the work back
 * to the dispatcher, and the delay grows with how long counting takes. Apply writes the built
 * filter onto the layer. OK applies it unless it is the default, then raises HideRequested with a
 * bundle that the static helpers read back.
 */
using System;
using System.ComponentModel;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Logging;
using Ninject;
using System.Collections.Generic;
using System.Threading;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class LayerFilterEditorViewModel : ViewModelBase, ILightbox
    {
        /// <summary>
        /// Dictionary keys for lightbox bundles; LAYER_KEY is used both in the opening bundle and
        /// in the hide bundle.
        /// </summary>
        private const string LAYER_FILTER = "Filter";
        private const string LAYER_KEY = "Layer";

        private readonly ICatalogManager _catalogManager;
        private ICommand _closeCommand;

        private EditableAttributeMultiFilter _filter;
        private SpatialFeatureLayer _layer;
        private ICommand _okCommand;
        private ICommand _removeFilterCommand;
        private bool _hasExistingFilter;
        private ICommand _applyCommand;
        private int _matches;
        private bool _showMatchCount;
        private int _totalGraphics;

        /// <summary>
        /// Guards _filterRunner, so at most one delayed run is pending at a time.
        /// </summary>
        private readonly object _filterRunnerLock = new object();
        /// <summary>
        /// Delay in milliseconds before a deferred count. It starts at 300, RunFilter only ever
        /// raises it, and it is capped at 1000.
        /// </summary>
        private int _filterDelay = 300;

        public LayerFilterEditorViewModel(ICatalogManager catalogManager)
        {
            // A null argument is resolved from the Ninject kernel as the concrete CatalogManager.
            if (catalogManager == null)
            {
                catalogManager = App.Kernel.Get<CatalogManager>();
            }
            _catalogManager = catalogManager;
        }

        public ICommand CloseCommand
        {
            // Closing hides with LightboxHideEventArgs.Empty instead of a bundle built by
            // GetHideBundle.
            get { return _closeCommand ?? (_closeCommand = new RelayCommand(() => HideLightbox(LightboxHideEventArgs.Empty))); }
        }

        public SpatialFeatureLayer Layer
        {
            get { return _layer; }
            private set
            {
                // The old layer is unsubscribed first, so its later filter changes no longer
                // update HasExistingFilter.
                if (_layer != null)
                {
                    _layer.PropertyChanged -= OnLayerPropertyChanged;
                }

                _layer = value;
                RaisePropertyChanged(() => Layer);

                if (_layer != null)
                {
                    _layer.PropertyChanged += OnLayerPropertyChanged;
                    // The editable tree is rebuilt from the new layer's stored filter. If
                    // conversion returns null, Filter becomes null and OK and Apply are disabled.
                    // Assigning a null layer keeps the previous Filter.
                    Filter = CreateEditableFilterFromAttributeFilter(_layer.Filter, _layer.LayerKey, _layer.Storage, _catalogManager);
                }
            }
        }

        private void OnLayerPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // The property name comes from the expression, so renaming Filter keeps this
            // comparison in step.
            if (e.PropertyName == HelperMethods.GetPropertyName<IAttributeFilter>(() => _layer.Filter))
            {
                HasExistingFilter = _layer.Filter == null ? false : true;
            }
        }

        private void OnFilterChanged(object sender, FilterChangedEventArgs filterChangedEventArgs)
        {
            // Counting is deferred when the last run was slow, or when a slow filter changed its
            // "Value" property (such as typing a value). Any other change recounts synchronously
            // on the raising thread.
            if (_isSlowFilter || (Filter.IsSlow && filterChangedEventArgs.EventArgs.PropertyName.Equals("Value")))
            {
                DelayRunFilter();
            }
            else
            {
                RunFilter();                
            }
        }

        private void DelayRunFilter()
        {
            // When a runner is already pending, no new thread starts. The pending run still covers
            // the change because RunFilter reads the current Filter state when it executes.
            lock(_filterRunnerLock)
            {
                if(_filterRunner == null)
                {
                    _filterRunner = new Thread(RunDelayedFilter);
                    _filterRunner.Start();
                }
            }
            
        }

        private void RunDelayedFilter()
        {
            // The thread sleeps first, then clears _filterRunner under the lock before
            // dispatching. A change arriving after that point starts a new runner.
            Thread.Sleep(_filterDelay);
            lock(_filterRunnerLock)
            {
                _filterRunner = null;
            }
            // When there is no current Application, the delayed count is dropped.
            if(Application.Current != null)
            {
                // RunFilter sets bound properties, so it is queued asynchronously on the UI
                // dispatcher instead of running on this worker thread.
                Application.Current.Dispatcher.BeginInvoke((Action)RunFilter);
            }
        }

        private void RunFilter()
        {
            var startTime = System.DateTime.Now;
            if (Filter != null)
            {
                // A default filter matches everything, so no count is shown for it.
                if (Filter.IsDefaultFilter)
                {
                    ShowMatchCount = false;
                    return;
                }

                IAttributeFilter filter = Filter.GetAttributeFilter();
                if (filter != null)
                {
                    // The count is the number of object keys the built filter matches in this
                    // layer.
                    IList<SELVEREN.Aspect.DataStorage.Key> matchesKeys = filter.GetMatchingObjectKeys(_layer.LayerKey);
                    MatchCount = matchesKeys.Count;
                }
                else
                {
                    MatchCount = 0;
                }
                ShowMatchCount = true;
            }
            else
            {
                ShowMatchCount = false;
            }
            var timeElapsed = System.DateTime.Now - startTime;
            ErrorLogger.Debug("Time to run filter: " + timeElapsed.TotalMilliseconds + " ms");
            // The delay rises to the measured time, capped at 1000. For example, a 450 ms run
            // against 300 sets it to 450, and a 1500 ms run sets it to 1000.
            if (timeElapsed.TotalMilliseconds > _filterDelay)
            {
                _filterDelay = System.Math.Min(1000, System.Convert.ToInt32(timeElapsed.TotalMilliseconds));
            }

            // The test uses the delay after any raise. With 300, a 160 ms run counts as slow and a
            // 140 ms run does not. A 450 ms run first raises the delay to 450, then is compared
            // with 225 and counts as slow.
            _isSlowFilter = timeElapsed.TotalMilliseconds > _filterDelay / 2d;
        }

        public EditableAttributeMultiFilter Filter
        {
            get { return _filter; }
            set
            {
                // The handler leaves the old tree before the swap. RunFilter runs before
                // resubscribing, so the count matches the new tree. Assigning null skips RunFilter
                // and leaves ShowMatchCount unchanged.
                if (_filter != null) { _filter.FilterChanged -= OnFilterChanged; }
                _filter = value;
                if(_filter != null)
                {
                    RunFilter();
                    _filter.FilterChanged += OnFilterChanged;
                }
                RaisePropertyChanged(() => Filter);
            }
        }

        public ICommand OkCommand
        {
            get { return _okCommand ?? (_okCommand = new RelayCommand(SelectOk, CanSelectOk)); }
        }

        public ICommand RemoveFilterCommand
        {
            get { return _removeFilterCommand ?? (_removeFilterCommand = new RelayCommand(RemoveFilter, CanRemoveFilter)); }
        }

        /// <summary>
        /// The setter raises PropertyChanged even when the value does not change.
        /// </summary>
        public bool HasExistingFilter
        {
            get { return _hasExistingFilter; }
            set
            {
                _hasExistingFilter = value;
                RaisePropertyChanged(() => HasExistingFilter);
            }
        }

        public ICommand ApplyCommand
        {
            get { return _applyCommand ?? (_applyCommand = new RelayCommand(ApplyFilter, CanApplyFilter)); }
        }

        /// <summary>
        /// Apply needs both a layer and an editable tree; it does not require the tree to differ
        /// from the default.
        /// </summary>
        private bool CanApplyFilter()
        {
            if (Layer == null) { return false; }
            if (Filter == null) { return false; }
            return true;
        }

        private void ApplyFilter()
        {
            // When the tree yields no attribute filter, a warning is logged and the layer keeps
            // its current filter.
            var attributeFilter = Filter.GetAttributeFilter();
            if (attributeFilter == null)
            {
                ErrorLogger.Warn("Could not apply filter because GetAttributeFilter returned null");
                return;
            }

            _layer.Filter = attributeFilter;
            // This type check only logs; the layer keeps the filter assigned above whatever its
            // type.
            var mFilter = attributeFilter as AttributeMultiFilter;
            if (mFilter == null)
            {
                ErrorLogger.Warn("Could not serialize filter because filter was not AttributeMultiFilter");
            }
        }

        public int MatchCount
        {
            get { return _matches; }
            set
            {
                _matches = value;
                RaisePropertyChanged(() => MatchCount);
            }
        }

        public bool ShowMatchCount
        {
            get { return _showMatchCount; }
            set
            {
                _showMatchCount = value;
                RaisePropertyChanged(() => ShowMatchCount);
            }
        }

        /// <summary>
        /// Reads the layer's stored filter directly, not the cached HasExistingFilter flag.
        /// </summary>
        private bool CanRemoveFilter()
        {
            if (Layer != null && Layer.Filter != null)
            {
                return true;
            }
            return false;
        }

        private void RemoveFilter()
        {
            // The layer filter is cleared first. The editable tree is then replaced by the default
            // one, whose RunFilter call hides the match count.
            _layer.Filter = null;
            Filter = CreateEditableFilterFromAttributeFilter(null, _layer.LayerKey, _layer.Storage, _catalogManager);
        }

        public event EventHandler<LightboxHideEventArgs> HideRequested;

        /// <summary>
        /// Expects the bundle from GetLightboxBundle; a null bundle or a missing key leaves state
        /// unchanged. HasExistingFilter is set here because the Layer setter only updates it on
        /// later layer changes.
        /// </summary>
        public void OnLightboxLoad(Dictionary<string, object> bundle)
        {
            if (bundle != null)
            {
                if (bundle.ContainsKey(LAYER_KEY))
                {
                    Layer = bundle[LAYER_KEY] as SpatialFeatureLayer;
                    HasExistingFilter = CanRemoveFilter();

                    if (Layer != null)
                    {
                        // Total graphics in the layer, shown alongside MatchCount.
                        TotalGraphics = Layer.AllGraphics.Count;
                    }
                }
            }
        }

        public int TotalGraphics
        {
            get
            {
                return _totalGraphics;
            }
            set
            {
                _totalGraphics = value;
                RaisePropertyChanged(() => TotalGraphics);
            }
        }

        /// <summary>
        /// Converts a stored filter into an editable tree. Null gives the default filter. A single
        /// AttributeFilter is wrapped in a new group, or gives null when it cannot be converted. Any
        /// other type throws NotSupportedException.
        /// </summary>
        public static EditableAttributeMultiFilter CreateEditableFilterFromAttributeFilter(
            IAttributeFilter fromFilter,
            LayerKey layerKey,
            IProjectStorage storage, ICatalogManager catalogManager, bool createUiElements = true)
        {
            if (fromFilter == null)
            {
                return EditableAttributeMultiFilter.GetDefaultFilter(layerKey, storage, catalogManager, createUiElements);
            }

            var multiFilter = fromFilter as AttributeMultiFilter;
            if (multiFilter != null)
            {
                // A group tree whose children all fail conversion comes back null.
                return CreateFilterTree(null, multiFilter, layerKey, storage, catalogManager, createUiElements);
            }

            var filter = fromFilter as AttributeFilter;
            if (filter != null)
            {
                var mFilter = new EditableAttributeMultiFilter(null, layerKey, storage, catalogManager);
                // This can return null when the attribute is unknown or the type does not match;
                // the group would then be empty, so null is returned as for an empty group tree.
                var attributeFilter = CreateEditableAttributeFilter(filter, layerKey, storage, mFilter, catalogManager, createUiElements);

                if (attributeFilter == null)
                {
                    return null;
                }
                mFilter.Filters.Add(attributeFilter);
                return mFilter;
            }

            throw new NotSupportedException("Unknown filter type " + fromFilter.GetType());
        }

        /// <summary>
        /// Builds one editable condition under parent without adding it; callers add it. Returns
        /// null when the attribute name is missing or the filter class does not fit the attribute's
        /// data type.
        /// </summary>
        private static EditableAttributeFilter CreateEditableAttributeFilter(AttributeFilter attributeFilter, LayerKey layerKey, IProjectStorage storage, EditableAttributeMultiFilter parent, ICatalogManager catalogManager, bool createUiElements = true)
        {
            var eFilter = new EditableAttributeFilter(layerKey, storage, parent, catalogManager, createUiElements);

            bool attributeNameOkay = false;
            foreach (var featureAttribute in parent.FilterableAttributes)
            {
                // string.Equals is ordinal and case-sensitive, and the first attribute with that
                // name wins.
                if (featureAttribute.Name.Equals(attributeFilter.AttributeName))
                {
                    eFilter.Attribute = featureAttribute;
                    attributeNameOkay = true;
                    break;
                }
            }
            if (!attributeNameOkay)
            {
                ErrorLogger.Warn(String.Format(
                    "Failed to find matching attribute name [{0}] within the filterable attributes for the layer [{1}]",
                    attributeFilter.AttributeName, layerKey.LayerName));
                return null;
            }

            // Text attributes accept only AttributeStringFilter, and every other data type accepts
            // only AttributeEqualityFilter.
            if (eFilter.Attribute.DataType == AttributeDataType.Text)
            {
                if (!(attributeFilter is AttributeStringFilter))
                {
                    ErrorLogger.Warn(String.Format("Cannot copy attribute filter because attribute data types do not match"));
                    return null;
                }
            }
            else
            {
                if (!(attributeFilter is AttributeEqualityFilter))
                {
                    ErrorLogger.Warn(String.Format("Cannot copy attribute filter because attribute data types do not match"));
                    return null;
                }
            }

            // Comparison becomes the editable Operand, and ComparisonValue becomes its Value.
            var stringFilter = attributeFilter as AttributeStringFilter;
            if (stringFilter != null)
            {
                eFilter.Operand = stringFilter.Comparison;
                eFilter.Value = stringFilter.ComparisonValue;
            }

            var equalFilter = attributeFilter as AttributeEqualityFilter;
            if (equalFilter != null)
            {
                eFilter.Operand = equalFilter.Comparison;
                eFilter.Value = equalFilter.ComparisonValue;
            }

            return eFilter;
        }

        /// <summary>
        /// Recursively rebuilds a group, copying its CombinationType. Children that fail conversion
        /// are skipped and do not fail the group. A group left empty returns null and its parent
        /// skips it in turn. For example, a group holding one known and one unknown attribute keeps
        /// one child, while a root whose only child is unknown yields null. An unknown filter class
        /// throws and aborts the whole conversion.
        /// </summary>
        private static EditableAttributeMultiFilter CreateFilterTree(EditableAttributeMultiFilter parent,
            AttributeMultiFilter multiFilter,
            LayerKey layerKey,
            IProjectStorage storage,
            ICatalogManager catalogManager, bool createUiElements)
        {
            var mFilter = new EditableAttributeMultiFilter(parent, layerKey, storage, catalogManager) { CombinationType = multiFilter.CombinationType };
            foreach (var fil in multiFilter.Filters)
            {
                if (fil is AttributeMultiFilter)
                {
                    AttributeMultiFilter mf = (AttributeMultiFilter)fil;
                    // The child group is built with mFilter as its parent but is linked into
                    // mFilter.Filters only here.
                    var childFilter = CreateFilterTree(mFilter, mf, layerKey, storage, catalogManager, createUiElements);
                    if (childFilter != null)
                    {
                        mFilter.Filters.Add(childFilter);
                    }
                }
                else if (fil is AttributeFilter)
                {
                    var childFilter = CreateEditableAttributeFilter((AttributeFilter)fil, layerKey, storage, mFilter, catalogManager, createUiElements);
                    if (childFilter != null)
                    {
                        mFilter.Filters.Add(childFilter);
                    }
                }
                else
                {
                    throw new NotSupportedException("Unknown filter type " + fil.GetType());
                }
            }

            if (mFilter.Filters.Count == 0)
            {
                ErrorLogger.Warn("Unabled to add filter group because filter count was 0.");
                return null;
            }

            return mFilter;
        }

        /// <summary>
        /// OK is enabled whenever an editable tree exists, default or not.
        /// </summary>
        private bool CanSelectOk()
        {
            if (Filter == null)
            {
                return false;
            }

            return true;
        }

        private void SelectOk()
        {
            // A default tree is not applied, so the layer keeps whatever filter it already holds,
            // including none after RemoveFilter.
            if(!Filter.IsDefaultFilter)
            {
                ApplyFilter();
            }

            // The hide bundle carries the layer's filter as it stands after any apply, not the
            // editable tree.
            HideLightbox(GetHideBundle(_layer.Filter, _layer));
        }

        /// <summary>
        /// Builds the result bundle under LAYER_FILTER and LAYER_KEY, which GetFilterFromHideBundle
        /// and GetLayerFromHideBundle read.
        /// </summary>
        private LightboxHideEventArgs GetHideBundle(IAttributeFilter filter, SpatialFeatureLayer layer)
        {
            return new LightboxHideEventArgs(new Dictionary<string, object>()
                                                {
                                                    { LAYER_FILTER, filter },
                                                    { LAYER_KEY, layer }
                                                });
        }

        /// <summary>
        /// Returns null for a null bundle, a missing key or a value of another type.
        /// </summary>
        public static IAttributeFilter GetFilterFromHideBundle(Dictionary<string, object> bundle)
        {
            if (bundle == null) { return null; }
            if (bundle.ContainsKey(LAYER_FILTER))
            {
                return bundle[LAYER_FILTER] as IAttributeFilter;
            }
            return null;
        }

        /// <summary>
        /// Returns null for a null bundle, a missing key or a value that is not a
        /// SpatialFeatureLayer.
        /// </summary>
        public static SpatialFeatureLayer GetLayerFromHideBundle(Dictionary<string, object> bundle)
        {
            if (bundle == null) { return null; }
            if (bundle.ContainsKey(LAYER_KEY))
            {
                return bundle[LAYER_KEY] as SpatialFeatureLayer;
            }
            return null;
        }

        private void HideLightbox(LightboxHideEventArgs args)
        {
            // With no subscribers the request is dropped and nothing hides.
            if (HideRequested != null)
            {
                HideRequested(this, args);
            }
        }

        /// <summary>
        /// Builds the opening bundle that OnLightboxLoad reads under LAYER_KEY.
        /// </summary>
        public static Dictionary<string, object> GetLightboxBundle(SpatialFeatureLayer layer)
        {
            return new Dictionary<string, object>()
                       {
                           { LAYER_KEY, layer }
                       };
        }

        /// <summary>
        /// Set by each RunFilter; when true, OnFilterChanged defers every later change.
        /// </summary>
        private bool _isSlowFilter;
        /// <summary>
        /// The pending delayed-count thread, or null when none is pending; it is read and written
        /// only under _filterRunnerLock.
        /// </summary>
        private Thread _filterRunner;
    }
}
