/*
 * Drives a step-by-step drill-down through part catalogs. The user chooses a catalog, then a part
 * type, then alternately a category and one of its values, narrowing the set of part keys until
 * parts are listed and one is selected. SelectItem dispatches on State to the handler for the
 * current step; each handler queries the loaded catalog storage and either moves to the next step
 * or falls through to listing parts. Every step that produces a list pushes a CatalogSearch onto a
 * history stack, and GoBack replays entries from that stack. Results reach listeners through
 * events raised by property setters, so assigning those properties is what notifies the UI.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Forms;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Properties;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class ObjectBrowser
    {
        /// <summary>
        /// These keys are passed to GetRemainingCategories to keep them out of the offered list.
        /// The list is cleared on reset and whenever a new part type is chosen.
        /// </summary>
        private readonly List<CatalogAttributeKey> _excludedCategories = new List<CatalogAttributeKey>();
        private readonly CatalogManager _catalogManager;
        /// <summary>
        /// History of drill-down steps, with the step currently shown on top. Each entry records
        /// the part keys and category matches it was built from, so replaying it rebuilds the same
        /// list.
        /// </summary>
        private readonly Stack<CatalogSearch> _searches;
        private CatalogAttributeKey _currentCatalogAttributeKey;
        private IList<CatalogAttributeKey> _matchingCategories;
        private IList<string> _matchingCategoryValues;
        private IList<Key> _matchingParts;
        private ObjectBrowserNavigationState _navigationState;
        /// <summary>
        /// Storage of the loaded catalog. It is assigned only by a successful LoadCatalog, and
        /// every query method below reads from it.
        /// </summary>
        private ICatalogStorage _repository;

        public ObjectBrowser(CatalogManager catalogManager)
        {
            if (catalogManager == null)
            {
                throw new ArgumentNullException("catalogManager");
            }

            _catalogManager = catalogManager;
            _searches = new Stack<CatalogSearch>();

            // Refreshing here sets the initial State: DatabaseSelectionMode when several catalogs
            // are usable, and ObjectTypeMode when exactly one loads.
            RefreshCatalogList();
        }

        public event EventHandler<EventArgs> BrowserReset;
        public event EventHandler<CategoriesFoundEventArgs> CategoriesFound;
        public event EventHandler<CategoryValuesFoundEventArgs> CategoryValuesFound;
        public event EventHandler<EventArgs> NavigationStateChanged;
        public event EventHandler<EventArgs> NoMatchesFound;
        public event EventHandler<CatalogFeatureSelectedEventArgs> PartSelected;
        public event EventHandler<EventArgs> PartTypesLoaded;
        public event EventHandler<CatalogFeaturesFoundEventArgs> PartsFound;

        public IList<CatalogInfo> AvailableCatalogs
        {
            get { return _catalogManager.UsableCatalogs; }
        }

        public CatalogInfo CurrentCatalog { get; private set; }

        public CatalogAttributeKey CurrentCatalogAttributeKey
        {
            get { return _currentCatalogAttributeKey; }
        }

        public CatalogFeatureType CurrentFeatureType { get; private set; }

        public IList<InFieldAttribute> CurrentPartTypeAdditionalInfoFields { get; private set; }

        public bool DeleteMode { get; set; }

        public IList<CatalogAttributeKey> MatchingCategories
        {
            get { return _matchingCategories; }
            // Assigning a different list raises CategoriesFound with only the category names.
            // Reassigning the same list object does nothing, and null is stored without an event.
            // CurrentFeatureType must be set before a non-null list is assigned, because its name
            // goes into the event.
            set
            {
                if (value == _matchingCategories)
                {
                    return;
                }
                _matchingCategories = value;
                if (_matchingCategories != null && CategoriesFound != null)
                {
                    var matchingCategoryNames =
                        _matchingCategories.Select(key => key.CategoryName).ToList();
                    CategoriesFound(this,
                        new CategoriesFoundEventArgs(matchingCategoryNames, CurrentFeatureType.Name));
                }
            }
        }

        public IList<string> MatchingCategoryValues
        {
            get { return _matchingCategoryValues; }
            private set
            {
                if (value == _matchingCategoryValues)
                {
                    return;
                }
                _matchingCategoryValues = value;
                if (_matchingCategoryValues != null && CategoryValuesFound != null)
                {
                    CategoryValuesFound(this,
                        new CategoryValuesFoundEventArgs(CurrentCatalogAttributeKey,
                            _matchingCategoryValues));
                }
            }
        }

        public ReadOnlyCollection<Key> MatchingPartKeys
        {
            get
            {
                return _matchingParts == null
                           ? null
                           : new ReadOnlyCollection<Key>(_matchingParts);
            }
            // TotalMatchingParts is updated here only when a PartsFound handler is attached.
            // MatchingPartsCategoryValues must already hold the rows for these keys, because it is
            // sent with the event.
            private set
            {
                if (value == _matchingParts)
                {
                    return;
                }
                _matchingParts = value;
                if (_matchingParts != null && PartsFound != null)
                {
                    TotalMatchingParts = value.Count;

                    PartsFound(this,
                        new CatalogFeaturesFoundEventArgs(
                            new ReadOnlyCollection<Key>(_matchingParts),
                            MatchingPartsCategoryValues));
                }
            }
        }

        /// <summary>
        /// Runs parallel to MatchingPartKeys. Entry i holds the values for part i, one per category
        /// of the current part type, in the same category order for every part.
        /// </summary>
        public IList<ReadOnlyCollection<CatalogAttributeValue>> MatchingPartsCategoryValues { get; private set; }

        public ObjectBrowserNavigationState NavigationState
        {
            get
            {
                return _navigationState;
            }
            private set
            {
                // NavigationStateChanged is raised only when the value actually changes.
                if (value != _navigationState)
                {
                    _navigationState = value;
                    if (NavigationStateChanged != null)
                    {
                        NavigationStateChanged(this, EventArgs.Empty);
                    }
                }
            }
        }

        public ReadOnlyCollection<CatalogFeatureType> PartTypes { get; private set; }

        public IList<CatalogAttributeValue> SelectedPartCategoryValues { get; private set; }

        public Key SelectedPartKey { get; private set; }

        public ObjectBrowserState State { get; private set; }

        public int TotalMatchingParts { get; private set; }

        /// <summary>
        /// The two names returned here are fixed and independent of the catalogs the manager
        /// reports.
        /// </summary>
        public IList<string> GetListOfPartDatabases()
        {
            return new List<string>
                       {
                           "Master Part Database",
                           "User Part Database"
                       };
        }

        public void GoBack()
        {
            // Two pops are needed because replaying a search pushes a fresh entry. For example,
            // with a stack of [Categories, CategoryValues], the first pop drops the values being
            // shown. The second removes the Categories entry, which RunPreviousSearch pushes again
            // while rebuilding that list.
            if (_searches.Count > 1)
            {
                // Get the top search off, we're going "back"
                _searches.Pop();

                // Load the previous search into the browser
                var currentSearch = _searches.Pop();
                RunPreviousSearch(currentSearch);
            }
            else if (State != ObjectBrowserState.DatabaseSelectionMode &&
                     State != ObjectBrowserState.ObjectTypeMode &&
                     AvailableCatalogs.Count > 1)
            {
                LoadPartTypes();
                _searches.Clear();
                return;
            }
            else
            {
                // go back to the beginning, there is only one search in the list
                Reset();
            }

            // This covers a replay that pushed nothing, for example when a category no longer
            // yields any values, which leaves the history empty.
            if (_searches.Count < 1)
            {
                NavigationState = ObjectBrowserNavigationState.None;
            }
        }

        /// <summary>
        /// Returns to the start. RefreshCatalogList chooses the first State again and may reload
        /// the only catalog; after that, history and the drill-down results are cleared. The
        /// setters ignore null, so listeners learn of the reset only through BrowserReset.
        /// </summary>
        public void Reset()
        {
            RefreshCatalogList();
            NavigationState = ObjectBrowserNavigationState.None;
            _searches.Clear();

            // Reset drill down values
            _currentCatalogAttributeKey = null;
            CurrentFeatureType = null;
            _excludedCategories.Clear();
            MatchingCategoryValues = null;
            MatchingPartKeys = null;
            SelectedPartKey = null;
            CurrentPartTypeAdditionalInfoFields = null;
            SelectedPartCategoryValues = null;

            if (BrowserReset != null)
            {
                BrowserReset(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// itemIndex indexes the list currently shown for State. An index beyond that list throws
        /// from the indexer, except in CategoryMode.
        /// </summary>
        public void SelectItem(int itemIndex)
        {
            switch (State)
            {
                case ObjectBrowserState.ObjectTypeMode:
                    PerformSelectForPartTypeMode(PartTypes[itemIndex]);
                    break;
                case ObjectBrowserState.CategoryMode:
                    // If all, there is no chosen category
                    var value = itemIndex <= MatchingCategories.Count - 1
                                    ? MatchingCategories[itemIndex].CategoryName
                                    : string.Empty;
                    PerformSelectForCategoryMode(value);
                    break;
                case ObjectBrowserState.CategoryValueMode:
                    PerformSelectForCategoryValueMode(CurrentCatalogAttributeKey,
                                                      MatchingCategoryValues[itemIndex]);
                    break;
                case ObjectBrowserState.ObjectMode:
                    UpdateSelectedPart(MatchingPartKeys[itemIndex]);
                    break;
                case ObjectBrowserState.DatabaseSelectionMode:
                    UpdateSelectedPartDatabase(itemIndex);
                    break;
            }
        }

        private void AddSearchToHistory(CatalogSearch search)
        {
            if (search == null)
            {
                throw new ArgumentNullException("search");
            }
            _searches.Push(search);
            // Every push sets NavigationState to Back, so a back action becomes available as soon
            // as history has an entry.
            NavigationState = ObjectBrowserNavigationState.Back;
        }

        private CatalogSearch GetCurrentSearch()
        {
            return _searches.Count > 0
                       ? _searches.Peek()
                       : null;
        }

        /// <summary>
        /// Switches the manager to the given catalog and takes its storage. Any exception is
        /// reported in a message box and the method returns false; _repository and CurrentCatalog
        /// are both assigned after the calls that can throw, so a failure leaves them unchanged.
        /// </summary>
        private bool LoadCatalog(CatalogInfo catalogInfo)
        {
            try
            {
                _catalogManager.LoadPartCatalog(catalogInfo.Id);
                _repository = _catalogManager.CurrentCatalog.Storage;
                CurrentCatalog = catalogInfo;
                return true;
            }
            catch (Exception)
            {
                MessageBox.Show("An error occurred while attempting to open the " +
                    Resources.MapObjectIdentifierLower +
                    " catalog.");
                return false;
            }
        }

        private void LoadPartTypes()
        {
            var types = new List<CatalogFeatureType>(_repository.GetListOfPartTypes());
            // Part types are ordered by name with string.CompareTo, which is a culture-sensitive
            // comparison.
            types.Sort((a, b) => a.Name.CompareTo(b.Name));
            PartTypes = new ReadOnlyCollection<CatalogFeatureType>(types);
            UpdateState(ObjectBrowserState.ObjectTypeMode);
            NavigationState = ObjectBrowserNavigationState.Back;

            if (PartTypesLoaded != null)
            {
                PartTypesLoaded(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Final step of a drill-down. It always records a Part search, so the part list can be
        /// replayed. It then either publishes the keys with each part's category values or raises
        /// NoMatchesFound. In the no-match branch the current key is labelled "Parts" instead of
        /// categoryName.
        /// </summary>
        private void LoadParts(string categoryName, IList<Key> partKeys,
                               IList<CategoryMatch> categoryMatches)
        {
            UpdateState(ObjectBrowserState.ObjectMode);
            TotalMatchingParts = partKeys != null ? partKeys.Count : 0;

            var currentSearch = new CatalogSearch(CatalogSearchType.Part)
            {
                FeatureType = CurrentFeatureType,
                MatchingCategories = categoryMatches,
                MatchingPartKeys = partKeys
            };
            AddSearchToHistory(currentSearch);

            if (partKeys != null &&
                partKeys.Count > 0)
            {
                _currentCatalogAttributeKey = new CatalogAttributeKey(categoryName,
                                                                      CurrentFeatureType.Name);
                var matchingPartsAttributeValues =
                    new List<ReadOnlyCollection<CatalogAttributeValue>>();

                // Values are read per part and per category. For example, 20 parts and 5
                // categories make 100 GetCategoryValue calls, and every row comes out in the same
                // category order.
                var attributes = _repository.GetCategories(CurrentFeatureType.Name);
                foreach (var key in partKeys)
                {
                    var featureValues = new List<CatalogAttributeValue>();
                    foreach (var attribute in attributes)
                    {
                        var attributeValue = _repository.GetCategoryValue(key, attribute.CatalogAttributeKey);
                        featureValues.Add(attributeValue);
                    }

                    matchingPartsAttributeValues.Add(new ReadOnlyCollection<CatalogAttributeValue>(featureValues));
                }

                // This must be assigned before MatchingPartKeys, whose setter sends it along with
                // PartsFound.
                MatchingPartsCategoryValues = matchingPartsAttributeValues;
                MatchingPartKeys = new ReadOnlyCollection<Key>(partKeys);
            }
            else
            {
                _currentCatalogAttributeKey = new CatalogAttributeKey(
                    "Parts", CurrentFeatureType.Name);

                if (NoMatchesFound != null)
                {
                    NoMatchesFound(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Narrows within the part keys and matches of the search on top of the history. An empty
        /// value (the "all" entry), or a category that has no available values, goes straight to
        /// the part list.
        /// </summary>
        private void PerformSelectForCategoryMode(string value)
        {
            IList<Key> partKeys = null;
            IList<CategoryMatch> categoryMatches = null;
            var currentSearch = GetCurrentSearch();
            if (currentSearch != null)
            {
                partKeys = currentSearch.MatchingPartKeys;
                categoryMatches = currentSearch.MatchingCategories;
            }

            if (string.IsNullOrEmpty(value))
            {
                LoadParts(null, partKeys, categoryMatches);
                return;
            }

            var catalogAttributeKey = new CatalogAttributeKey(value, CurrentFeatureType.Name);
            var matchFound = SearchForCategoryValues(catalogAttributeKey, partKeys,
                                                     categoryMatches);

            if (!matchFound)
            {
                LoadParts(null, partKeys, categoryMatches);
            }
        }

        /// <summary>
        /// Adds the chosen value to the matches accumulated so far and asks storage for the parts
        /// that have it, limited to the keys of the current search. If categories remain to narrow
        /// by, they are offered. If none remain, or exactly one part matches, the parts are listed.
        /// Zero matches also ends in LoadParts, which raises NoMatchesFound.
        /// </summary>
        private void PerformSelectForCategoryValueMode(CatalogAttributeKey catalogAttributeKey,
                                                       string value)
        {
            var categoryMatch = new CategoryMatch(catalogAttributeKey, value);

            var currentSearch = GetCurrentSearch();
            var matchingCategories = new List<CategoryMatch>();
            IList<Key> partKeys = null;
            // The current part keys are used only when the current search carries category
            // matches; otherwise null is passed as the restriction.
            if (currentSearch != null && currentSearch.MatchingCategories != null)
            {
                matchingCategories.AddRange(currentSearch.MatchingCategories);
                partKeys = currentSearch.MatchingPartKeys;
            }
            matchingCategories.Add(categoryMatch);
            var categoryMatchesFilter = matchingCategories.ToArray();
            var parts = _repository.GetMatchingParts(CurrentCatalogAttributeKey, value, partKeys);
            TotalMatchingParts = parts.Count;
            if (parts.Count > 0)
            {
                var matchFound = SearchForCategories(parts, categoryMatchesFilter);

                if (!matchFound || parts.Count == 1)
                {
                    LoadParts(CurrentCatalogAttributeKey.CategoryName, parts,
                              categoryMatchesFilter);
                }
            }
            else
            {
                LoadParts(CurrentCatalogAttributeKey.CategoryName, null, categoryMatchesFilter);
            }
        }

        /// <summary>
        /// Starts a drill-down for the chosen type with all its parts and no matches. A single
        /// part, or no category to narrow by, skips straight to listing the parts.
        /// </summary>
        private void PerformSelectForPartTypeMode(CatalogFeatureType featureType)
        {
            CurrentFeatureType = featureType;
            _excludedCategories.Clear();

            var infoFields = _repository.GetAdditionalInfoFields(featureType.Name);
            CurrentPartTypeAdditionalInfoFields = infoFields;

            var partKeys = _repository.GetListOfParts(featureType.Name);
            var matchFound = SearchForCategories(partKeys, null);

            if (!matchFound || (partKeys != null &&
                                partKeys.Count == 1))
            {
                LoadParts(featureType.Name, partKeys, null);
            }
        }

        /// <summary>
        /// Sets the opening State from the number of usable catalogs. More than one asks the user
        /// to choose. Exactly one is loaded and its sorted part types are listed without raising
        /// PartTypesLoaded. None raises NoMatchesFound. A failed load returns with State unchanged.
        /// </summary>
        private void RefreshCatalogList()
        {
            _catalogManager.RefreshCatalogs();
            if (_catalogManager.UsableCatalogs.Count > 1)
            {
                State = ObjectBrowserState.DatabaseSelectionMode;
            }
            else if (_catalogManager.UsableCatalogs.Count == 1)
            {
                if (!LoadCatalog(AvailableCatalogs[0]))
                {
                    return;
                }

                var types = new List<CatalogFeatureType>(_repository.GetListOfPartTypes());
                types.Sort((a, b) => a.Name.CompareTo(b.Name));
                PartTypes = new ReadOnlyCollection<CatalogFeatureType>(types);
                State = ObjectBrowserState.ObjectTypeMode;
            }
            else
            {
                if (NoMatchesFound != null)
                {
                    NoMatchesFound(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Replays a history entry with its stored keys and matches. Each branch pushes a fresh
        /// entry when it produces a list, which is why GoBack pops that entry before replaying.
        /// </summary>
        private void RunPreviousSearch(CatalogSearch search)
        {
            switch (search.SearchType)
            {
                case CatalogSearchType.CategoryValues:
                    {
                        SearchForCategoryValues(search.CatalogAttributeKey,
                                                search.MatchingPartKeys,
                                                search.MatchingCategories);
                    }
                    break;
                case CatalogSearchType.Part:
                    {
                        var key = search.CatalogAttributeKey != null
                                      ? search.CatalogAttributeKey.CategoryName
                                      : null;
                        LoadParts(key, search.MatchingPartKeys, search.MatchingCategories);
                    }
                    break;
                case CatalogSearchType.Categories:
                    {
                        SearchForCategories(search.MatchingPartKeys, search.MatchingCategories);
                    }
                    break;
            }
        }

        /// <summary>
        /// Offers the categories still left for these parts, minus any already used in
        /// categoryMatches. For example, remaining {Color, Size} with a match on Color leaves
        /// {Size}, so a Categories search is pushed and true is returned. If nothing is left, the
        /// method returns false without touching history, and the caller lists the parts.
        /// </summary>
        private bool SearchForCategories(IList<Key> partKeys, IList<CategoryMatch> categoryMatches)
        {
            TotalMatchingParts = partKeys.Count;

            var allCategoryMatches = categoryMatches == null
                                         ? new List<CategoryMatch>()
                                         : new List<CategoryMatch>(categoryMatches);

            var categoryKeys = _repository.GetRemainingCategories(
                CurrentFeatureType.Name, partKeys, _excludedCategories);

            // The == here is the key's value equality, so a category counts as already used when
            // both its category name and its part type name match.
            var matchingCategoryKeys = categoryKeys.Where(key => allCategoryMatches.Find(cm => cm.CatalogAttributeKey == key) == null).ToList();
            if (matchingCategoryKeys.Count > 0)
            {
                MatchingCategories = matchingCategoryKeys;
                var searchResults = new CatalogSearch(CatalogSearchType.Categories)
                {
                    FeatureType = CurrentFeatureType,
                    MatchingCategories = categoryMatches,
                    MatchingPartKeys = partKeys
                };
                AddSearchToHistory(searchResults);

                UpdateState(ObjectBrowserState.CategoryMode);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Lists the values the category takes among partKeys. If there are none, it returns false
        /// without touching history or the current key, and the caller falls back to listing parts.
        /// </summary>
        private bool SearchForCategoryValues(CatalogAttributeKey catalogAttributeKey,
                                             IList<Key> partKeys,
                                             IList<CategoryMatch> categoryMatches)
        {
            TotalMatchingParts = partKeys.Count;

            var categoryValues =
                _repository.GetAvailableCategoryValues(catalogAttributeKey, partKeys);
            if (categoryValues.Count > 0)
            {
                _currentCatalogAttributeKey = catalogAttributeKey;

                // SelectItem indexes the filtered list in CategoryValueMode, so the chosen value
                // is taken from this list rather than from categoryValues.
                MatchingCategoryValues = categoryValues.CaseInsensativeFilter();
                var searchResults = new CatalogSearch(CatalogSearchType.CategoryValues)
                {
                    FeatureType = CurrentFeatureType,
                    CatalogAttributeKey = catalogAttributeKey,
                    MatchingCategories = categoryMatches,
                    MatchingPartKeys = partKeys
                };
                AddSearchToHistory(searchResults);

                UpdateState(ObjectBrowserState.CategoryValueMode);
                return true;
            }

            return false;
        }

        /// <summary>
        /// A null key clears the selected values without raising PartSelected.
        /// </summary>
        private void UpdateSelectedPart(Key part)
        {
            SelectedPartKey = part;
            if (SelectedPartKey != null)
            {
                // grab the new categories and values
                var values = _repository.GetCategoryValues(part);
                SelectedPartCategoryValues = values;

                if (PartSelected != null)
                {
                    PartSelected(this,
                                 new CatalogFeatureSelectedEventArgs(SelectedPartKey,
                                     values, CurrentPartTypeAdditionalInfoFields));
                }
            }
            else
            {
                SelectedPartCategoryValues = null;
            }
        }

        /// <summary>
        /// itemIndex refers to AvailableCatalogs. If the load fails, the browser stays in database
        /// selection.
        /// </summary>
        private void UpdateSelectedPartDatabase(int itemIndex)
        {
            var catalogInfo = AvailableCatalogs[itemIndex];
            if (LoadCatalog(catalogInfo))
            {
                LoadPartTypes();
            }
        }

        private void UpdateState(ObjectBrowserState newState)
        {
            State = newState;
        }
    }
}
