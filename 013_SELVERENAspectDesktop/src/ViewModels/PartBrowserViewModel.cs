/*
 * Adapts an ObjectBrowser to WPF bindings. The constructor subscribes to the browser's navigation
 * events and then resets it. Each handler rebuilds one bound list (catalogs, part types,
 * categories, category values or parts) and sets the mode flags that tell the view which list to
 * show. A click comes back through SelectItemCommand as the clicked item. The item is turned into
 * its position in the current list and passed to ObjectBrowser.SelectItem, which drives the next
 * event. A chosen part hides the browser and raises BrowserPartSelected; otherwise closing may
 * raise SelectionCancelled.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Properties;
using SELVEREN.Aspect.Symbology;
using Ninject;
using System.Drawing;
using Key = SELVEREN.Aspect.DataStorage.Key;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
  public class PartBrowserViewModel : ViewModelBase
  {
    /// <summary>
    /// Owns the navigation state. Every list shown here is rebuilt from what it reports through its
    /// events and properties.
    /// </summary>
    private readonly ObjectBrowser _objectBrowser;
	private bool _backButtonEnabled;
    private bool _browserVisible;
    private ObservableCollection<string> _categoryItems;
    private ICommand _goBackCommand;
    private bool _hasItems;
    private ICommand _hidePartBrowserCommand;
    private bool _isInCategoryMode;
    private bool _isInPartTypeMode;
    private string _listHeaderText;
    private ObservableCollection<Dictionary<string, string>> _partItems;
    private ObservableCollection<PartBrowserPartTypeItem> _partTypeItems;
    private ICommand _selectItemCommand;
    /// <summary>
    /// Reset sets this and a part selection clears it. HidePartBrowser raises SelectionCancelled
    /// only while it is set. It starts false, so closing before any Reset call never reports a
    /// cancel.
    /// </summary>
    private bool _shouldCancelOnClose;
    private bool _isInPartCatalogSelectionMode;
    private ObservableCollection<CatalogInfo> _partCatalogs;

    /// <summary>
    /// Kept so that LoadPartTypeItemList can look up symbol settings for each part type in the
    /// current catalog.
    /// </summary>
    private CatalogManager _catalogManager;

    public PartBrowserViewModel(CatalogManager catalogManager)
    {
      _catalogManager = catalogManager;
      _objectBrowser = new ObjectBrowser(catalogManager);
      _objectBrowser.BrowserReset += OnBrowserReset;
      _objectBrowser.CategoriesFound += OnCategoriesFound;
      _objectBrowser.CategoryValuesFound += OnCategoryValuesFound;
      _objectBrowser.NoMatchesFound += OnNoMatchesFound;
      _objectBrowser.NavigationStateChanged += OnNavigationStateChanged;
      _objectBrowser.PartsFound += OnObjectsFound;
      _objectBrowser.PartSelected += OnObjectSelected;
      _objectBrowser.PartTypesLoaded += OnObjectTypesLoaded;
      // The handlers are attached before this first Reset, so any event it raises already reaches
      // them and fills the initial list.
      _objectBrowser.Reset();
    }

    public event EventHandler<SelectedPartEventArgs> BrowserPartSelected;

    public event EventHandler<EventArgs> SelectionCancelled;

    public bool BackButtonEnabled
    {
      get
      {
        return _backButtonEnabled;
      }
      set
      {
        _backButtonEnabled = value;
        RaisePropertyChanged("BackButtonEnabled");
      }
    }

    public ObjectBrowser Browser
    {
      get
      {
        return _objectBrowser;
      }
    }

    public bool BrowserVisible
    {
      get
      {
        return _browserVisible;
      }
      set
      {
        _browserVisible = value;
        RaisePropertyChanged("BrowserVisible");
      }
    }

    public ObservableCollection<string> CategoryItems
    {
      get
      {
        return _categoryItems;
      }
      set
      {
        _categoryItems = value;
        RaisePropertyChanged("CategoryItems");
      }
    }

    public ICommand GoBackCommand
    {
      get
      {
        // The command is created on first access and then reused, so bindings always see the same
        // instance.
        return _goBackCommand ?? (_goBackCommand = new RelayCommand(GoBack));
      }
    }

    public bool HasItems
    {
      get
      {
        return _hasItems;
      }
      set
      {
        _hasItems = value;
        RaisePropertyChanged("HasItems");
      }
    }

    public ICommand HidePartBrowserCommand
    {
      get
      {
        return _hidePartBrowserCommand ?? (_hidePartBrowserCommand = new RelayCommand(HidePartBrowser));
      }
    }

    public bool IsInCategoryMode
    {
      get
      {
        return _isInCategoryMode;
      }
      set
      {
        _isInCategoryMode = value;
        RaisePropertyChanged("IsInCategoryMode");
      }
    }

    public bool IsInPartTypeMode
    {
      get
      {
        return _isInPartTypeMode;
      }
      set
      {
        _isInPartTypeMode = value;
        RaisePropertyChanged("IsInPartTypeMode");
      }
    }

    public bool IsInPartCatalogSelectionMode
    {
      get
      {
        return _isInPartCatalogSelectionMode;
      }
      set
      {
        _isInPartCatalogSelectionMode = value;
        RaisePropertyChanged("IsInPartCatalogSelectionMode");
      }
    }

    public string ListHeaderText
    {
      get
      {
        return _listHeaderText;
      }
      set
      {
        _listHeaderText = value;
        RaisePropertyChanged("ListHeaderText");
      }
    }

    public ObservableCollection<Dictionary<string, string>> PartItems
    {
      get
      {
        return _partItems;
      }
      set
      {
        _partItems = value;
        RaisePropertyChanged("PartItems");
      }
    }

    public ObservableCollection<CatalogInfo> PartCatalogs
    {
      get
      {
        return _partCatalogs;
      }
      set
      {
        _partCatalogs = value;
        RaisePropertyChanged("PartCatalogs");
      }
    }

    public ObservableCollection<PartBrowserPartTypeItem> PartTypeItems
    {
      get
      {
        return _partTypeItems;
      }
      set
      {
        _partTypeItems = value;
        RaisePropertyChanged("PartTypeItems");
      }
    }

    public ICommand SelectItemCommand
    {
      get
      {
        return _selectItemCommand ?? (_selectItemCommand = new RelayCommand<object>(SelectItem));
      }
    }

    /// <summary>
    /// Resets navigation to the start without arming _shouldCancelOnClose, unlike Reset.
    /// </summary>
    public void GoToStart()
    {
      _objectBrowser.Reset();
    }

    public void Reset()
    {
      _objectBrowser.Reset();
      _shouldCancelOnClose = true;
    }

    /// <summary>
    /// Skips null entries and returns the first value whose key's CategoryName equals attributeName
    /// exactly. Returns null when none matches, so the caller simply omits that column.
    /// </summary>
    private static CatalogAttributeValue FindCategoryValue(
      IEnumerable<CatalogAttributeValue> categoryValues,
      string attributeName)
    {
      return categoryValues.FirstOrDefault(
        value => value != null && value.CatalogAttributeKey.CategoryName == attributeName);
    }

    private void GoBack()
    {
      _objectBrowser.GoBack();
    }

    private void HidePartBrowser()
    {
      BrowserVisible = false;
      // The event is checked for null because it has no subscribers until the owner attaches one.
      if (_shouldCancelOnClose && SelectionCancelled != null)
      {
        SelectionCancelled(this, EventArgs.Empty);
      }
    }

    /// <summary>
    /// Assigns a new collection instead of clearing the old one, so the view is told through the
    /// CategoryItems property change.
    /// </summary>
    private void LoadCategoryItemList(IEnumerable<string> categoryItems)
    {
      var categoryItemList = new List<string>();
      foreach (var categoryName in categoryItems)
      {
        categoryItemList.Add(categoryName);
      }
      CategoryItems = new ObservableCollection<string>(categoryItemList);
    }

    /// <summary>
    /// On empty or null input only HasItems is cleared, and the previous CategoryItems remain in
    /// the collection. Otherwise one extra entry is appended after the categories. With 3
    /// categories and 12 matching parts, the list holds 4 items and the last reads "Show Matching
    /// &lt;plural&gt; (12)". Its position, 3, is the index SelectItem passes to the browser.
    /// </summary>
    private void LoadCategoryList(IList<string> categoryNames)
    {
      ListHeaderText = "Categories";
      IsInCategoryMode = true;
      IsInPartTypeMode = false;
      IsInPartCatalogSelectionMode = false;
      if (categoryNames == null || categoryNames.Count == 0)
      {
        HasItems = false;
        return;
      }
      HasItems = true;
      LoadCategoryItemList(categoryNames);
      var listItemText = string.Empty;
      // When there are no matching parts, the count in parentheses is left out and only the label
      // is shown.
      if (_objectBrowser.TotalMatchingParts > 0)
      {
        listItemText += " (" + _objectBrowser.TotalMatchingParts + ")";
      }
      // This is added to the collection that LoadCategoryItemList just assigned.
      // ObservableCollection reports the Add to the bound view.
      CategoryItems.Add(string.Format(
        "Show Matching {0} {1}",
        Resources.MapObjectIdentifierPlural,
        listItemText));
    }

    /// <summary>
    /// The header shows the category being drilled into, and the values reuse the category list and
    /// category mode.
    /// </summary>
    private void LoadCategoryValueList(string category, IList<string> categoryValues)
    {
      ListHeaderText = category;
      IsInCategoryMode = true;
      IsInPartTypeMode = false;
      IsInPartCatalogSelectionMode = false;
      if (categoryValues == null || categoryValues.Count == 0)
      {
        HasItems = false;
        return;
      }
      HasItems = true;
      LoadCategoryItemList(categoryValues);
    }

    /// <summary>
    /// Catalog choice keeps IsInCategoryMode true and also sets IsInPartCatalogSelectionMode. The
    /// view tells a catalog list apart from a category list by the second flag.
    /// </summary>
    private void LoadPartDatabases(IList<CatalogInfo> databases)
    {
      ListHeaderText = Resources.MapObjectIdentifier + " Catalogs";
      IsInCategoryMode = true;
      IsInPartTypeMode = false;
      IsInPartCatalogSelectionMode = true;
      if (databases == null || databases.Count == 0)
      {
        HasItems = false;
        return;
      }
      HasItems = true;
      PartCatalogs = new ObservableCollection<CatalogInfo>(databases);
    }


    /// <summary>
    /// categoryValues must run parallel to parts: entry i holds the attribute values of part i and
    /// is read by index. Each part becomes a dictionary of at most three "Name:" to value pairs.
    /// The pairs are chosen by the current feature type's BrowserCategory1 to 3, and empty settings
    /// or values that are not found are skipped.
    /// </summary>
    private void LoadPartList(
      IList<Key> parts,
      IList<ReadOnlyCollection<CatalogAttributeValue>> categoryValues)
    {
      ListHeaderText = Resources.MapObjectIdentifierPlural;
      IsInCategoryMode = false;
      IsInPartTypeMode = false;
      IsInPartCatalogSelectionMode = false;
      if (parts == null || parts.Count == 0)
      {
        HasItems = false;
        return;
      }
      HasItems = true;
      var partItems = new List<Dictionary<string, string>>();
      for (var i = 0; i < parts.Count; ++i)
      {
        var itemAttributes = new Dictionary<string, string>();
        IEnumerable<CatalogAttributeValue> partCategoryValues = categoryValues[i];
        // Read inside the loop, so every row uses the feature type current while this list is
        // built.
        var currentFeatureType = _objectBrowser.CurrentFeatureType;
        if (!string.IsNullOrEmpty(currentFeatureType.BrowserCategory1))
        {
          var value = FindCategoryValue(partCategoryValues, currentFeatureType.BrowserCategory1);
          if (value != null)
          {
            itemAttributes.Add(value.CatalogAttributeKey.CategoryName + ":", value.Value);
          }
        }
        if (!string.IsNullOrEmpty(currentFeatureType.BrowserCategory2))
        {
          var value = FindCategoryValue(partCategoryValues, currentFeatureType.BrowserCategory2);
          // Guards against duplicate keys. If BrowserCategory1 and BrowserCategory2 both name
          // "Size", the row holds a single "Size:" entry and Dictionary.Add does not throw.
          if (value != null && !itemAttributes.ContainsKey(value.CatalogAttributeKey.CategoryName + ":"))
          {
            itemAttributes.Add(value.CatalogAttributeKey.CategoryName + ":", value.Value);
          }
        }
        if (!string.IsNullOrEmpty(currentFeatureType.BrowserCategory3))
        {
          var value = FindCategoryValue(partCategoryValues, currentFeatureType.BrowserCategory3);
          if (value != null && !itemAttributes.ContainsKey(value.CatalogAttributeKey.CategoryName + ":"))
          {
            itemAttributes.Add(value.CatalogAttributeKey.CategoryName + ":", value.Value);
          }
        }
        partItems.Add(itemAttributes);
      }
      // Rows keep the order of parts, so a row's index in PartItems is the index the browser
      // expects back.
      PartItems = new ObservableCollection<Dictionary<string, string>>(partItems);
    }

	/// <summary>
	/// For each part type, looks up its symbol settings by type name and current catalog id. It
	/// then loads large icons for the normal and pressed states, named from IconIndex: index 7
	/// gives "7-up" and "7-down". A missing icon leaves that image unset. Each icon is disposed
	/// once it has been converted to a bitmap source.
	/// </summary>
	private void LoadPartTypeItemList(IEnumerable<CatalogFeatureType> partTypes)
	{
		var partTypeItemList = new List<PartBrowserPartTypeItem>();
		var iconReader = App.Kernel.Get<IconPackReader>();
		foreach (var objectType in partTypes)
		{
			var settings = LayerFactory.GetSymbolSettingsForCatalog(new LayerKey(objectType.Name, Browser.CurrentCatalog.Id), _catalogManager);
			var objectTypeItem = new PartBrowserPartTypeItem { Name = objectType.Name };
			var iconIndex = settings.IconIndex;
			using (var icon = iconReader.GetIcon(IconType.MapObject, IconSize.Large, iconIndex + "-up"))
			{
				if (icon != null)
				{
					objectTypeItem.Icon = icon.ToBitmapSource();
				}
			}
			using (var icon = iconReader.GetIcon(IconType.MapObject, IconSize.Large, iconIndex + "-down"))
			{
				if (icon != null)
				{
					objectTypeItem.IconPressed = icon.ToBitmapSource();
				}
			}
			partTypeItemList.Add(objectTypeItem);
		}
		PartTypeItems = new ObservableCollection<PartBrowserPartTypeItem>(partTypeItemList);
	}

    private void LoadPartTypesList()
    {
      ListHeaderText = Resources.MapObjectClassDisplayIdentifierPlural;
      IsInCategoryMode = false;
      IsInPartTypeMode = true;
      IsInPartCatalogSelectionMode = false;
      var partTypes = _objectBrowser.PartTypes;
      if (partTypes != null && partTypes.Count > 0)
      {
        HasItems = true;
        LoadPartTypeItemList(partTypes);
      }
      else
      {
        HasItems = false;
      }
    }

    private void OnBrowserReset(object sender, EventArgs e)
    {
      // With several catalogs the user picks one first. With exactly one, the browser goes
      // straight to its part types. With none, the list is just marked empty.
      if (_objectBrowser.AvailableCatalogs.Count > 1)
      {
        LoadPartDatabases(_objectBrowser.AvailableCatalogs);
      }
      else if (_objectBrowser.AvailableCatalogs.Count == 1)
      {
        LoadPartTypesList();
      }
      else
      {
        HasItems = false;
      }
    }

    private void OnCategoriesFound(object sender, CategoriesFoundEventArgs e)
    {
      LoadCategoryList(e.Categories);
    }

    private void OnCategoryValuesFound(object sender, CategoryValuesFoundEventArgs e)
    {
      LoadCategoryValueList(e.CatalogAttributeKey.CategoryName, e.CategoryValues);
    }

    private void OnNavigationStateChanged(object sender, EventArgs e)
    {
      // Back is enabled only in the Subset navigation state.
      BackButtonEnabled = (_objectBrowser.NavigationState == ObjectBrowserNavigationState.Subset);
    }

    private void OnNoMatchesFound(object sender, EventArgs e)
    {
      // Clears only HasItems. The last lists and mode flags stay as they were.
      HasItems = false;
    }

    private void OnObjectSelected(object sender, CatalogFeatureSelectedEventArgs e)
    {
      // Cleared first, so a later HidePartBrowserCommand does not report a cancel after a
      // completed selection.
      _shouldCancelOnClose = false;
      BrowserVisible = false;
      // Feature type and key are read from the browser, not from the event args.
      NotifyPartSelected(new SelectedPartEventArgs(Browser.CurrentFeatureType, Browser.SelectedPartKey));
    }

    /// <summary>
    /// Public, so other code can raise BrowserPartSelected with a part chosen outside the browser.
    /// </summary>
    public void NotifyPartSelected(SelectedPartEventArgs selectedPart)
    {
      if (BrowserPartSelected != null)
      {
        BrowserPartSelected(this, selectedPart);
      }
    }

    private void OnObjectTypesLoaded(object sender, EventArgs e)
    {
      LoadPartTypesList();
    }

    private void OnObjectsFound(object sender, CatalogFeaturesFoundEventArgs e)
    {
      LoadPartList(e.Parts, e.CategoryValues);
    }

    /// <summary>
    /// The type tests run in order and a match sets index. The index is found with IndexOf, which
    /// compares strings by value, so the first equal category text wins. Other item types are
    /// compared by their Equals. A null or unrecognized context, or an item not found, leaves -1,
    /// and nothing is sent to the browser.
    /// </summary>
    private void SelectItem(object context)
    {
      var index = -1;
      if (context is CatalogInfo)
      {
        var database = context as CatalogInfo;
        index = PartCatalogs.IndexOf(database);
      }
      if (context is string)
      {
        var item = context as string;
        index = CategoryItems.IndexOf(item);
      }
      if (context is Dictionary<string, string>)
      {
        var item = context as Dictionary<string, string>;
        index = PartItems.IndexOf(item);
      }
      if (context is PartBrowserPartTypeItem)
      {
        var item = context as PartBrowserPartTypeItem;
        index = PartTypeItems.IndexOf(item);
      }
      if (index != -1)
      {
        _objectBrowser.SelectItem(index);
      }
    }
  }
}
