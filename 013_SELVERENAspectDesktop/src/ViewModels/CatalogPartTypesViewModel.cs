/*
 * Runs the catalog editor for part types. It loads every part type from the current catalog
 * storage into view models sorted by name, tracks the selected one, and offers commands to add or
 * delete part types, parts and the attributes of a draft part type. Selecting a part type builds a
 * new PartsViewModel and symbol settings for it, and rewires change handlers so the browser
 * category summaries stay current. Four tab flags work like radio buttons on the selected part
 * type. A lightbox collects the draft name, geometry and attributes, and IDataErrorInfo validation
 * gates the add command.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using ESRI.ArcGIS.Mobile.Geometries;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using Ninject;
using SELVEREN.Aspect.Desktop;
using Key = SELVEREN.Aspect.DataStorage.Key;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
  public class CatalogPartTypesViewModel : ViewModelBase, IDataErrorInfo
  {
    #region constants

    /// <summary>
    /// Placeholder texts shown in empty input boxes. The can-execute checks compare against them,
    /// so the placeholder is never accepted as a real name.
    /// </summary>
    public const string EmptyAttributeName = "Type a new name...";
    public const string EmptyPartTypeName = "Type a new name...";
    public const string EmptyAttributeValue = "Type a new selectable value...";

    #endregion

    #region fields

    /// <summary>
    /// Every add, modify and delete goes through this storage. RefreshCatalogStorage replaces the
    /// reference without reloading the part type list.
    /// </summary>
    private ICatalogStorage _catalogStorage;
    /// <summary>
    /// Master list kept sorted by name. PartTypes is rebuilt from it after each add or delete.
    /// </summary>
    private readonly List<CatalogPartTypeViewModel> _partTypes;
    private ICommand _addPartCommand;
    private ICommand _addPartTypeCatalogAttributeCommand;
    private ICommand _addPartTypeCommand;
    private ICommand _cancelCommand;
    private ICommand _deletePartCommand;
    private ICommand _deletePartTypeCatalogAttributeCommand;
    private ICommand _deletePartTypeCommand;
    private string _newPartTypeCatalogAttributeName;
    /// <summary>
    /// Draft attribute list for the new part type. It is created once and then only cleared, so
    /// bindings keep the same instance.
    /// </summary>
    private ObservableCollection<CatalogAttribute> _newPartTypeCatalogAttributes;
    private GeometryType _newPartTypeGeometryType;
    private bool _newPartTypeLightboxVisible;
    private string _newPartTypeName;
    private ObservableCollection<CatalogPartTypeViewModel> _observablePartTypes;
    private PartsViewModel _partsViewModel;
    private CatalogPartTypeViewModel _selectedPartType;
    private ICommand _showNewPartTypeLightboxCommand;
    private PartTypeSymbolSettingsViewModel _selectedPartTypeSymbolSettings;
    private Guid _catalogId;
    private bool _symbologySelected;
    private bool _partBrowserAttributesSelected;
    private bool _catalogAttributesSelected;
    private bool _inFieldAttributesSelected;
    /// <summary>
    /// Cached attribute list of the part selected in PartsViewModel. It is reused when only a
    /// browser category changes.
    /// </summary>
    private ObservableCollection<PartCatalogAttributeViewModel> _selectedPartAttributes;
    private System.Windows.Visibility _partTypeControlsVisibility;

    #endregion

    #region constructors

    /// <summary>
    /// Needs a CatalogManager with a current catalog registered in App.Kernel.
    /// </summary>
    public CatalogPartTypesViewModel()
    {
      _catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
      _catalogId = App.Kernel.Get<CatalogManager>().CurrentPartCatalogId;
      IList<CatalogFeatureType> partTypes = _catalogStorage.GetListOfPartTypes();
      _partTypes = new List<CatalogPartTypeViewModel>();
      foreach (var partType in partTypes)
      {
        var item = new CatalogPartTypeViewModel(partType);
        // Each part type's attribute add and remove events are routed to the PartsViewModel of
        // whichever part type is selected.
        item.CatalogAttributeRemoved += OnCatalogAttributeRemoved;
        item.CatalogAttributeAdded += OnCatalogAttributeAdded;
        _partTypes.Add(item);
      }

      // Sorting must come before UpdateObservablePartTypes, because the observable collection
      // copies the list in its current order.
      SortPartTypes();
      UpdateObservablePartTypes();

      if (PartTypes.Count > 0)
      {
        SelectedPartType = PartTypes[0];
      }
      else
      {
        // With an empty catalog nothing is selected. Hidden keeps the layout space of the
        // dependent controls while hiding them.
        PartTypeControlsVisibility = System.Windows.Visibility.Hidden;
      }

      // This creates CatalogAttributes, which the can-execute checks and the validation indexer
      // read, so it must run before any command is queried.
      SetDefaultNewPartTypeValues();
      // Runs after a part type is selected, so the setter can show the symbology tab on it
      // straight away.
      SymbologySelected = true;
    }

    #endregion

    #region public properties

    /// <summary>
    /// Property to hide or show controls that depend on a part type being selected to show in the view.
    /// </summary>
    public System.Windows.Visibility PartTypeControlsVisibility
    {
      get
      {
        return _partTypeControlsVisibility;
      }
      set
      {
        _partTypeControlsVisibility = value;
        RaisePropertyChanged("PartTypeControlsVisibility");
      }
    }

    /// <summary>
    /// Displays the symbology tab for the currently selected part type.
    /// </summary>
    public bool SymbologySelected
    {
      get
      {
        return _symbologySelected;
      }
      // Setting true collapses the other three tabs. Setting false only collapses symbology. The
      // symbol settings are non-null here because SelectedPartType's setter creates them together
      // with the selection.
      set
      {
        _symbologySelected = value;
        if (SelectedPartType != null)
        {
          SelectedPartTypeSymbolSettings.SymbologyVisibility = _symbologySelected ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
          if (_symbologySelected)
          {
            SelectedPartType.PartBrowserAttributesVisibility = System.Windows.Visibility.Collapsed;
            SelectedPartType.CatalogAttributesVisibility = System.Windows.Visibility.Collapsed;
            SelectedPartType.InFieldAttributesVisibility = System.Windows.Visibility.Collapsed;
          }
        }

        RaisePropertyChanged("SymbologySelected");
      }

    }
    /// <summary>
    /// Decides whether the attribute name box resets to the placeholder or to an empty string after
    /// an add. AddPartTypeCatalogAttribute clears it each time.
    /// </summary>
    public bool IsButtonClick { get; set; }
    /// <summary>
    /// Displays the part browser tab for the currently selected part type.
    /// </summary>
    public bool PartBrowserAttributesSelected
    {
      get
      {
        return _partBrowserAttributesSelected;
      }
      set
      {
        _partBrowserAttributesSelected = value;
        if (SelectedPartType != null)
        {
          SelectedPartType.PartBrowserAttributesVisibility = _partBrowserAttributesSelected ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
          if (_partBrowserAttributesSelected)
          {
            SelectedPartType.CatalogAttributesVisibility = System.Windows.Visibility.Collapsed;
            SelectedPartType.InFieldAttributesVisibility = System.Windows.Visibility.Collapsed;
            SelectedPartTypeSymbolSettings.SymbologyVisibility = System.Windows.Visibility.Collapsed;
          }
        }
        RaisePropertyChanged("PartBrowserAttributesSelected");
      }
    }

    /// <summary>
    /// Displays the part catalog attributes tab for the currently selected part type.
    /// </summary>
    public bool CatalogAttributesSelected
    {
      get
      {
        return _catalogAttributesSelected;
      }
      set
      {
        _catalogAttributesSelected = value;
        if (SelectedPartType != null)
        {
          SelectedPartType.CatalogAttributesVisibility = _catalogAttributesSelected ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
          if (_catalogAttributesSelected)
          {
            SelectedPartType.InFieldAttributesVisibility = System.Windows.Visibility.Collapsed;
            SelectedPartTypeSymbolSettings.SymbologyVisibility = System.Windows.Visibility.Collapsed;
            SelectedPartType.PartBrowserAttributesVisibility = System.Windows.Visibility.Collapsed;
          }
        }
        RaisePropertyChanged("CatalogAttributesSelected");
      }
    }

    /// <summary>
    /// Displays the in-field attributes tab for the currently selected part type.
    /// </summary>
    public bool InFieldAttributesSelected
    {
      get
      {
        return _inFieldAttributesSelected;
      }
      set
      {
        _inFieldAttributesSelected = value;
        if (SelectedPartType != null)
        {
          SelectedPartType.InFieldAttributesVisibility = _inFieldAttributesSelected ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
          if (InFieldAttributesSelected)
          {
            SelectedPartTypeSymbolSettings.SymbologyVisibility = System.Windows.Visibility.Collapsed;
            SelectedPartType.PartBrowserAttributesVisibility = System.Windows.Visibility.Collapsed;
            SelectedPartType.CatalogAttributesVisibility = System.Windows.Visibility.Collapsed;
          }
        }
        RaisePropertyChanged("InFieldAttributesSelected");
      }
    }

    /// <summary>
    /// Only the storage reference and the selected symbol settings are refreshed. Part types
    /// already loaded stay as they are.
    /// </summary>
    public void RefreshCatalogStorage()
    {
      _catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
      // SelectedPartTypeSymbolSettings is null when no part type is selected, so this call is
      // skipped then.
      if (this.SelectedPartTypeSymbolSettings != null)
        this.SelectedPartTypeSymbolSettings.RefreshMasterCatalogStorage();
    }

    public bool NewPartTypeLightboxVisible
    {
      get { return _newPartTypeLightboxVisible; }
      set
      {
        _newPartTypeLightboxVisible = value;
        RaisePropertyChanged("NewPartTypeLightboxVisible");
      }
    }

    public ICommand AddPartCommand
    {
      // Each command is built on first access and then cached. RelayCommand asks the paired Can
      // method to enable or disable it.
      get { return _addPartCommand ?? (_addPartCommand = new RelayCommand(AddPart, CanAddPart)); }
    }

    public ICommand DeletePartCommand
    {
      get { return _deletePartCommand ?? (_deletePartCommand = new RelayCommand(DeletePart, CanDeletePart)); }
    }

    public ICommand CancelCommand
    {
      get { return _cancelCommand ?? (_cancelCommand = new RelayCommand(Cancel)); }
    }

    public ICommand AddPartTypeCommand
    {
      get { return _addPartTypeCommand ?? (_addPartTypeCommand = new RelayCommand(AddNewPartType, CanAddNewPartType)); }
    }

    public ICommand DeletePartTypeCommand
    {
      get { return _deletePartTypeCommand ?? (_deletePartTypeCommand = new RelayCommand(DeletePartType, CanDeletePartType)); }
    }

    public ICommand AddCatalogAttributeCommand
    {
      get { return _addPartTypeCatalogAttributeCommand ?? (_addPartTypeCatalogAttributeCommand = new RelayCommand(AddPartTypeCatalogAttribute, CanAddPartTypeCatalogAttribute)); }
    }

    public ICommand ShowNewPartTypeLightboxCommand
    {
      get { return _showNewPartTypeLightboxCommand ?? (_showNewPartTypeLightboxCommand = new RelayCommand(ShowNewPartTypeLightbox)); }
    }

    public ICommand DeleteCatalogAttributeCommand
    {
      // The attribute to remove comes in as the command parameter. There is no can-execute check.
      get { return _deletePartTypeCatalogAttributeCommand ?? (_deletePartTypeCatalogAttributeCommand = new RelayCommand<CatalogAttribute>(DeletePartTypeCatalogAttribute)); }
    }

    /// <summary>
    /// NewCatalogAttributeName property.
    /// </summary>
    public string NewCatalogAttributeName
    {
      get
      {
        return _newPartTypeCatalogAttributeName;
      }
      set
      {
        _newPartTypeCatalogAttributeName = value;
        RaisePropertyChanged("NewCatalogAttributeName");
      }
    }

    /// <summary>
    /// PartTypes property.
    /// </summary>
    public ObservableCollection<CatalogPartTypeViewModel> PartTypes
    {
      get
      {
        return _observablePartTypes;
      }
      set
      {
        _observablePartTypes = value;
        RaisePropertyChanged("PartTypes");
      }
    }

    public string NullTextHint
    {
      // The resource display word is lower-cased, so a value "Widget" gives "Select widget...".
      get { return "Select " + SELVEREN.Aspect.Properties.Resources.MapObjectClassDisplayIdentifier.ToLower() + "..."; }
    }

    public string AddNewPartTypeHeader
    {
      get { return "Add New " + SELVEREN.Aspect.Properties.Resources.MapObjectClassDisplayIdentifier; }
    }


    public Action GridUpdateAction
    {
      get;
      set;
    }


    /// <summary>
    /// Changing the selection rebuilds everything tied to it in order. It creates a new
    /// PartsViewModel for the part type name, new symbol settings (disposing the old ones),
    /// reapplies the current tab flags, then raises the change and runs GridUpdateAction.
    /// </summary>
    public CatalogPartTypeViewModel SelectedPartType
    {
      get
      {
        return _selectedPartType;
      }
      set
      {
        if (value != null && _selectedPartType != null)
        {
          _selectedPartType.PropertyChanged -= PartsViewModelPropertyChanged;
        }
        _selectedPartType = value;

        if (this.PartsViewModel != null)
        {
          // The previous PartsViewModel is unhooked before it is replaced, so its events no longer
          // update the summaries.
          this.PartsViewModel.PropertyChanged -= PartsViewModelPropertyChanged;
        }

        this.PartsViewModel = _selectedPartType != null ? new PartsViewModel(_selectedPartType.Name) : null;
        if (this.PartsViewModel != null)
        {
          this.PartsViewModel.PropertyChanged += PartsViewModelPropertyChanged;
          // Calls the handler at once so PartValue1-3 reflect the first selected part before any
          // change event arrives.
          PartsViewModelPropertyChanged(this.PartsViewModel,new PropertyChangedEventArgs("SelectedPartAttributes"));
        }
        SelectedPartTypeSymbolSettings = _selectedPartType != null
                                            ? new PartTypeSymbolSettingsViewModel(_selectedPartType.CatalogFeatureType, _catalogId)
                                            : null;
        if (value != null)
        {
          PartTypeControlsVisibility = System.Windows.Visibility.Visible;
          // Listening on the part type itself lets BrowserCategory1-3 changes recompute the
          // summaries.
          value.PropertyChanged += PartsViewModelPropertyChanged;
          if (_selectedPartType != null)
          {
            _selectedPartType.CatalogAttributesVisibility = CatalogAttributesSelected ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
            _selectedPartType.PartBrowserAttributesVisibility = PartBrowserAttributesSelected ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
            _selectedPartType.InFieldAttributesVisibility = InFieldAttributesSelected ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
          }
          if (SelectedPartTypeSymbolSettings != null)
            SelectedPartTypeSymbolSettings.SymbologyVisibility = SymbologySelected ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
        }
        else
        {
          // Clearing the selection hides the dependent controls and leaves PartsViewModel and
          // symbol settings null.
          PartTypeControlsVisibility = System.Windows.Visibility.Hidden;
        }
        RaisePropertyChanged("SelectedPartType");
        if(GridUpdateAction!=null)
           GridUpdateAction();

      }
    }

    /// <summary>
    /// Fills the selected part type's three summary values from the selected part's attributes. An
    /// empty category gives an empty value. Otherwise the attribute with the same name gives ": "
    /// plus its value, so category "Size" with value 10 shows ": 10". If no attribute matches, the
    /// old value is kept.
    /// </summary>
    void PartsViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        try
        {
            switch (e.PropertyName)
            {
                case "BrowserCategory3":
                case "BrowserCategory2":
                case "BrowserCategory1":
                // Events from the part type itself are not from a PartsViewModel, so the cached
                // attribute list from the last PartsViewModel event is used.
                case "SelectedPartAttributes": if(sender is PartsViewModel)
                                                _selectedPartAttributes = (sender as PartsViewModel).SelectedPartAttributes.Attributes;
                    if (_selectedPartAttributes != null)
                    {
                        PartCatalogAttributeViewModel attr1;
                        PartCatalogAttributeViewModel attr2;
                        PartCatalogAttributeViewModel attr3;
                        if (string.IsNullOrEmpty(SelectedPartType.BrowserCategory1))
                            SelectedPartType.PartValue1 = string.Empty;
                        else
                        {
                            attr1 = _selectedPartAttributes.FirstOrDefault(x => x.Name == SelectedPartType.BrowserCategory1);
                            if (attr1 != null)
                                SelectedPartType.PartValue1 = ": " + attr1.Value;
                        }
                        if (string.IsNullOrEmpty(SelectedPartType.BrowserCategory2))
                            SelectedPartType.PartValue2 = string.Empty;
                        else
                        {
                            attr2 = _selectedPartAttributes.FirstOrDefault(x => x.Name == SelectedPartType.BrowserCategory2);
                            if (attr2 != null)
                                SelectedPartType.PartValue2 = ": " + attr2.Value;
                        }

                        if (string.IsNullOrEmpty(SelectedPartType.BrowserCategory3))
                            SelectedPartType.PartValue3 = string.Empty;
                        else
                        {
                            attr3 = _selectedPartAttributes.FirstOrDefault(x => x.Name == SelectedPartType.BrowserCategory3);
                            if (attr3 != null)
                                SelectedPartType.PartValue3 = ": " + attr3.Value;
                        }
                    }
                    break;
            }
        }
        catch (Exception)
        {
            // Any failure during the lookup clears only the third summary value.
            SelectedPartType.PartValue3 = string.Empty;
        }
    }

    /// <summary>
    /// This view model owns the settings: replacing them disposes the previous instance first.
    /// </summary>
    public PartTypeSymbolSettingsViewModel SelectedPartTypeSymbolSettings
    {
      get
      {
        return _selectedPartTypeSymbolSettings;
      }
      set
      {
        if (_selectedPartTypeSymbolSettings != null)
        {
          _selectedPartTypeSymbolSettings.Dispose();
          _selectedPartTypeSymbolSettings = null;
        }
        _selectedPartTypeSymbolSettings = value;
        RaisePropertyChanged("SelectedPartTypeSymbolSettings");
      }
    }
    /// <summary>
    /// Gets or sets the PartsViewModel property.
    /// </summary>
    public PartsViewModel PartsViewModel
    {
      get { return _partsViewModel; }
      set
      {
        _partsViewModel = value;
        RaisePropertyChanged("PartsViewModel");
      }
    }

    /// <summary>
    /// NewPartTypeName property.
    /// </summary>
    public string NewPartTypeName
    {
      get
      {
        return _newPartTypeName;
      }
      set
      {
        _newPartTypeName = value;
        RaisePropertyChanged("NewPartTypeName");
      }
    }

    /// <summary>
    /// NewPartTypeGeometryType property.
    /// </summary>
    public GeometryType NewPartTypeGeometryType
    {
      get
      {
        return _newPartTypeGeometryType;
      }
      set
      {
        _newPartTypeGeometryType = value;
        RaisePropertyChanged("NewPartTypeGeometryType");
      }
    }

    /// <summary>
    /// CatalogAttributes property.
    /// </summary>
    public ObservableCollection<CatalogAttribute> CatalogAttributes
    {
      get
      {
        return _newPartTypeCatalogAttributes;
      }
      set
      {
        _newPartTypeCatalogAttributes = value;
        RaisePropertyChanged("CatalogAttributes");
      }
    }

    /// <summary>
    /// Implementation of IDataErrorInfo indexer to get error for a specified column name
    /// </summary>
    public string this[string columnName]
    {
      // Returns null when the named input is valid and a message otherwise. Only the two name
      // boxes are checked. Name matching ignores case through ToLower, so "Size" clashes with
      // "size".
      get
      {
        string result = null;
        switch (columnName)
        {
          case "NewPartTypeName":
            if (PartTypeExists(NewPartTypeName))
            {
              result = SELVEREN.Aspect.Properties.Resources.MapObjectClassDisplayIdentifier + " with that name already exists. Try entering a different name.";
            }
            break;

          case "NewCatalogAttributeName":
            // The duplicate check runs first, so a name that is both taken and reserved reports
            // the duplicate message.
            if (AttributeExists(NewCatalogAttributeName))
            {
              result = "An attribute with that name already exists. Try entering a different name.";
              break;
            }
            if (ReservedAttributes.IsReservedDataTag(NewCatalogAttributeName))
            {
              result = "This attribute name is reserved and cannot be used.  Try entering a different name.";
            }

            break;
        }

        return result;
      }
    }

    /// <summary>
    /// Implementation of IDataErrorInfo
    /// </summary>
    public string Error
    {
      get { return string.Empty; }
    }

    #endregion

    #region events

    public event EventHandler PartAdded;

    public event EventHandler PartDeleted;

    #endregion

    #region event handlers

    /// <summary>
    /// Adds a column named after the attribute to the current parts grid, then refreshes it.
    /// Nothing happens while no PartsViewModel exists.
    /// </summary>
    private void OnCatalogAttributeAdded(object sender, PartTypeCatalogAttributeEventArgs e)
    {
      if (this.PartsViewModel != null)
      {
        this.PartsViewModel.AddAttribute(e.CatalogAttribute.CatalogAttributeKey.CategoryName);
        if (GridUpdateAction != null)
          GridUpdateAction();
      }
    }

    /// <summary>
    /// Mirror of the add handler: drops the grid column for the removed attribute and refreshes the
    /// grid.
    /// </summary>
    private void OnCatalogAttributeRemoved(object sender, PartTypeCatalogAttributeEventArgs e)
    {
      if (this.PartsViewModel != null)
      {
        this.PartsViewModel.RemoveAttribute(e.CatalogAttribute.CatalogAttributeKey.CategoryName);
        if (GridUpdateAction!=null)
          GridUpdateAction();
      }
    }

    #endregion

    #region commands

    private bool CanAddPart()
    {
      return SelectedPartType != null
             && this.PartsViewModel != null;
    }

    private void AddPart()
    {
      // The part is created with an empty key. The grid row is added with part.Key as read after
      // storage Add.
      var part = new CatalogFeature(SelectedPartType.CatalogFeatureType, Key.Empty);
      _catalogStorage.Add(part);
      this.PartsViewModel.AddPart(part.Key);
      if (PartAdded != null)
        PartAdded(this, EventArgs.Empty);
    }

    private bool CanDeletePart()
    {
      return SelectedPartType != null
             && this.PartsViewModel != null
             && this.PartsViewModel.CurrentPartsViewRow != null
             && this.PartsViewModel.SelectedPart != null;
    }

    /// <summary>
    /// Asks for confirmation, deletes the selected part from storage, removes its grid row, raises
    /// PartDeleted and refreshes the part browser.
    /// </summary>
    private void DeletePart()
    {
      MessageBoxResult msgResult = MessageBox.Show("Part deletion is permanent. Are you sure you want to delete the part?", "Confirm part deletion.", MessageBoxButton.YesNo, MessageBoxImage.Question);

      // The box offers only Yes and No, so anything other than No deletes.
      if (msgResult == MessageBoxResult.No)
      {
        return;
      }

      _catalogStorage.Delete(new CatalogFeature(SelectedPartType.CatalogFeatureType, this.PartsViewModel.SelectedPart));
      this.PartsViewModel.RemoveSelectedPart();
      if (PartDeleted != null)
        PartDeleted(this, EventArgs.Empty);
      SelectedPartType.UpdatePartBrowserViewModel();
    }

    #endregion

    #region private methods

    /// <summary>
    /// Orders by string.CompareTo, a culture-sensitive comparison of names.
    /// </summary>
    private void SortPartTypes()
    {
      _partTypes.Sort((a, b) => a.Name.CompareTo(b.Name));
    }

    private void UpdateObservablePartTypes()
    {
      // Builds a new collection each time, so views see a PartTypes property change rather than
      // item-level changes.
      PartTypes = new ObservableCollection<CatalogPartTypeViewModel>(_partTypes);
    }

    private bool PartTypeExists(string partTypeName)
    {
      // Names are compared case-insensitively, matching the duplicate rule in the validation
      // indexer.
      return _observablePartTypes.Any(partType => partType.Name.ToLower() == partTypeName.ToLower());
    }

    private void Cancel()
    {
      SetDefaultNewPartTypeValues();
      NewPartTypeLightboxVisible = false;
    }

    private void ShowNewPartTypeLightbox()
    {
      NewPartTypeLightboxVisible = true;
    }

    private void AddPartTypeCatalogAttribute()
    {
      // The key gets "temp" as its part type name. AddNewPartType overwrites it with the real name
      // before saving. Every draft attribute is typed as Text.
      CatalogAttributes.Add(new CatalogAttribute(new CatalogAttributeKey(NewCatalogAttributeName.TrimToSafeLength(), "temp"), AttributeDataType.Text));
      NewCatalogAttributeName = IsButtonClick ? EmptyAttributeName : string.Empty;
      IsButtonClick = false;
    }

    /// <summary>
    /// The name must be non-empty after trimming, pass the indexer's duplicate and reserved checks,
    /// and not be the placeholder.
    /// </summary>
    private bool CanAddPartTypeCatalogAttribute()
    {
      return !string.IsNullOrEmpty(NewCatalogAttributeName.TrimToSafeLength())
             && this["NewCatalogAttributeName"] == null
             && (NewCatalogAttributeName != EmptyAttributeName);
    }

    private void DeletePartTypeCatalogAttribute(CatalogAttribute attribute)
    {
      CatalogAttributes.Remove(attribute);
    }

    private bool AttributeExists(string attributeName)
    {
      // Checks only the draft list, not the attributes of existing part types.
      return CatalogAttributes.Any(category => (category.CatalogAttributeKey.CategoryName.ToLower() == attributeName.ToLower()));
    }

    private bool CanAddNewPartType()
    {
      // A new part type needs a unique, non-empty name and at least one attribute. The placeholder
      // name counts as empty here.
      return this["NewPartTypeName"] == null
             && CatalogAttributes.Count > 0
             && !string.IsNullOrEmpty(NewPartTypeName.TrimToSafeLength())
             && (NewPartTypeName != EmptyPartTypeName);
    }

    /// <summary>
    /// Saves the draft as a new part type with its attributes, then selects it and closes the
    /// lightbox.
    /// </summary>
    private void AddNewPartType()
    {
      // A name still typed in the attribute box, and never added, is committed first so it is not
      // lost.
      if (!string.IsNullOrWhiteSpace(NewCatalogAttributeName))
      {
        if (CanAddPartTypeCatalogAttribute())
        {
          if (!AttributeExists(NewCatalogAttributeName))
          {
            AddPartTypeCatalogAttribute();
          }
        }
      }

      // The new part type belongs to the catalog whose id the storage reports.
      var partType = new CatalogFeatureType(NewPartTypeName.TrimToSafeLength(), NewPartTypeGeometryType, _catalogStorage.GetCatalogInfo().Id);
      _catalogStorage.Add(partType);

      // Each attribute is stamped with the part type name and stored. The first three fill
      // BrowserCategory1, 2 and 3 in order, each saved by Modify. With attributes A, B, C, D the
      // categories are A, B, C, and D is stored without a category.
      foreach (var attribute in CatalogAttributes)
      {
        attribute.CatalogAttributeKey.PartTypeName = partType.Name;
        _catalogStorage.Add(attribute);
        if (string.IsNullOrEmpty(partType.BrowserCategory1))
        {
          partType.BrowserCategory1 = attribute.CatalogAttributeKey.CategoryName;
          _catalogStorage.Modify(partType);
        }
        else if (string.IsNullOrEmpty(partType.BrowserCategory2))
        {
          partType.BrowserCategory2 = attribute.CatalogAttributeKey.CategoryName;
          _catalogStorage.Modify(partType);
        }
        else if (!string.IsNullOrEmpty(partType.BrowserCategory3))
        {
          // All three browser categories are already set, so the remaining attributes are stored
          // only.
          continue;
        }
        else
        {
          partType.BrowserCategory3 = attribute.CatalogAttributeKey.CategoryName;
          _catalogStorage.Modify(partType);
        }
      }

      var viewModel = new CatalogPartTypeViewModel(partType);
      viewModel.CatalogAttributeAdded += OnCatalogAttributeAdded;
      viewModel.CatalogAttributeRemoved += OnCatalogAttributeRemoved;
      _partTypes.Add(viewModel);
      SortPartTypes();
      UpdateObservablePartTypes();
      // Must follow the loop above, because it clears the very attribute list the loop reads.
      SetDefaultNewPartTypeValues();
      // Selecting the new part type builds its PartsViewModel and symbol settings.
      SelectedPartType = viewModel;
      this.NewPartTypeLightboxVisible = false;
    }

    /// <summary>
    /// Deletes the selected part type. It asks first only when parts of that type exist, whose
    /// count goes into the message, for example "has 3 ...". Afterwards the first remaining part
    /// type is selected, if any.
    /// </summary>
    private void DeletePartType()
    {
      var partCount = _catalogStorage.GetListOfParts(SelectedPartType.Name).Count;
      bool result = true;
      if (partCount > 0)
      {
        var msg = string.Format("The {0} {1} has {2} {3} that will also be deleted. Are you sure you want to delete the {1}.",
          SelectedPartType.Name, SELVEREN.Aspect.Properties.Resources.MapObjectClassDisplayIdentifier, partCount, SELVEREN.Aspect.Properties.Resources.MapObjectIdentifierPlural);
        var msgResult = MessageBox.Show(msg, SELVEREN.Aspect.Properties.Resources.MapObjectClassDisplayIdentifier + " not empty.", MessageBoxButton.YesNo, MessageBoxImage.Question);
        result = msgResult == MessageBoxResult.Yes;
      }
      if (!result)
      {
        return;
      }
      // The type is deleted from storage before the view models change. If the user declines,
      // nothing is touched.
      _catalogStorage.Delete(SelectedPartType.CatalogFeatureType);
      var partTypeToRemove = SelectedPartType;
      // Clearing the selection first disposes its symbol settings and hides the controls, before
      // the item leaves the list.
      SelectedPartType = null;
      _partTypes.Remove(partTypeToRemove);
      UpdateObservablePartTypes();

      if (PartTypes.Count > 0)
      {
        SelectedPartType = PartTypes[0];
      }
    }

    private bool CanDeletePartType()
    {
      return SelectedPartType != null;
    }

    /// <summary>
    /// Resets the draft to the placeholder name, Point geometry and an empty attribute list.
    /// </summary>
    private void SetDefaultNewPartTypeValues()
    {
      NewPartTypeName = EmptyPartTypeName;
      NewPartTypeGeometryType = GeometryType.Point;
      // The collection is created only on the first call and cleared afterwards, keeping the
      // instance the view binds to.
      if (CatalogAttributes == null)
      {
        CatalogAttributes = new ObservableCollection<CatalogAttribute>();
      }
      else
      {
        CatalogAttributes.Clear();
      }

      NewCatalogAttributeName = EmptyAttributeName;
    }

    #endregion
  }
}
