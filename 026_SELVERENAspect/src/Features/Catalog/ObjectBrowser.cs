/*
 * Runs a step-by-step search that narrows a parts catalog: pick a catalog, then a part type, then
 * alternate between choosing a category and one of its values until a list of matching parts
 * remains, then pick a part. SelectItem is the single entry point for choices and dispatches on
 * State to a PerformSelect or Update method. Those methods query the storage held in _repository
 * and publish results through property setters that raise events. Each category, value or part
 * list shown is recorded as a CatalogSearch pushed onto _searches, and GoBack replays the entry
 * below the top one.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Aspect.Properties;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class ObjectBrowser
    {
        private readonly CatalogManager _catalogManager;
        /// <summary>
        /// Passed to GetRemainingCategories so those categories are left out; cleared on reset and
        /// whenever a new part type is chosen.
        /// </summary>
        private readonly IList<CatalogAttributeKey> _excludedCategories = new List<CatalogAttributeKey>();
        /// <summary>
        /// Navigation history. The top entry describes the list currently shown; GoBack pops it and
        /// replays the one beneath.
        /// </summary>
        private readonly Stack<CatalogSearch> _searches;

        /// <summary>
        /// Category whose values are being offered, or the name under which the current part list
        /// was produced.
        /// </summary>
        private CatalogAttributeKey _currentCatalogAttributeKey;
        private IList<CatalogAttributeKey> _matchingCategories;
        private IList<string> _matchingCategoryValues;
        private IList<Key> _matchingParts;
        private ObjectBrowserNavigationState _navigationState;
        /// <summary>
        /// Storage of the catalog opened by LoadCatalog. It stays null until a catalog loads, and
        /// every query method reads it.
        /// </summary>
        private ICatalogStorage _repository;

        public ObjectBrowser(CatalogManager catalogManager)
        {
            if (catalogManager == null)
                throw new ArgumentNullException("catalogManager");

            _catalogManager = catalogManager;
            _searches = new Stack<CatalogSearch>();

            // _searches must exist before this call, because RefreshCatalogList picks the starting
            // State. No handler can be attached yet, so any event it raises here reaches nobody.
            RefreshCatalogList();
        }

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
            set
            {
                // Reference comparison: assigning the same list instance raises nothing. The event
                // reads CurrentFeatureType.Name, so a part type must be selected before a non-null
                // list is assigned while a handler is attached.
                if (value == _matchingCategories)
                    return;

                _matchingCategories = value;
                if (_matchingCategories != null && OnCategoriesFound != null)
                {
                    var categoryNames = _matchingCategories.Select(key => key.CategoryName).ToList();
                    OnCategoriesFound(this, new CategoriesFoundEventArgs(categoryNames, CurrentFeatureType.Name));
                }
            }
        }

        public IList<string> MatchingCategoryValues
        {
            get { return _matchingCategoryValues; }
            private set
            {
                // Reference comparison, as above. Handlers read CurrentCatalogAttributeKey, so it
                // must be set before this setter runs.
                if (value == _matchingCategoryValues)
                    return;

                _matchingCategoryValues = value;
                if (_matchingCategoryValues != null && OnCategoryValuesFound != null)
                    OnCategoryValuesFound(this, new CategoryValuesFoundEventArgs(CurrentCatalogAttributeKey, _matchingCategoryValues));
            }
        }

        public ReadOnlyCollection<Key> MatchingPartKeys
        {
            get
            {
                // A new wrapper is built on every read, so two reads return different objects over
                // the same list.
                if (_matchingParts != null)
                    return new ReadOnlyCollection<Key>(_matchingParts);

                return null;
            }
            private set
            {
                // LoadParts always passes a fresh ReadOnlyCollection, so in practice only a
                // null-to-null assignment is skipped. MatchingPartsCategoryValues must already be
                // set, because the PartsFound event carries it.
                if (value == _matchingParts)
                    return;

                _matchingParts = value;
                if (_matchingParts != null && OnPartsFound != null)
                {
                    TotalMatchingParts = value.Count;
                    OnPartsFound(this, new CatalogFeaturesFoundEventArgs(new ReadOnlyCollection<Key>(_matchingParts), MatchingPartsCategoryValues));
                }
            }
        }

        public IList<ReadOnlyCollection<CatalogAttributeValue>> MatchingPartsCategoryValues { get; private set; }

        public ObjectBrowserNavigationState NavigationState
        {
            get { return _navigationState; }
            private set
            {
                // Raised only on an actual change, so repeated Back assignments while navigating
                // fire once.
                if (value != _navigationState)
                {
                    _navigationState = value;

                    if (OnNavigationStateChanged != null)
                        OnNavigationStateChanged(this, EventArgs.Empty);
                }
            }
        }

        public ReadOnlyCollection<CatalogFeatureType> PartTypes { get; private set; }

        public IList<CatalogAttributeValue> SelectedPartCategoryValues { get; private set; }
        public Key SelectedPartKey { get; private set; }
        public ObjectBrowserState State { get; private set; }
        public int TotalMatchingParts { get; private set; }

        public IList<string> GetListOfPartDatabases()
        {
            // Fixed names, not read from the catalog manager.
            return new List<string>
                       {
                           "Master Part Database",
                           "User Part Database"
                       };
        }

        /// <summary>
        /// Reverts the browser to the state prior to the last selection
        /// </summary>
        /// <remarks>
        /// If this browser has no searches in its history, the browser
        /// will be reset.
        /// </remarks>
        public void GoBack()
        {
            // Example: history [Categories, CategoryValues, Part] pops Part, then pops
            // CategoryValues and replays it; the replay pushes it again, leaving [Categories,
            // CategoryValues].
            if (_searches.Count > 1)
            {
                _searches.Pop();

                // We get the second most recent search by popping once (and we'll discard it), 
                // and then once more to perform the search
                var searchToRun = _searches.Pop();
                RunPreviousSearch(searchToRun);
            }
            // Case where we should go back to object types before we go to databases
            else if (State != ObjectBrowserState.ObjectTypeMode && AvailableCatalogs.Count > 1)
            {
                // Reloads the part types of the catalog already open and drops the history;
                // NavigationState stays Back as LoadPartTypes set it.
                LoadPartTypes();
                _searches.Clear();
                return;
            }
            else
            {
                // Otherwise, we can't go back any further, so we reset
                Reset();
            }

            // A replayed search that finds nothing pushes no entry, so the stack can end empty
            // here and the Back state is withdrawn.
            if (_searches.Count < 1)
                NavigationState = ObjectBrowserNavigationState.None;
        }

        /// <summary>
        /// Reinitializes the browser
        /// </summary>
        public void Reset()
        {
            // Runs first, so State and PartTypes are decided before the rest is cleared.
            // NavigationStateChanged fires before the clearing and BrowserReset after it, so
            // BrowserReset handlers see the cleared state.
            RefreshCatalogList();
            NavigationState = ObjectBrowserNavigationState.None;

            _searches.Clear();

            _currentCatalogAttributeKey = null;
            CurrentFeatureType = null;
            _excludedCategories.Clear();
            MatchingCategoryValues = null;
            MatchingPartKeys = null;
            SelectedPartKey = null;
            CurrentPartTypeAdditionalInfoFields = null;
            SelectedPartCategoryValues = null;

            if (OnBrowserReset != null)
                OnBrowserReset(this, EventArgs.Empty);
        }

        /// <summary>
        /// Selects the item at the specified <paramref name="itemIndex"/> from the 
        /// collections currently being maintained by the browser
        /// </summary>
        /// <param name="itemIndex"></param>
        public void SelectItem(int itemIndex)
        {
            // Each mode indexes the list it is currently showing, so itemIndex must refer to that
            // list.
            switch (State)
            {
                case ObjectBrowserState.ObjectTypeMode:
                    PerformSelectForPartTypeMode(PartTypes[itemIndex]);
                    break;
                case ObjectBrowserState.CategoryMode:
                    // An index past the last category means "skip categories". Example: with 3
                    // categories, index 3 gives an empty string and the parts are listed directly.
                    string categoryValue = itemIndex > MatchingCategories.Count - 1
                                               ? string.Empty
                                               : MatchingCategories[itemIndex].CategoryName;

                    PerformSelectForCategoryMode(categoryValue);
                    break;
                case ObjectBrowserState.CategoryValueMode:
                    PerformSelectForCategoryValueMode(CurrentCatalogAttributeKey, MatchingCategoryValues[itemIndex]);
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
                throw new ArgumentNullException("search");

            _searches.Push(search);
            NavigationState = ObjectBrowserNavigationState.Back;
        }

        private CatalogSearch GetCurrentSearch()
        {
            return _searches.Count > 0 ? _searches.Peek() : null;
        }

        private bool LoadCatalog(CatalogInfo catalogInfo)
        {
            try
            {
                // The fields are assigned only after LoadPartCatalog returns, so if it throws,
                // _repository and CurrentCatalog keep the previous catalog.
                _catalogManager.LoadPartCatalog(catalogInfo.Id);

                _repository = _catalogManager.CurrentCatalog.Storage;
                CurrentCatalog = catalogInfo;
                
                return true;
            }
            catch (Exception)
            {
                // Any exception ends here; callers only see false.
                System.Windows.Forms.MessageBox.Show("An error occurred while attempting to open the " + Resources.MapObjectIdentifierLower + " catalog.");
                return false;
            }
        }

        private void LoadPartTypes()
        {
            var partTypes = new List<CatalogFeatureType>(_repository.GetListOfPartTypes());
            // Sorted with culture-aware string.CompareTo on Name, the same order
            // RefreshCatalogList uses.
            partTypes.Sort((a, b) => a.Name.CompareTo(b.Name));

            PartTypes = new ReadOnlyCollection<CatalogFeatureType>(partTypes);

            UpdateState(ObjectBrowserState.ObjectTypeMode);
            NavigationState = ObjectBrowserNavigationState.Back;

            // Unlike the category and part steps, loading part types pushes nothing onto the
            // history.
            if (OnPartTypesLoaded != null)
                OnPartTypesLoaded(this, EventArgs.Empty);
        }

        private void LoadParts(string categoryName, IList<Key> partKeys, IList<CategoryMatch> categoryMatches)
        {
            UpdateState(ObjectBrowserState.ObjectMode);
            // With null part keys the total is 0.
            TotalMatchingParts = partKeys != null ? partKeys.Count : 0;

            // store this as a search, but with its matched parts
            var search = new CatalogSearch(CatalogSearchType.Part)
                             {
                                 FeatureType = CurrentFeatureType,
                                 MatchingCategories = categoryMatches,
                                 MatchingPartKeys = partKeys
                             };
            // Pushed even when nothing matched, so GoBack can leave an empty result. No
            // CatalogAttributeKey is stored, so replaying this entry passes a null category name.
            AddSearchToHistory(search);

            if (partKeys != null && partKeys.Count > 0)
            {
                _currentCatalogAttributeKey = new CatalogAttributeKey(categoryName, CurrentFeatureType.Name);

                var matchingPartCategoriesValues = new List<ReadOnlyCollection<CatalogAttributeValue>>();
                // The categories are fetched once, then one value is read per part per category.
                // Example: 4 parts and 3 categories make 12 GetCategoryValue calls and 4 rows of 3
                // values, in category order.
                IList<CatalogAttribute> categories = _repository.GetCategories(CurrentFeatureType.Name);
                foreach (var key in partKeys)
                {
                    var categoryValues = new List<CatalogAttributeValue>();
                    foreach (var category in categories)
                    {
                        CatalogAttributeValue value = _repository.GetCategoryValue(key, category.CatalogAttributeKey);
                        categoryValues.Add(value);
                    }

                    matchingPartCategoriesValues.Add(new ReadOnlyCollection<CatalogAttributeValue>(categoryValues));
                }

                // Assigned before MatchingPartKeys, because that setter raises PartsFound with
                // these rows.
                MatchingPartsCategoryValues = matchingPartCategoriesValues;
                MatchingPartKeys = new ReadOnlyCollection<Key>(partKeys);
            }
            else // no matches/nothing found
            {
                // With no parts the key uses the fixed category name "Parts", and MatchingPartKeys
                // is left as it was.
                _currentCatalogAttributeKey = new CatalogAttributeKey("Parts", CurrentFeatureType.Name);

                if (OnNoMatchesFound != null)
                    OnNoMatchesFound(this, EventArgs.Empty);
            }
        }

        private void PerformSelectForCategoryMode(string value)
        {
            IList<Key> partKeys = null;
            IList<CategoryMatch> categoryMatches = null;

            // The top entry is the Categories search pushed when the category list was shown; its
            // parts and matches are what this choice narrows further.
            CatalogSearch search = GetCurrentSearch();
            if (search != null)
            {
                partKeys = search.MatchingPartKeys;
                categoryMatches = search.MatchingCategories;
            }

            // A null/empty string is a request to continue past this empty attribute
            if (string.IsNullOrEmpty(value))
            {
                LoadParts(null, partKeys, categoryMatches);
                return;
            }

            var attributeKey = new CatalogAttributeKey(value, CurrentFeatureType.Name);

            // A category with no values among these parts falls through to the part list.
            bool matchesFound = SearchForCategoryValues(attributeKey, partKeys, categoryMatches);
            if (!matchesFound)
            {
                LoadParts(null, partKeys, categoryMatches);
            }
        }

        private void PerformSelectForCategoryValueMode(CatalogAttributeKey catalogAttributeKey, string value)
        {
            var currentMatch = new CategoryMatch(catalogAttributeKey, value);

            CatalogSearch search = GetCurrentSearch();

            var newCategoryMatches = new List<CategoryMatch>();
            IList<Key> currentPartKeys = null;

            // Earlier matches and part keys are carried over only when the current search has
            // category matches; otherwise null part keys go to GetMatchingParts.
            if (search != null && search.MatchingCategories != null)
            {
                newCategoryMatches.AddRange(search.MatchingCategories);
                currentPartKeys = search.MatchingPartKeys;
            }

            // get the matching objects and try to run the next search for categories
            newCategoryMatches.Add(currentMatch);
            CategoryMatch[] categoryMatchArray = newCategoryMatches.ToArray();

            // Here CurrentCatalogAttributeKey is the same key SelectItem passed in, set when the
            // value list was produced.
            IList<Key> partKeys = _repository.GetMatchingParts(CurrentCatalogAttributeKey, value, currentPartKeys);
            TotalMatchingParts = partKeys.Count;

            if (partKeys.Count > 0)
            {
                bool matchesFound = SearchForCategories(partKeys, categoryMatchArray);
                // With exactly one part, SearchForCategories may already have pushed a Categories
                // entry; the part list is then pushed on top of it, and GoBack returns to that
                // category list.
                if (!matchesFound || partKeys.Count == 1)
                {
                    LoadParts(CurrentCatalogAttributeKey.CategoryName, partKeys, categoryMatchArray);
                }
            }
            else
            {
                // Zero parts: LoadParts records the search and raises NoMatchesFound.
                LoadParts(CurrentCatalogAttributeKey.CategoryName, null, categoryMatchArray);
            }
        }

        private void PerformSelectForPartTypeMode(CatalogFeatureType featureType)
        {
            CurrentFeatureType = featureType;
            // Excluded categories belong to the previous part type, so they are cleared first.
            _excludedCategories.Clear();

            IList<InFieldAttribute> inFieldAttributes = _repository.GetAdditionalInfoFields(featureType.Name);
            CurrentPartTypeAdditionalInfoFields = inFieldAttributes;

            IList<Key> parts = _repository.GetListOfParts(featureType.Name);
            // No matches yet, so all remaining categories of this type are offered.
            bool matchesFound = SearchForCategories(parts, null);

            // Example: a type with one part skips the category step and lists that part directly,
            // under the type's name.
            if (!matchesFound || (parts != null && parts.Count == 1))
            {
                LoadParts(featureType.Name, parts, null);
            }
        }

        private void RefreshCatalogList()
        {
            _catalogManager.RefreshCatalogs();

            // More than one catalog: the user must pick one first, and nothing is loaded yet.
            if (_catalogManager.UsableCatalogs.Count > 1)
            {
                State = ObjectBrowserState.DatabaseSelectionMode;
            }
            else if (_catalogManager.UsableCatalogs.Count == 1)
            {
                // If LoadCatalog fails, its message has been shown and State is left as it was.
                if (!LoadCatalog(AvailableCatalogs[0]))
                    return;

                // Same loading and sorting as LoadPartTypes, but without raising PartTypesLoaded
                // or changing NavigationState.
                var featureTypes = new List<CatalogFeatureType>(_repository.GetListOfPartTypes());
                featureTypes.Sort((a, b) => a.Name.CompareTo(b.Name));

                PartTypes = new ReadOnlyCollection<CatalogFeatureType>(featureTypes);

                State = ObjectBrowserState.ObjectTypeMode;
            }
            else
            {
                // No usable catalog: State is left unchanged and only NoMatchesFound is raised.
                if (OnNoMatchesFound != null)
                    OnNoMatchesFound(this, EventArgs.Empty);
            }
        }

        private void RunPreviousSearch(CatalogSearch search)
        {
            // Replaying pushes the search again: LoadParts always does, the two Search methods
            // only when they find something.
            switch (search.SearchType)
            {
                case CatalogSearchType.CategoryValues:
                    SearchForCategoryValues(search.CatalogAttributeKey, search.MatchingPartKeys, search.MatchingCategories);
                    break;
                case CatalogSearchType.Part:
                    string categoryName = search.CatalogAttributeKey != null
                        ? search.CatalogAttributeKey.CategoryName
                        : null;

                    LoadParts(categoryName, search.MatchingPartKeys, search.MatchingCategories);
                    break;
                case CatalogSearchType.Categories:
                    SearchForCategories(search.MatchingPartKeys, search.MatchingCategories);
                    break;
            }
        }

        private bool SearchForCategories(IList<Key> partKeys, IList<CategoryMatch> categoryMatches)
        {
            // partKeys must not be null, because its Count is read first.
            TotalMatchingParts = partKeys.Count;

            // Retrieve all the remaining categories for the features we currently match
            var allCategoryMatches = categoryMatches == null ? new List<CategoryMatch>() : new List<CategoryMatch>(categoryMatches);
            IList<CatalogAttributeKey> remainingCategories = _repository.GetRemainingCategories(CurrentFeatureType.Name, partKeys, _excludedCategories);

            // Categories already matched are dropped, using the value equality of ==. Example:
            // remaining {Color, Size} with a match on Color leaves {Size}.
            var categories =
                remainingCategories.Where(key => allCategoryMatches.Find(cm => cm.CatalogAttributeKey == key) == null).ToList();

            if (categories.Count > 0)
            {
                // CategoriesFound fires from this setter before the entry is pushed and State
                // becomes CategoryMode.
                MatchingCategories = categories;

                // The entry keeps the incoming categoryMatches as given, which can be null on the
                // first step.
                CatalogSearch search = new CatalogSearch(CatalogSearchType.Categories)
                                           {
                                               FeatureType = CurrentFeatureType,
                                               MatchingCategories = categoryMatches,
                                               MatchingPartKeys = partKeys
                                           };
                AddSearchToHistory(search);
                UpdateState(ObjectBrowserState.CategoryMode);

                return true;
            }

            // Otherwise, if we have no more categories, we are done.
            return false;
        }

        private bool SearchForCategoryValues(CatalogAttributeKey catalogAttributeKey, IList<Key> partKeys,
                                             IList<CategoryMatch> categoryMatches)
        {
            // partKeys must not be null here either.
            TotalMatchingParts = partKeys.Count;

            IList<string> values = _repository.GetAvailableCategoryValues(catalogAttributeKey, partKeys);
            // The count is checked before CaseInsensativeFilter runs, and the filtered list is
            // what gets shown.
            if (values.Count > 0)
            {
                // Set before MatchingCategoryValues, whose setter puts this key in the
                // CategoryValuesFound arguments.
                _currentCatalogAttributeKey = catalogAttributeKey;
                MatchingCategoryValues = values.CaseInsensativeFilter();

                CatalogSearch search = new CatalogSearch(CatalogSearchType.CategoryValues)
                                           {
                                               FeatureType = CurrentFeatureType,
                                               CatalogAttributeKey = catalogAttributeKey,
                                               MatchingCategories = categoryMatches,
                                               MatchingPartKeys = partKeys,
                                           };
                AddSearchToHistory(search);
                UpdateState(ObjectBrowserState.CategoryValueMode);

                return true;
            }

            return false;
        }

        private void UpdateSelectedPart(Key part)
        {
            SelectedPartKey = part;
            // A null key clears the selected values and raises no PartSelected event.
            if (SelectedPartKey != null)
            {
                IList<CatalogAttributeValue> values = _repository.GetCategoryValues(part);
                SelectedPartCategoryValues = values;

                if (OnPartSelected != null)
                    OnPartSelected(this, new CatalogFeatureSelectedEventArgs(SelectedPartKey, values, CurrentPartTypeAdditionalInfoFields));
            }
            else
            {
                SelectedPartCategoryValues = null;
            }
        }

        private void UpdateSelectedPartDatabase(int itemIndex)
        {
            // itemIndex must be a valid position in AvailableCatalogs. If the load fails, State
            // stays DatabaseSelectionMode and no part types are loaded.
            CatalogInfo catalogInfo = AvailableCatalogs[itemIndex];
            if (LoadCatalog(catalogInfo))
            {
                LoadPartTypes();
            }
        }

        private void UpdateState(ObjectBrowserState newState)
        {
            State = newState;
        }

        #region Events

        /// <summary>
        /// Backing delegates for the public events below. Each raise site checks for null, so an
        /// event with no subscribers is skipped.
        /// </summary>
        private EventHandler<EventArgs> OnBrowserReset;
        private EventHandler<CategoriesFoundEventArgs> OnCategoriesFound;
        private EventHandler<CategoryValuesFoundEventArgs> OnCategoryValuesFound;
        private EventHandler<EventArgs> OnNavigationStateChanged;
        private EventHandler<EventArgs> OnNoMatchesFound;
        private EventHandler<CatalogFeatureSelectedEventArgs> OnPartSelected;
        private EventHandler<EventArgs> OnPartTypesLoaded;
        private EventHandler<CatalogFeaturesFoundEventArgs> OnPartsFound;

        /// <summary>
        /// The Reset event is raised when this browser has its state cleared.
        /// </summary>
        public event EventHandler<EventArgs> BrowserReset
        {
            add { OnBrowserReset += value; }
            remove { OnBrowserReset -= value; }
        }

        /// <summary>
        /// The CategoriesFound event is raised when a set of categories is compiled
        /// from a search against the catalog.
        /// </summary>
        public event EventHandler<CategoriesFoundEventArgs> CategoriesFound
        {
            add { OnCategoriesFound += value; }
            remove { OnCategoriesFound -= value; }
        }

        /// <summary>
        /// The CategoryValuesFound event is raised when the parts in the browser's search history
        /// have been filtered enough that it is necessary to display a set of category values to
        /// continue the search.
        /// </summary>
        public event EventHandler<CategoryValuesFoundEventArgs> CategoryValuesFound
        {
            add { OnCategoryValuesFound += value; }
            remove { OnCategoryValuesFound -= value; }
        }

        /// <summary>
        /// The NavigationStateChanged event is raised when the browser's navigation state
        /// changes. This would occur if the first selection is not made or if the browser's state
        /// is reset.
        /// </summary>
        public event EventHandler<EventArgs> NavigationStateChanged
        {
            add { OnNavigationStateChanged += value; }
            remove { OnNavigationStateChanged -= value; }
        }

        /// <summary>
        /// The NoMatchesFound event is raised when the browser has filtered its search history
        /// down to zero matching parts or no usable catalog is available.
        /// </summary>
        public event EventHandler<EventArgs> NoMatchesFound
        {
            add { OnNoMatchesFound += value; }
            remove { OnNoMatchesFound -= value; }
        }

        /// <summary>
        /// The PartSelected event is raised when a single part is selected from a list. This
        /// event includes the part's <see cref="Key"/> and a list of its 
        /// <see cref="CatalogAttributeValue">category values</see>
        /// .
        /// </summary>
        public event EventHandler<CatalogFeatureSelectedEventArgs> PartSelected
        {
            add { OnPartSelected += value; }
            remove { OnPartSelected -= value; }
        }

        /// <summary>
        /// The PartTypesLoaded event is raised when the browser loads up a set of
        /// <see cref="CatalogFeatureType">FeatureTypes</see> from the catalog.
        /// </summary>
        public event EventHandler<EventArgs> PartTypesLoaded
        {
            add { OnPartTypesLoaded += value; }
            remove { OnPartTypesLoaded -= value; }
        }

        /// <summary>
        /// The PartsFound event is raised when the browser has enough information about the
        /// parts in the search history to determine a set of objects that matches the search.
        /// This event includes the <see cref="Key">part keys</see> and the
        /// <see cref="CatalogAttributeValue">category values</see> for each part in the list.
        /// </summary>
        public event EventHandler<CatalogFeaturesFoundEventArgs> PartsFound
        {
            add { OnPartsFound += value; }
            remove { OnPartsFound -= value; }
        }

        #endregion
    }
}
