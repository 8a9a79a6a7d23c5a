using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Windows.Controls;
using SELVEREN.Aspect.Desktop.ViewResources;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using GalaSoft.MvvmLight.Command;
using System.Windows.Input;
using SELVEREN.Common;
using SELVEREN.Common.Logging;
using System.Linq;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// This class provides an observable attribute filter.
    /// </summary>
    public class EditableAttributeMultiFilter : IEditableMultiFilter
    {
        #region Data Members

        private readonly ICatalogManager _catalogManager;
        private readonly LayerKey _layerKey;
        private readonly IProjectStorage _storage;
        private ICommand _addFilterCommand;
        private ICommand _addMultiFilterCommand;
        private FilterCombinationType _combinationType = FilterCombinationType.And;
        private IList<FeatureAttribute> _filterableAttributes;
        private ICommand _removeFromParentCommand;
        private ICommand _showMultiFilterContextMenu;

        #endregion

        #region Constructors

        /// <summary>
        /// Builds a node of the filter tree; a null parent marks the root, which alone loads and
        /// caches the layer's filterable attributes.
        /// </summary>
        public EditableAttributeMultiFilter(IEditableMultiFilter parent, LayerKey layerKey, IProjectStorage storage,
            ICatalogManager catalogManager)
        {
            Parent = parent;
            _layerKey = layerKey;
            _storage = storage;
            _catalogManager = catalogManager;

            // Hooked before any item is added, so every child, including the first one from
            // GetDefaultFilter, gets its PropertyChanged handler attached.
            Filters = new ObservableCollection<IFilterNode>();
            Filters.CollectionChanged += OnFilterCollectionChanged;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Event handler that receives notification that the filters have been added to or removed
        /// </summary>
        /// <param name="sender">sender</param>
        /// <param name="e">argument containing the added or removed items</param>
        private void OnFilterCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Old items are unhooked first so a replaced child stops raising changes through this
            // node.
            if (e.OldItems != null)
            {
                foreach (var item in e.OldItems)
                {
                    var filter = item as IFilterNode;
                    if (filter != null)
                    {
                        filter.PropertyChanged -= OnFilterNodePropertyChanged;
                    }
                }
            }
            if (e.NewItems != null)
            {
                foreach (var item in e.NewItems)
                {
                    var filter = item as IFilterNode;
                    if (filter != null)
                    {
                        filter.PropertyChanged += OnFilterNodePropertyChanged;
                    }
                }
            }

            // Any structural change means the tree no longer matches the default created by
            // GetDefaultFilter, even if the change is later undone.
            IsDefaultFilter = false;
            NotifyFilterChanged(this, new PropertyChangedEventArgs(HelperMethods.GetPropertyName(() => Filters)));
        }

        private void OnFilterNodePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // A property edit on any direct child also clears the default flag, so one edit inside
            // a fresh default tree is enough.
            IsDefaultFilter = false;
            NotifyFilterChanged(sender as IFilterNode, e);
        }

        #region Commands

        public ICommand ShowMultiFilterContextMenu
        {
            get
            {
                return _showMultiFilterContextMenu ?? (_showMultiFilterContextMenu = new RelayCommand<Button>
                    (
                        ShowContextMenu,
                        CanShowContextMenu
                    ));
            }
        }

        public ICommand AddFilterCommand
        {
            get
            {
                return _addFilterCommand ?? (_addFilterCommand = new RelayCommand(
                                                                     AddFilter,
                                                                     CanAddFilter
                                                                     ));
            }
        }

        public ICommand AddMultiFilterCommand
        {
            get
            {
                return _addMultiFilterCommand ?? (_addMultiFilterCommand = new RelayCommand(
                                                                               AddMultiFilter,
                                                                               CanAddFilter
                                                                               ));
            }
        }

        public ICommand RemoveFromParentCommand
        {
            get
            {
                return _removeFromParentCommand ?? (_removeFromParentCommand = new RelayCommand(
                                                                                   RemoveFromParent,
                                                                                   CanRemoveFromParent
                                                                                   ));
            }
        }

        #endregion

        /// <summary>
        /// Add a new multi filter, to the current multi filter
        /// </summary>
        private void AddMultiFilter()
        {
            // The child group starts with one condition so it never shows up as an empty group.
            var filter = new EditableAttributeMultiFilter(this, _layerKey, _storage, _catalogManager);
            filter.Filters.Add(new EditableAttributeFilter(_layerKey, _storage, filter, _catalogManager, true));
            // Only nested groups forward FilterChanged through OnFilterChanged; plain conditions
            // report through PropertyChanged instead. RemoveFilter detaches this handler again.
            filter.FilterChanged += OnFilterChanged;

            Filters.Add(filter);
        }

        /// <summary>
        /// Re-broadcast the message up the chain
        /// </summary>
        /// <param name="sender">sender</param>
        /// <param name="e">arguments</param>
        private void OnFilterChanged(object sender, FilterChangedEventArgs e)
        {
            // The sender is dropped and the original filter and args are passed on, so the root's
            // listeners see which node changed, not just which group.
            NotifyFilterChanged(e.Filter, e.EventArgs);
        }

        //Add filters should always be possible, since this filter will always be valid. (LayerNames not needed, Value can be empty).
        private bool CanAddFilter()
        {
            return true;
        }

        /// <summary>
        /// Add a new filter
        /// </summary>
        private void AddFilter()
        {
            Filters.Add(new EditableAttributeFilter(_layerKey, _storage, this, _catalogManager, true));
        }


        #region Context menu related

        private bool CanShowContextMenu(Button button)
        {
            return button != null;
        }

        /// <summary>
        /// Show the context menu for the current multi filter.
        /// </summary>
        /// <param name="button">button to show the menu for</param>
        private void ShowContextMenu(Button button)
        {
            //No need to handle possible null button, because the CanShowContextMenu prevents calling this function.

            button.ContextMenu = new ContextMenu();
            // The menu is rebuilt on every click, so its items always match the current Parent.
            AddCombinationTypesToContextMenu(button.ContextMenu,
                                             Enum.GetValues(typeof (FilterCombinationType)).OfType<FilterCombinationType>().ToList());
            button.ContextMenu.Items.Add(new Separator());
            button.ContextMenu.Items.Add(new MenuItem
            {
                Header = "Add Group",
                Icon = new Image
                {
                    Source =
                        ViewIconHelper.GetIcon("Add-Group", "16")
                },
                Command = AddMultiFilterCommand
            });
            button.ContextMenu.Items.Add(new MenuItem
            {
                Header = "Add Condition",
                Icon = new Image { Source = ViewIconHelper.GetIcon("Add", "16") },
                Command = AddFilterCommand
            });

            // The root has no parent, so only nested groups offer "Remove Group".
            if (Parent != null)
            {
                button.ContextMenu.Items.Add(new Separator());
                button.ContextMenu.Items.Add(new MenuItem
                {
                    Header = "Remove Group",
                    Icon = new Image { Source = ViewIconHelper.GetIcon("Remove-Group", "16") },
                    Command = RemoveFromParentCommand
                });
            }
            button.ContextMenu.IsOpen = true;
        }

        private bool CanRemoveFromParent()
        {
            // The parent has the final say, so a group can be removed only where the parent's
            // rules allow it.
            return Parent != null && Parent.CanRemoveFilter(this);
        }

        private void RemoveFromParent()
        {
            Parent.RemoveFilter(this);
        }

        private void AddCombinationTypesToContextMenu(ContextMenu contextMenu,
            IEnumerable<FilterCombinationType> filterCombinationTypes)
        {
            foreach (FilterCombinationType type in filterCombinationTypes)
            {
                // Copied into a local so each lambda captures its own value rather than the loop
                // variable.
                FilterCombinationType combinationType = type;
                var menuItem = new MenuItem
                {
                    Header = type,
                    Command = new RelayCommand(
                        () => CombinationType = combinationType)
                };
                switch (type)
                {
                    case FilterCombinationType.And:
                        menuItem.Icon =
                            new Image { Source = ViewIconHelper.GetIcon("And", "16") };
                        break;

                    case FilterCombinationType.Or:
                        menuItem.Icon =
                            new Image { Source = ViewIconHelper.GetIcon("Or", "16") };
                        break;

                    // Any enum value added without an icon case here throws as soon as the menu
                    // opens.
                    default:
                        throw new ArgumentOutOfRangeException();
                }
                contextMenu.Items.Add(menuItem);
            }
        }
        #endregion

        #endregion

        #region IEditableMultiFilter Members

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void NotifyPropertyChanged(String propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion

        #region IEditableMultiFilter Members

        public event EventHandler<FilterChangedEventArgs> FilterChanged;

        protected void NotifyFilterChanged(IFilterNode filterNode, PropertyChangedEventArgs propertyChangedEventArgs)
        {
            if (FilterChanged != null)
            {
                FilterChanged(this, new FilterChangedEventArgs(this, filterNode, propertyChangedEventArgs));
            }
        }
        /// <summary>
        /// Get the parent node, Can be Null if this is the root node.
        /// </summary>
        /// <value>The parent node.</value>
        public IEditableMultiFilter Parent { get; private set; }

        /// <summary>
        /// Retrieve the attribute filter.
        /// </summary>
        /// <returns>schema analyzable filter.</returns>
        public IAttributeFilter GetAttributeFilter()
        {
            // Children that return null (no usable condition) are skipped, and a group left with
            // no filters returns null instead of an empty combination. For example, a group
            // holding only two empty conditions yields null, so its parent skips it as well.
            var attributeMultiFilter = new AttributeMultiFilter(CombinationType);
            foreach (IFilterNode filterNode in Filters)
            {
                IAttributeFilter attributeFilter = filterNode.GetAttributeFilter();
                if (attributeFilter != null)
                {
                    attributeMultiFilter.AddFilter(attributeFilter);
                }
            }
            if (attributeMultiFilter.Filters.Count != 0)
                return attributeMultiFilter;
            return null;
        }

        /// <summary>
        /// Get a flag indicating if this node requires slow retrieval.
        /// </summary>
        /// <value>if the target is slow</value>
        public bool IsSlow
        {
            // An empty or null list counts as not slow.
            get { return !(Filters == null || Filters.Count == 0) && Filters.Any(filter => filter.IsSlow); }
        }

        /// <summary>
        /// Gets or sets the combination type.
        /// </summary>
        /// <value>combination type (and/or)</value>
        public FilterCombinationType CombinationType
        {
            get { return _combinationType; }
            set
            {
                // The value is set and both events raised even when it does not change.
                _combinationType = value;
                NotifyPropertyChanged(HelperMethods.GetPropertyName(() => CombinationType));
                NotifyFilterChanged(this, new PropertyChangedEventArgs(HelperMethods.GetPropertyName(() => CombinationType)));
            }
        }

        /// <summary>
        /// ObservableCollection of filters.
        /// </summary>
        /// <value>The filters.</value>
        public ObservableCollection<IFilterNode> Filters { get; private set; }

        /// <summary>
        /// This method is called to determine if the <see cref="IEditableMultiFilter"/> can remove the specified <see cref="IFilterNode"/>.
        /// </summary>
        /// <param name="filter"/>The <see cref="IFilterNode"/> to remove.
        /// <returns>true if filter can be removed.</returns>
        public bool CanRemoveFilter(IFilterNode filter)
        {
            //We can only delete filters that are contained directly in the multi filter list that we are working with.
            //If the filter is the last one, the only cases that we still can return true is when this 
            //parent multi filter has another parent multi filter.
            if (Filters.Contains(filter))
            {
                // The root keeps at least one condition: with one child, removing it is refused;
                // with two, it is allowed.
                if (Parent == null) //This is the root node; Can it be deleted?
                {
                    if (Filters.Count > 1) //Only the root node, is not a valid filter.
                    {
                        return true;
                    }

                    return false; //The root node cannot be removed, so return false.
                }
                return true; //This is not the root node, so we will allow the delete.
            }
            return false; //Node does not contain the filter, then do not allow the filter to be removed
        }

        /// <summary>
        /// This method is called to remove the specified <see cref="IFilterNode"/> from the filters list.
        /// </summary>
        /// <param name="filter"/>The <see cref="IFilterNode"/> to remove.
        public void RemoveFilter(IFilterNode filter)
        {
            // Handlers are detached before removal; the CollectionChanged handler would unhook
            // PropertyChanged again, and removing a handler that is not attached does nothing.
            filter.PropertyChanged -= OnFilterNodePropertyChanged;
            var multiFilter = filter as EditableAttributeMultiFilter;
            if (multiFilter != null)
            {
                multiFilter.FilterChanged -= OnFilterChanged;
            }

            // A filter that is not a direct child is not removed, only logged with the current
            // count.
            if (!Filters.Remove(filter))
            {
                ErrorLogger.Warn("Requesting to remove filter from parent who does not contain the filter. Filters " + Filters.Count);
            }
        }


        /// <summary>
        /// Retrieves a list of filterable attributes for the layer of the current filter.
        /// </summary>
        /// <value>The filter able attributes.</value>
        public IList<FeatureAttribute> FilterableAttributes
        {
            get
            {
                //If the parent is null, then the first filter is the root filter.
                //A multi filter does not have a related database layer when its not used from the root filter.
                //Thus the first filter should retrieve and store the filterable attributes.
                //In all other cases, the filterable attributes are cached/stored in a backing property.
                if (Parent != null) return Parent.FilterableAttributes;

                return _filterableAttributes ??
                       (_filterableAttributes = _storage.GetFilterableAttributesForPartLayer(_layerKey));
            }
        }

        public bool IsDefaultFilter { get; private set; }

        /// <summary>
        /// Get the default filter, for when we are creating a new group.
        /// </summary>
        public static EditableAttributeMultiFilter GetDefaultFilter(LayerKey layerKey, IProjectStorage storage,
           ICatalogManager catalogManager, bool createUIElements = true)
        {
            var multiFilter = new EditableAttributeMultiFilter(null, layerKey, storage, catalogManager);
            multiFilter.Filters.Add(new EditableAttributeFilter(layerKey, storage, multiFilter, catalogManager, createUIElements));
            // Set after the condition is added, because adding a child clears the flag through
            // OnFilterCollectionChanged.
            multiFilter.IsDefaultFilter = true;
            return multiFilter;
        }
        #endregion

        #endregion
    }
}
