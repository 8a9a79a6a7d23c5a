namespace SELVEREN.Aspect.Desktop.ViewModels {
    #region References

    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.ComponentModel;
    using System.Linq;
    using System.Windows;
    using System.Windows.Input;

    using DevExpress.Xpf.Editors;

    using ESRI.ArcGIS.Mobile;
    using ESRI.ArcGIS.Mobile.Geometries;

    using GalaSoft.MvvmLight;
    using GalaSoft.MvvmLight.Command;

    using SELVEREN.Aspect.Features;
    using SELVEREN.Aspect.Features.Attributes;
    using SELVEREN.Aspect.Features.Catalog;

    using Ninject;

    #endregion

    /// <summary>
    /// A 'composite' view model for a <see cref="CatalogFeatureType">Catalog Part Type</see>. This view model groups multiple smaller view models together
    /// to create a more complex logical unit to be represented via a single UserControl.
    /// </summary>
    public class CatalogPartTypeViewModel : ViewModelBase, IDataErrorInfo {
        /// <summary>
        /// Raised when catalog attribute is added to this <see cref="CatalogFeatureType">Catalog Part Type</see>.
        /// </summary>
        public event EventHandler<PartTypeCatalogAttributeEventArgs> CatalogAttributeAdded;

        /// <summary>
        /// Raised when catalog attribute is removed from this <see cref="CatalogFeatureType">Catalog Part Type</see>.
        /// </summary>
        public event EventHandler<PartTypeCatalogAttributeEventArgs> CatalogAttributeRemoved;

        #region Fields and Properties

        private ICatalogStorage _catalogStorage;

        private ICommand _addCatalogAttributeCommand;
        private ICommand _addInFieldAttributeCommand;
        private ICommand _addSelectableAttributeCommand;

        private ObservableCollection<CatalogAttribute> _catalogAttributes;

        private ICommand _deleteCatalogAttributeCommand;
        private ICommand _deleteInFieldAttributeCommand;

        private ObservableCollection<InFieldAttribute> _inFieldAttributes;
        private ObservableCollection<SelectableInFieldAttribute> _selectableAttributes;

        private ObservableCollection<string> _currentSelectableAttributeValues;
        private SelectableInFieldAttribute _currentSelectableAttribute;

        private string _newCatalogAttributeName;
        private AttributeDataType _newInFieldAttributeAttributeDataType;
        private string _newInFieldAttributeName;
        private string _newSelectableAttributeName;
        private bool _partBrowserAttributesSelectorVisible;
        private SelectBrowserAttributesViewModel _selectBrowserAttributesViewModel;
        private Visibility _partBrowserAttributesVisibility;
        private Visibility _catalogAttributesVisibility;
        private Visibility _inFieldAttributesVisibility;
        private string _partValue1;
        private string _partValue2;
        private string _partValue3;

        private string _newSelectableAttributeValue;
        private ICommand _deleteSelectableAttributeCommand;
        private ICommand _editSelectableAttributeCommand;
        private ICommand _closeSelectableAttributeLightBoxCommand;
        private bool _selectableAttributesLightBoxVisible;
        private ICommand _addSelectableAttributeValueCommand;
        private ICommand _deleteSelectableAttributeValueCommand;
        private ICommand _mouseOverAttributeValueCommand;
        private IList<AttributeDataType> _dataTypes;
        private ICommand _moveSelectableValueUpCommand;

        /// <summary>
        /// Creates a view model that encapsulates the process of maintaining In-field attributes, catalog attributes, 
        /// default display attributes, and part browser attributes all in one place for a given Catalog Part Type.
        /// </summary>
        /// <param name="catalogFeatureType"> The <see cref="CatalogFeatureType"/> encapsulated by this view model.</param>
        public CatalogPartTypeViewModel(CatalogFeatureType catalogFeatureType) {
            this.CatalogFeatureType = catalogFeatureType;

            // The storage is read once here to load the lists, but later writes fetch
            // CurrentCatalog.Storage again so they always go to the catalog that is current at
            // that moment.
            _catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;

            CatalogAttributes = new ObservableCollection<CatalogAttribute>(_catalogStorage.GetCategories(catalogFeatureType.Name));

            InFieldAttributes = new ObservableCollection<InFieldAttribute>(_catalogStorage.GetAdditionalInfoFields(catalogFeatureType.Name));
            // Storage returns selectable attributes mixed in with plain in-field attributes. They
            // are copied out with ToList first, because removing them from InFieldAttributes while
            // enumerating that same collection would throw.
            var selectableAttribute = InFieldAttributes.Where(attribute => attribute.FieldType == AttributeType.Selectable).ToList();
            IList<SelectableInFieldAttribute> selectableAttributes = new List<SelectableInFieldAttribute>();

            // Each selectable attribute is moved from InFieldAttributes to SelectableAttributes,
            // so an attribute appears in only one of the two lists. The cast relies on FieldType
            // Selectable only ever being set on SelectableInFieldAttribute instances.
            foreach (var attribute in selectableAttribute) {
                InFieldAttributes.Remove(attribute);

                var selectableInFieldAttribute = (SelectableInFieldAttribute)attribute;
                // The allowed values are loaded here so that editing or hovering can later read
                // SelectableValues without going back to storage.
                selectableInFieldAttribute.GetSelectableValues(this._catalogStorage);

                selectableAttributes.Add(selectableInFieldAttribute);
            }

            SelectableAttributes = new ObservableCollection<SelectableInFieldAttribute>(selectableAttributes);

            // These prompt strings double as "nothing entered yet" markers. The CanAdd checks
            // compare against the exact same literals, so changing the text here means changing it
            // there too.
            NewCatalogAttributeName = NewInFieldAttributeName = NewSelectableAttributeName = "Type a new name...";
            NewSelectableAttributeValue = "Type a new selectable value...";

            // This must run after CatalogAttributes is assigned, because it passes the backing
            // field, which is still null before that point.
            _selectBrowserAttributesViewModel = new SelectBrowserAttributesViewModel(_catalogAttributes, CatalogFeatureType);
            // When the browse categories are changed in the selector, the part type is saved and
            // the BrowserCategory properties are refreshed.
            _selectBrowserAttributesViewModel.Update += SelectBrowserAttributesViewModelPropertyChanged;
        }

        /// <summary>
        /// Gets or sets a value indicating whether or not the SelectableAttributesLightboxVisible.
        /// </summary>
        public bool SelectableAttributesLightboxVisible {
            get {
                return _selectableAttributesLightBoxVisible;
            }
            set {
                _selectableAttributesLightBoxVisible = value;
                this.RaisePropertyChanged("SelectableAttributesLightboxVisible");
            }
        }

        /// <summary>
        /// Gets or sets the NewSelectableAttributeValue.
        /// </summary>
        public string NewSelectableAttributeValue {
            get {
                return _newSelectableAttributeValue;
            }
            set {
                _newSelectableAttributeValue = value;
                this.RaisePropertyChanged("NewSelectableAttributeValue");
            }
        }

        /// <summary>
        /// Gets or sets the PartValue1.
        /// </summary>
        public string PartValue1 {
            get {
                return _partValue1;
            }
            set {
                _partValue1 = value;
                this.RaisePropertyChanged("PartValue1");
            }
        }

        /// <summary>
        /// Gets or sets the PartValue2.
        /// </summary>
        public string PartValue2 {
            get {
                return _partValue2;
            }
            set {
                _partValue2 = value;
                this.RaisePropertyChanged("PartValue2");
            }
        }

        /// <summary>
        /// Gets or sets the PartValue3.
        /// </summary>
        public string PartValue3 {
            get {
                return _partValue3;
            }
            set {
                _partValue3 = value;
                this.RaisePropertyChanged("PartValue3");
            }
        }

        /// <summary>
        /// Gets or sets the PartBrowserAttributesVisibility.
        /// </summary>
        public Visibility PartBrowserAttributesVisibility {
            get {
                return _partBrowserAttributesVisibility;
            }
            set {
                _partBrowserAttributesVisibility = value;
                this.RaisePropertyChanged("PartBrowserAttributesVisibility");
            }
        }

        /// <summary>
        /// Gets or sets the CatalogAttributesVisibility.
        /// </summary>
        public Visibility CatalogAttributesVisibility {
            get {
                return _catalogAttributesVisibility;
            }
            set {
                _catalogAttributesVisibility = value;
                this.RaisePropertyChanged("CatalogAttributesVisibility");
            }
        }

        /// <summary>
        /// Gets or sets the InFieldAttributesVisibility.
        /// </summary>
        public Visibility InFieldAttributesVisibility {
            get {
                return _inFieldAttributesVisibility;
            }
            set {
                _inFieldAttributesVisibility = value;
                this.RaisePropertyChanged("InFieldAttributesVisibility");
            }
        }

        /// <summary>
        /// Gets the <see cref="CatalogFeatureType"/> that this view model represents.
        /// </summary>
        public CatalogFeatureType CatalogFeatureType {
            get;
            private set;
        }

        /// <summary>
        /// Gets or sets the catalog attributes for this catalog part type.
        /// </summary>
        public ObservableCollection<CatalogAttribute> CatalogAttributes {
            get {
                return _catalogAttributes;
            }
            set {
                _catalogAttributes = value;
                this.RaisePropertyChanged("CatalogAttributes");
            }
        }

        /// <summary>
        /// Gets or sets the in-field attributes for this catalog part type.
        /// </summary>
        public ObservableCollection<InFieldAttribute> InFieldAttributes {
            get {
                return _inFieldAttributes;
            }
            set {
                _inFieldAttributes = value;
                this.RaisePropertyChanged("InFieldAttributes");
            }
        }

        /// <summary>
        /// Gets or sets the Selectable attributes for this part type.
        /// </summary>
        public ObservableCollection<SelectableInFieldAttribute> SelectableAttributes {
            get {
                return _selectableAttributes;
            }
            set {
                _selectableAttributes = value;
                this.RaisePropertyChanged("SelectableAttributes");
            }
        }

        /// <summary>
        /// Gets or sets the values of the current selectable attribute.
        /// </summary>
        public ObservableCollection<string> SelectableAttributeValues {
            get {
                return _currentSelectableAttributeValues;
            }
            set {
                _currentSelectableAttributeValues = value;
                this.RaisePropertyChanged("SelectableAttributeValues");
            }
        }

        /// <summary>
        /// Gets the <see cref="CatalogStorage"/> that contains the attributes for this part type.
        /// </summary>
        public ICatalogStorage CatalogStorage {
            get {
                // This is resolved on every read rather than cached, so it always follows a switch
                // of the current catalog.
                return App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
            }
        }

        /// <summary>
        /// Gets the part browser category 1.
        /// </summary>
        public string BrowserCategory1 {
            get {
                return CatalogFeatureType.BrowserCategory1;
            }
        }

        /// <summary>
        /// Gets the part browser category 2.
        /// </summary>
        public string BrowserCategory2 {
            get {
                return CatalogFeatureType.BrowserCategory2;
            }
        }

        /// <summary>
        /// Gets the part browser category 3.
        /// </summary>
        public string BrowserCategory3 {
            get {
                return CatalogFeatureType.BrowserCategory3;
            }
        }

        /// <summary>
        /// Gets the name of this catalog part type.
        /// </summary>
        public string Name {
            get {
                return CatalogFeatureType.Name;
            }
        }

        /// <summary>
        /// Gets the geometry type of this catalog part type.
        /// </summary>
        public GeometryType GeometryType {
            get {
                return CatalogFeatureType.GeometryType;
            }
        }

        /// <summary>
        /// Gets or sets the new catalog attribute name. This attribute name is not yet valid as a part of the catalog.
        /// </summary>
        public string NewCatalogAttributeName {
            get {
                return _newCatalogAttributeName;
            }
            set {
                _newCatalogAttributeName = value;
                this.RaisePropertyChanged("NewCatalogAttributeName");
            }
        }

        /// <summary>
        /// Gets or sets the new in-field attribute name. This attribute name is not yet valid as a part of the catalog.
        /// </summary>
        public string NewInFieldAttributeName {
            get {
                return _newInFieldAttributeName;
            }
            set {
                _newInFieldAttributeName = value;
                this.RaisePropertyChanged("NewInFieldAttributeName");
            }
        }

        /// <summary>
        /// Gets or sets the new Selectable attribute name. This attribute name is not yet valid as a part of the catalog.
        /// </summary>
        public string NewSelectableAttributeName {
            get {
                return _newSelectableAttributeName;
            }
            set {
                _newSelectableAttributeName = value;
                this.RaisePropertyChanged("NewSelectableAttributeName");
            }
        }

        /// <summary>
        /// Gets or sets the data type of the new in-field attribute.
        /// </summary>
        public AttributeDataType NewInFieldAttributeDataType {
            get {
                return _newInFieldAttributeAttributeDataType;
            }
            set {
                _newInFieldAttributeAttributeDataType = value;
                this.RaisePropertyChanged("NewInFieldAttributeDataType");
            }
        }

        /// <summary>
        /// Gets the available data types for an in-field attribute.
        /// </summary>
        public IList<AttributeDataType> DataTagDataTypes {
            get {
                // The list is built lazily once and the same instance is reused, so bindings see a
                // stable list. These four types are the only choices offered for a new in-field
                // attribute.
                return _dataTypes ?? (_dataTypes = new List<AttributeDataType> {
                    AttributeDataType.String,
                    AttributeDataType.Int,
                    AttributeDataType.Double,
                    AttributeDataType.Date
                });
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the catalog attributes for part browsing are being selected.
        /// </summary>
        public bool PartBrowserAttributesSelectorVisible {
            get {
                return _partBrowserAttributesSelectorVisible;
            }
            set {
                _partBrowserAttributesSelectorVisible = value;
                this.RaisePropertyChanged("PartBrowserAttributesSelectorVisible");
            }
        }

        /// <summary>
        /// Gets the <see cref="SelectBrowserAttributesViewModel"/> to select the attributes used for part browsing.
        /// </summary>
        public SelectBrowserAttributesViewModel SelectBrowserAttributesViewModel {
            get {
                return _selectBrowserAttributesViewModel;
            }
            set {
                _selectBrowserAttributesViewModel = value;
                this.RaisePropertyChanged("SelectBrowserAttributesViewModel");
            }
        }

        /// <summary>
        /// Gets a command that will add the in-field attribute to the catalog.
        /// </summary>
        public ICommand AddInFieldAttributeCommand {
            get {
                return _addInFieldAttributeCommand ?? (_addInFieldAttributeCommand = new RelayCommand(AddInFieldAttribute, CanAddInFieldAttribute));
            }
        }

        /// <summary>
        /// Gets a command that will add the selectable attribute to the catalog.
        /// </summary>
        public ICommand AddSelectableAttributeCommand {
            get {
                return _addSelectableAttributeCommand ?? (_addSelectableAttributeCommand = new RelayCommand(AddSelectableAttribute, CanAddSelectableAttribute));
            }
        }

        /// <summary>
        /// Get the command that's called when the user hovers the cursor over a selectable attribute value.
        /// </summary>
        public ICommand MouseOverAttributeValueCommand {
            get {
                return _mouseOverAttributeValueCommand ?? (_mouseOverAttributeValueCommand = new RelayCommand<TextEdit>(OnMouseOverAttributeValue));
            }
        }

        /// <summary>
        /// Gets a command that will add a selectable attribute value to the selectable attribute.
        /// </summary>
        public ICommand AddSelectableAttributeValueCommand {
            get {
                return _addSelectableAttributeValueCommand ?? (_addSelectableAttributeValueCommand = new RelayCommand<string>(AddSelectableAttributeValue, CanAddSelectableAttributeValue));
            }
        }

        /// <summary>
        /// Gets a command that will delete a selectable attribute value from the selectable attribute.
        /// </summary>
        public ICommand DeleteSelectableAttributeValueCommand {
            get {
                return _deleteSelectableAttributeValueCommand ?? (_deleteSelectableAttributeValueCommand = new RelayCommand<string>(DeleteSelectableAttributeValue, CanDeleteSelectableAttributeValue));
            }
        }

        /// <summary>
        /// Gets a command that will delete the selected in-field attribute from the catalog.
        /// </summary>
        public ICommand DeleteInFieldAttributeCommand {
            get {
                return _deleteInFieldAttributeCommand ?? (_deleteInFieldAttributeCommand = new RelayCommand<InFieldAttribute>(DeleteInFieldAttribute));
            }
        }

        /// <summary>
        /// Gets a command that will add the catalog attribute to the catalog.
        /// </summary>
        public ICommand AddCatalogAttributeCommand {
            get {
                return _addCatalogAttributeCommand ?? (_addCatalogAttributeCommand = new RelayCommand(AddCatalogAttribute, CanAddCatalogAttribute));
            }
        }

        /// <summary>
        /// Gets a command that will delete the selected catalog attribute from the catalog.
        /// </summary>
        public ICommand DeleteCatalogAttributeCommand {
            get {
                return _deleteCatalogAttributeCommand ?? (_deleteCatalogAttributeCommand = new RelayCommand<CatalogAttribute>(DeleteCatalogAttribute, CanDeleteCatalogAttribute));
            }
        }
        
        /// <summary>
        /// Gets a command that will delete the selected Selectable attribute from the catalog.
        /// </summary>
        public ICommand DeleteSelectableAttributeCommand {
            get {
                return _deleteSelectableAttributeCommand ?? (_deleteSelectableAttributeCommand = new RelayCommand<InFieldAttribute>(DeleteSelectableAttribute, CanDeleteSelectableAttribute));
            }
        }

        /// <summary>
        /// Gets a command that will open the selected Selectable attribute for editing.
        /// </summary>
        public ICommand EditSelectableAttributeCommand {
            get {
                return _editSelectableAttributeCommand ?? (_editSelectableAttributeCommand = new RelayCommand<InFieldAttribute>(EditSelectableAttribute, CanEditSelectableAttribute));
            }
        }

        /// <summary>
        /// Gets a command that will close the add form light box.
        /// </summary>
        public ICommand CloseSelectableAttributesLightboxCommand {
            get {
                return _closeSelectableAttributeLightBoxCommand ?? (_closeSelectableAttributeLightBoxCommand = new RelayCommand<InFieldAttribute>(CloseSelectableAttributesLightBox));
            }
        }

        /// <summary>
        /// Gets a custom Catalog Part Type error.
        /// </summary>
        /// <param name="columnName">The name of the attribute causing the error.</param>
        public string this[string columnName] {
            // IDataErrorInfo row validation. Null means valid; the first failing rule's message is
            // returned. The CanAdd methods call this indexer and treat null as passing, so every
            // rule here also gates its add command.
            get {
                string result = null;
                switch (columnName) {
                    // All names share one namespace: a new in-field name must not match an
                    // existing in-field or selectable name, a reserved tag, or a catalog attribute
                    // name. Comparisons ignore case, so "Depth" clashes with "depth".
                    case "NewInFieldAttributeName":
                        if (InFieldAttributeExists(NewInFieldAttributeName)) {
                            return "An In-Field Attribute with that name already exists. Try entering a different name.";
                        }
                        if (ReservedAttributes.IsReservedDataTag(NewInFieldAttributeName)) {
                            return "The specified name is reserved and cannot be used.";
                        }
                        if (CatalogAttributeExists(NewInFieldAttributeName)) {
                            return "A Catalog Attribute with that name already exists. Try entering a different name.";
                        }
                        break;
                    // The same three rules apply in a different order, so when a name breaks more
                    // than one rule, the catalog duplicate message is shown first.
                    case "NewCatalogAttributeName":
                        if (CatalogAttributeExists(NewCatalogAttributeName)) {
                            return "A Catalog Attribute with that name already exists. Try entering a different name.";
                        }
                        if (ReservedAttributes.IsReservedDataTag(NewCatalogAttributeName)) {
                            return "The specified name is reserved and cannot be used.";
                        }
                        if (InFieldAttributeExists(NewCatalogAttributeName)) {
                            return "An In-Field Attribute with that name already exists. Try entering a different name.";
                        }
                        break;
                    // Selectable attributes are in-field attributes, so InFieldAttributeExists
                    // covers both the plain and the selectable lists.
                    case "NewSelectableAttributeName":
                        if (InFieldAttributeExists(NewSelectableAttributeName)) {
                            return "An In-Field Attribute with that name already exists. Try entering a different name.";
                        }
                        if (ReservedAttributes.IsReservedDataTag(NewSelectableAttributeName)) {
                            return "The specified name is reserved and cannot be used.";
                        }
                        if (CatalogAttributeExists(NewSelectableAttributeName)) {
                            return "A Catalog Attribute with that name already exists. Try entering a different name.";
                        }
                        break;
                    case "NewSelectableAttributeValue":
                        // Duplicate values are rejected ignoring case, so "Steel" is refused when
                        // "steel" is already in the list.
                        if (SelectableAttributeValues.CaseInsensativeContains(NewSelectableAttributeValue)) {
                            return "A selectable value with this name already exists.  Try entering a different name.";
                        }
                        break;
                }

                return result;
            }
        }

        /// <summary>
        /// Gets the parent error message for the catalog part type view model.
        /// Per implementation plan : IDataErrorInfo "Error" use string.empty
        /// </summary>
        public string Error {
            get {
                return string.Empty;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the new attribute name resets to the prompt text after an add.
        /// </summary>
        public bool IsButtonClick { get; set; }
        #endregion

        #region Methods
            #region Methods-Reset View Model State
        private void SetNewInFieldAttributeDefaults() {
            // After a button-driven add, the box goes back to the prompt text. Otherwise it is
            // cleared so typing can continue. The flag is one-shot and is always reset to false
            // here.
            NewInFieldAttributeName = IsButtonClick ? "Type a new name..." : string.Empty;
            NewInFieldAttributeDataType = AttributeDataType.String;
            this.IsButtonClick = false;
        }

        /// <summary>
        /// The CloseSelectableAttributesLightBox.
        /// </summary>
        /// <param name="obj">The obj.</param>
        public void CloseSelectableAttributesLightBox(object obj) {
            //// Close lightbox by setting the lightbox visibility to false
            SelectableAttributesLightboxVisible = false;

            //// Reset new attribute value to the default
            //// ReSharper disable once StringLiteralTypo
            NewSelectableAttributeName = "Type a new name...";   
        }

        private void SetNewCatalogAttributeDefaults() {
            // This follows the same one-shot IsButtonClick rule as SetNewInFieldAttributeDefaults.
            NewCatalogAttributeName = IsButtonClick ? "Type a new name..." : string.Empty;
            this.IsButtonClick = false;
        }
        
        #endregion
        
        #region Methods-In-Field
        private bool CanAddInFieldAttribute() {
            // The name must pass validation, must not be the prompt text, and must not be blank or
            // only whitespace.
            bool result = this["NewInFieldAttributeName"] == null &&
                          NewInFieldAttributeName != "Type a new name..." &&
                          !string.IsNullOrEmpty(NewInFieldAttributeName.Trim());

            return result && !ReservedAttributes.IsReservedDataTag(NewInFieldAttributeName);
        }
        
        private void AddInFieldAttribute() {
            // AttributeType.Field marks this as a plain in-field attribute. The constructor uses
            // AttributeType.Selectable to split attributes, so a Field attribute stays in
            // InFieldAttributes.
            var attribute = new InFieldAttribute(NewInFieldAttributeName, CatalogFeatureType.Name, NewInFieldAttributeDataType, AttributeType.Field);
            // The attribute is saved to storage before it is shown in the list, so the list only
            // displays attributes that were added to the catalog.
            CatalogStorage.Add(attribute);
            InFieldAttributes.Add(attribute);

            SetNewInFieldAttributeDefaults();
        }
        #endregion

        #region Methods-Selectable In-field Attribute

        /// <summary>
        /// Can add selectable attribute.
        /// </summary>
        /// <returns> The <see cref="bool"/>. </returns>
        private bool CanAddSelectableAttribute() {
            // This follows the same rules as CanAddInFieldAttribute, applied to the selectable
            // name box.
            bool result = this["NewSelectableAttributeName"] == null &&
                        NewSelectableAttributeName != "Type a new name..." &&
                        !string.IsNullOrEmpty(NewSelectableAttributeName.Trim());

            return result && !ReservedAttributes.IsReservedDataTag(NewSelectableAttributeName);
        }

        /// <summary>
        /// Add a new selectable attribute.
        /// </summary>
        private void AddSelectableAttribute() {
            // The attribute is stored right away, before it has any values. The lightbox then
            // opens so values can be added to it.
            var attribute = new SelectableInFieldAttribute(NewSelectableAttributeName, CatalogFeatureType.Name);
            CatalogStorage.Add(attribute);
            SelectableAttributes.Add(attribute);
            // The new attribute becomes the current one, so the value commands act on it.
            _currentSelectableAttribute = attribute;
            _currentSelectableAttribute.GetSelectableValues(_catalogStorage);
            // The values are copied into a new collection. Later edits change this copy, and Save
            // is called with it, rather than changing SelectableValues directly.
            SelectableAttributeValues = new ObservableCollection<string>(_currentSelectableAttribute.SelectableValues.ToList());
            SelectableAttributesLightboxVisible = true;
        }

        /// <summary>
        /// Determines whether a new selectable attribute value can be added.
        /// </summary>
        /// <param name="obj">The obj<see cref="object"/>.</param>
        /// <returns>The <see cref="bool"/>.</returns>
        private bool CanAddSelectableAttributeValue(object obj) {
            // This is an exact, case-sensitive check that disables the command early. The indexer
            // adds the case-insensitive duplicate check.
            if (SelectableAttributeValues != null && SelectableAttributeValues.Contains(NewSelectableAttributeValue)) {
                return false;
            }

            // The prompt text counts as "no value entered". An empty string is not excluded here.
            bool result = this["NewSelectableAttributeValue"] == null &&
                            NewSelectableAttributeValue != "Type a new selectable value...";

            return result;
        }

        /// <summary>
        /// Add a new selectable value to the selectable attribute.
        /// </summary>
        /// <param name="obj">
        /// The obj.
        /// </param>
        private void AddSelectableAttributeValue(string obj) {
            // The current catalog's storage is fetched again, so Save writes to whichever catalog
            // is active now.
            _catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;

            // add to current list of selectable values
            SelectableAttributeValues.Add(NewSelectableAttributeValue);

            //// Save will either Save or  Delete based on whether there are Values in the list.
            //// Needed to handle the scenario where an Attribute Vlaue list is empty.
            _currentSelectableAttribute.Save(_catalogStorage, SelectableAttributeValues);

            //// Reset new attribute value to the default
            //// ReSharper disable once StringLiteralTypo
            NewSelectableAttributeValue = obj == null ? string.Empty : "Type a new selectable value...";

            /* Note: If this is the last user input CanAddSelectableAttributeValue causes a switch behavior.  
             * Instead of updating variable and allowing the external event to open, it thinks the variable is already updated 
             * and closes the window here. A workaround is to nudge the value closed and then to true.
             */
            // close/nudge light box 
            // ReSharper disable once RedundantAssignment
            SelectableAttributesLightboxVisible = false;
            // Setting the flag back to true raises PropertyChanged a second time. The view
            // therefore sees a change even though the value ended up the same.
            SelectableAttributesLightboxVisible = true;
        }

        /// <summary>
        /// The CanDeleteSelectableAttributeValue.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        /// <returns>
        /// The <see cref="bool"/>.
        /// </returns>
        private bool CanDeleteSelectableAttributeValue(string value) {
            return true;
        }

        /// <summary>
        /// The DeleteSelectableAttributeValue.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        private void DeleteSelectableAttributeValue(string value) {
            // Removing a value that is not in the list does nothing. Save is still called with the
            // list as it is.
            SelectableAttributeValues.Remove(value);        // remove the value from the view

            // Save receives the whole remaining list, so an empty list after the last removal goes
            // through the same path that handles an empty list.
            _currentSelectableAttribute.Save(_catalogStorage, SelectableAttributeValues);
        }

        public ICommand MoveSelectableValueUpCommand {
            get {
                return _moveSelectableValueUpCommand ?? (_moveSelectableValueUpCommand = new RelayCommand<string>(MoveSelectableValueUp, CanMoveSelectableValueUp));
            }
        }

        /// <summary>
        /// Check to see in the Manual Select or Geo Select Attribute Move Up is Available
        /// </summary>
        /// <param name="selectableValue">
        /// The Selectable Value.
        /// </param>
        /// <returns>
        /// A bool value
        /// </returns>
        private bool CanMoveSelectableValueUp(string selectableValue) {
            if (SelectableAttributeValues == null) {
                return false;
            }

            // IndexOf returns -1 for a value that is not in the list and 0 for the first value.
            // Both cases disable Move Up.
            int index = SelectableAttributeValues.IndexOf(selectableValue);
            return index > 0;
        }

        /// <summary>
        /// Move the Manual Select or Geo Select Attribute Move Up
        /// </summary>
        /// <param name="selectableValue">
        /// The Selectable Value.
        /// </param>
        private void MoveSelectableValueUp(string selectableValue) {
            int index = SelectableAttributeValues.IndexOf(selectableValue);
            // Arguments are evaluated left to right, so the old index is passed first and the
            // decremented one second. For example, index 3 becomes Move(3, 2), which swaps the
            // value with the one above it.
            SelectableAttributeValues.Move(index, index = index - 1);
        }
        #endregion

        #region Methods-Delete In-field Attribute
        /// <summary>
        /// Deletes an in field attribute from the catalog after being asked again to confirm the delete.
        /// </summary>
        /// <param name="inFieldAttribute">The In Field Attribute to delete.</param>
        private void DeleteInFieldAttribute(InFieldAttribute inFieldAttribute) {
            const string Message = "In-field attribute deletion is permanent. Are you sure you want to delete the attribute?";
            // Only an explicit No cancels. Any other result goes on to delete.
            MessageBoxResult result = MessageBox.Show(Message, "Confirm In-field attribute deletion.", MessageBoxButton.YesNo,
                                                      MessageBoxImage.Question);
            if (result == MessageBoxResult.No) {
                return;
            }

            this._catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
            // The attribute is deleted from storage first and then removed from the list, so the
            // list never drops an attribute that storage still holds because of this method.
            this._catalogStorage.Delete(inFieldAttribute);
            InFieldAttributes.Remove(inFieldAttribute);
        }
        #endregion

        #region DeleteSelectableAttribute
        /// <summary>
        /// The CanDeleteSelectableAttribute.
        /// </summary>
        /// <param name="obj">
        /// The obj.
        /// </param>
        /// <returns>
        /// The <see cref="bool"/>.
        /// </returns>
        private bool CanDeleteSelectableAttribute(object obj) {
            return true;
        }

        /// <summary>
        /// Deletes a Selectable attribute from the catalog after being asked again to confirm the delete.
        /// </summary>
        /// <param name="inFieldAttribute">The In Field Attribute to delete.</param>
        private void DeleteSelectableAttribute(InFieldAttribute inFieldAttribute) {
            const string Message = "Selectable attribute deletion is permanent. Are you sure you want to delete the selectable attribute?";
            MessageBoxResult result = MessageBox.Show(Message, "Confirm In-field attribute deletion.", MessageBoxButton.YesNo, MessageBoxImage.Question);

            if (result == MessageBoxResult.No) {
                return;
            }

            // Only selectable attributes are removed. Any other InFieldAttribute passed in is
            // ignored after the prompt.
            if (inFieldAttribute is SelectableInFieldAttribute) {
                SelectableAttributes.Remove(inFieldAttribute as SelectableInFieldAttribute);
                this.CatalogStorage.Delete(inFieldAttribute);
            }
        }
        #endregion

        #region EditSelectableAttribute
        /// <summary>
        /// The CanEditSelectableAttribute.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        /// <returns>
        /// The <see cref="bool"/>.
        /// </returns>
        private bool CanEditSelectableAttribute(InFieldAttribute value) {
            return SelectableAttributes != null;
        }

        /// <summary>
        /// The EditSelectableAttribute.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        private void EditSelectableAttribute(InFieldAttribute value) {
            // The match is by exact, case-sensitive FieldName. When nothing matches, the lightbox
            // still opens, showing whichever attribute and values were current before.
            var match = SelectableAttributes.FirstOrDefault(x => x.FieldName == value.FieldName);
            if (match != null) {
                _currentSelectableAttribute = match;
                NewSelectableAttributeName = _currentSelectableAttribute.FieldName;
                SelectableAttributeValues = new ObservableCollection<string>(_currentSelectableAttribute.SelectableValues.ToList());
            }

            SelectableAttributesLightboxVisible = true;
        }
        #endregion

        #region Methods-Catalog Attribute
        private bool CanAddCatalogAttribute() {
            // This gate applies the same rules as the other add commands.
            return this["NewCatalogAttributeName"] == null &&
                   NewCatalogAttributeName != "Type a new name..." &&
                   !string.IsNullOrEmpty(NewCatalogAttributeName.Trim()) &&
                   !ReservedAttributes.IsReservedDataTag(NewCatalogAttributeName);
        }

        private void AddCatalogAttribute() {
            var key = new CatalogAttributeKey(NewCatalogAttributeName, CatalogFeatureType.Name);
            // New catalog attributes are always created with the String data type.
            var attribute = new CatalogAttribute(key, AttributeDataType.String);
            this._catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
            this._catalogStorage.Add(attribute);
            CatalogAttributes.Add(attribute);

            // Listeners are told about the attribute only after it has been stored and added to
            // the list.
            if (this.CatalogAttributeAdded != null) {
                this.CatalogAttributeAdded(this, new PartTypeCatalogAttributeEventArgs(attribute));
            }

            // The selector is rebuilt so it offers the new attribute as a browse category.
            this.UpdatePartBrowserViewModel();
            this.SetNewCatalogAttributeDefaults();
        }

        private bool CanDeleteCatalogAttribute(CatalogAttribute catalogAttribute) {
            // At least one catalog attribute must always remain. With only one left, delete is
            // disabled.
            return CatalogAttributes.Count > 1;
        }

        private void DeleteCatalogAttribute(CatalogAttribute catalogAttribute) {
            // The placeholder takes a plural label from resources, for example "...removed from
            // all parts...".
            string message = string.Format(
                "This attribute will also be removed from all {0}. Are you sure you want to delete the attribute?",
                SELVEREN.Aspect.Properties.Resources.MapObjectIdentifierPluralLower);
            MessageBoxResult result = MessageBox.Show(message, "Confirm catalog attribute deletion.", MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (result == MessageBoxResult.No) {
                return;
            }

            this._catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
            this._catalogStorage.Delete(catalogAttribute);
            CatalogAttributes.Remove(catalogAttribute);
            // This runs after the list removal, so the browse categories are compacted against the
            // attributes that are left.
            this.CheckBrowserCategory(catalogAttribute.CatalogAttributeKey.CategoryName);

            if (this.CatalogAttributeRemoved != null) {
                this.CatalogAttributeRemoved(this, new PartTypeCatalogAttributeEventArgs(catalogAttribute));
            }

            // The selector is rebuilt from the shrunken list so the deleted attribute is no longer
            // offered.
            this.UpdatePartBrowserViewModel();
        }

        internal void UpdatePartBrowserViewModel() {
            // A new selector replaces the old one and is hooked to the same save handler, so later
            // edits in it are still saved.
            this.SelectBrowserAttributesViewModel = new SelectBrowserAttributesViewModel(_catalogAttributes, CatalogFeatureType);
            this.SelectBrowserAttributesViewModel.Update += SelectBrowserAttributesViewModelPropertyChanged;
        }

        /// <summary>
        /// Removes the deleted attribute from the part browser categories and moves the remaining categories up.
        /// </summary>
        /// <param name="attributeName">The name of the attribute being deleted.</param>
        private void CheckBrowserCategory(string attributeName) {
            // The non-empty categories are gathered in order 1, 2, 3, so gaps close when they are
            // written back.
            var attributes = new List<string>();
            if (!string.IsNullOrEmpty(BrowserCategory1)) {
                attributes.Add(BrowserCategory1);
            }

            if (!string.IsNullOrEmpty(BrowserCategory2)) {
                attributes.Add(BrowserCategory2);
            }

            if (!string.IsNullOrEmpty(BrowserCategory3)) {
                attributes.Add(BrowserCategory3);
            }

            // Remove the deleted attribute.
            if (attributes.Contains(attributeName)) {
                // Only the first occurrence is removed, and the match is exact and case-sensitive.
                attributes.Remove(attributeName);
            }

            // All three are cleared first so that slots past the remaining count end up empty
            // rather than keeping stale names.
            CatalogFeatureType.BrowserCategory1 = string.Empty;
            CatalogFeatureType.BrowserCategory2 = string.Empty;
            CatalogFeatureType.BrowserCategory3 = string.Empty;

            // Keep moving the attributes up.
            if (attributes.Count >= 1) {
                // Example: the categories are A, B, C and B is deleted. This leaves [A, C], so
                // category 1 becomes A, category 2 becomes C, and category 3 becomes empty.
                CatalogFeatureType.BrowserCategory1 = attributes[0];
            }

            if (attributes.Count >= 2) {
                CatalogFeatureType.BrowserCategory2 = attributes[1];
            }

            if (attributes.Count >= 3) {
                CatalogFeatureType.BrowserCategory3 = attributes[2];
            }

            this._catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
            // The part type is saved even when the deleted attribute was not a browse category. In
            // that case the values are simply rewritten unchanged.
            this._catalogStorage.Modify(CatalogFeatureType);

            this.RaisePropertyChanged("BrowserCategory1");
            this.RaisePropertyChanged("BrowserCategory2");
            this.RaisePropertyChanged("BrowserCategory3");
        }

        private void SelectBrowserAttributesViewModelPropertyChanged() {
            this._catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
            // The selector changes the part type's categories itself. Here they are saved and the
            // bound category properties are refreshed.
            this._catalogStorage.Modify(CatalogFeatureType);
            this.RaisePropertyChanged("BrowserCategory1");
            this.RaisePropertyChanged("BrowserCategory2");
            this.RaisePropertyChanged("BrowserCategory3");
        }

        private bool CanSelectPartBrowserAttributes(object context) {
            return CatalogFeatureType != null;
        }

        private bool InFieldAttributeExists(string attributeName) {
            // Case-insensitive matching across both in-field lists keeps field names unique
            // whatever their letter case.
            return _inFieldAttributes.Any(inFieldAttribute => inFieldAttribute.FieldName.Equals(attributeName, StringComparison.OrdinalIgnoreCase)) ||
                   SelectableAttributes.Any(attribute => attribute.FieldName.Equals(attributeName, StringComparison.OrdinalIgnoreCase));
        }

        private bool CatalogAttributeExists(string attributeName) {
            // Catalog attributes are compared by CategoryName, ignoring case.
            return _catalogAttributes.Any(catalogAttribute => catalogAttribute.CatalogAttributeKey.CategoryName.Equals(attributeName, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The OnMouseOverAttributeValue.
        /// </summary>
        /// <param name="textEdit">The Text Edit button user is hovering over<see cref="TextEditBase"/>.</param> 
        private void OnMouseOverAttributeValue(TextEdit textEdit) {
            // The hovered box's text is matched exactly against field names. When nothing matches,
            // the current attribute and the shown values stay as they were.
            var match = SelectableAttributes.FirstOrDefault(x => x.FieldName == textEdit.Text);
            if (match != null) {
                _currentSelectableAttribute = match;
                this.NewSelectableAttributeName = _currentSelectableAttribute.FieldName;
                SelectableAttributeValues = new ObservableCollection<string>(_currentSelectableAttribute.SelectableValues.ToList());
            }
        }

        #endregion
        #endregion
    }
}
