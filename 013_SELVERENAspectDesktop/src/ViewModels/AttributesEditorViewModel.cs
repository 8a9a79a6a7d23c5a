/*
 * Backs a lightbox for one placed part. OnLightboxLoad unpacks the bundle that
 * CreateLightboxBundle builds, reads the part's attributes from the current project's storage and
 * wraps each one in a small view model, in groups the view binds to. Save writes the dirty entries
 * and the label through that same storage and, when a layer manager was supplied, updates the
 * label on the map. Cancel reverts the typed values. Both end by raising HideRequested. The
 * feature and storage set at load are used by every later command, so a load must come before Save
 * or Cancel.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Ninject;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Logging;
using Polygon = ESRI.ArcGIS.Mobile.Geometries.Polygon;
using Polyline = ESRI.ArcGIS.Mobile.Geometries.Polyline;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// Lightbox that shows a placed part's label and attributes: the ones the user enters, the ones
    /// picked from the catalog's selectable values, the read-only ones and the measures of its
    /// geometry. With editing enabled, Save writes the label and the changed attributes to the
    /// project and shows the new label on the map; Cancel puts the old values back.
    /// </summary>
    public class AttributesEditorViewModel : ViewModelBase, ILightbox
    {
        #region Constants

        /// <summary>
        /// Bundle keys shared by CreateLightboxBundle and OnLightboxLoad.
        /// </summary>
        public const string FEATURE_KEY = "Feature";
        public const string LABEL_KEY = "Label";
        public const string LAYER_MANAGER_KEY = "LayerManager";
        /// <summary>
        /// Only a boxed bool is read under this key, and any other value leaves the editor
        /// read-only.
        /// </summary>
        public const string EDITING_ENABLED_KEY = "EditingEnabled";

        #endregion

        #region Fields

        private ICommand _cancelCommand;
        /// <summary>
        /// The lists start empty so bindings made before the first load show nothing rather than
        /// null.
        /// </summary>
        private IList<AttributeValueViewModel> _editableAttributes = new List<AttributeValueViewModel>();
        private SpatialFeature _feature;
        private IList<AttributeValueViewModel> _geometryAttributes = new List<AttributeValueViewModel>();
        private bool _isEditable;
        private PartLabelViewModel _label;
        /// <summary>
        /// This stays null when the bundle holds no layer manager, and Save then updates only the
        /// stored label, not the map.
        /// </summary>
        private ILayerManager _layerManager;
        private IList<AttributeValueViewModel> _readOnlyAttributes = new List<AttributeValueViewModel>();
        private ICommand _saveCommand;
        private IList<SelectableAttributesViewModel> _selectableAttributes = new List<SelectableAttributesViewModel>();
        private IProjectStorage _storage;

        #endregion

        #region Events

        public event EventHandler<LightboxHideEventArgs> HideRequested;

        #endregion

        #region Properties

        public ICommand CancelCommand
        {
            // Each command is created on first read and reused after that.
            get { return _cancelCommand ?? (_cancelCommand = new RelayCommand(Cancel)); }
        }

        public IList<AttributeValueViewModel> EditableAttributes
        {
            get { return _editableAttributes; }
            private set
            {
                _editableAttributes = value;
                RaisePropertyChanged("EditableAttributes");
            }
        }

        public IList<AttributeValueViewModel> GeometryAttributes
        {
            get { return _geometryAttributes; }
            private set
            {
                _geometryAttributes = value;
                RaisePropertyChanged("GeometryAttributes");
            }
        }

        public bool IsEditable
        {
            get { return _isEditable; }
            private set
            {
                _isEditable = value;
                RaisePropertyChanged("IsEditable");
            }
        }

        public PartLabelViewModel Label
        {
            get { return _label; }
            private set
            {
                _label = value;
                RaisePropertyChanged("Label");
            }
        }

        public string PartTypeName
        {
            // Empty until a feature is loaded, so a binding made before OnLightboxLoad never reads
            // null.
            get { return _feature == null ? string.Empty : _feature.FeatureType.Name; }
        }

        public IList<AttributeValueViewModel> ReadOnlyAttributes
        {
            get { return _readOnlyAttributes; }
            private set
            {
                _readOnlyAttributes = value;
                RaisePropertyChanged("ReadOnlyAttributes");
            }
        }

        public ICommand SaveCommand
        {
            // The predicate ties Save's availability to the bundle's editing flag.
            get { return _saveCommand ?? (_saveCommand = new RelayCommand(Save, () => IsEditable)); }
        }

        public IList<SelectableAttributesViewModel> SelectableAttributes
        {
            get { return _selectableAttributes; }
            private set
            {
                _selectableAttributes = value;
                RaisePropertyChanged("SelectableAttributes");
            }
        }

        #endregion

        #region Methods

        public static Dictionary<string, object> CreateLightboxBundle(SpatialFeature feature, FeatureLabel label, ILayerManager layerManager, bool editingEnabled)
        {
            return new Dictionary<string, object>
                       {
                           { FEATURE_KEY, feature },
                           { LABEL_KEY, label },
                           { LAYER_MANAGER_KEY, layerManager },
                           { EDITING_ENABLED_KEY, editingEnabled }
                       };
        }

        /// <summary>
        /// The feature is required; the label may be missing. Attributes are read from the
        /// current project and sorted into the groups the editor shows.
        /// </summary>
        public void OnLightboxLoad(Dictionary<string, object> bundle)
        {
            if (bundle == null)
            {
                throw new ArgumentNullException("bundle");
            }

            // A missing feature key throws from the dictionary indexer and a wrong type throws on
            // the cast. Every other key is optional and is read with TryGetValue.
            _feature = (SpatialFeature)bundle[FEATURE_KEY];

            object value;
            bundle.TryGetValue(LABEL_KEY, out value);
            var label = value as FeatureLabel;
            bundle.TryGetValue(LAYER_MANAGER_KEY, out value);
            _layerManager = value as ILayerManager;
            bundle.TryGetValue(EDITING_ENABLED_KEY, out value);
            // Only a boxed true enables editing. An absent key or a non-bool value means
            // read-only.
            IsEditable = value is bool && (bool)value;

            // Storage is taken from the project open at load time and is kept for Save.
            _storage = App.Kernel.Get<ProjectManager>().CurrentProject.Storage;

            // With no label in the bundle, Label stays null, so Save writes no label and Cancel
            // has none to restore.
            Label = label == null ? null : new PartLabelViewModel(label);

            IList<FeatureAttribute> attributes = _feature.GetDataTags(_storage);

            // The label is shown on its own, so its attribute is left out of the groups.
            EditableAttributes = attributes
                .Where(a => a.AttributeType == AttributeType.UserEntered && a.Name != "Label")
                .Select(a => new AttributeValueViewModel(a))
                .ToList();

            // Each selectable attribute gets its choices from the catalog that is current now.
            // With no catalog open, null is passed as the list.
            SelectableAttributes = attributes
                .Where(a => a.AttributeType == AttributeType.UserSelected)
                .Select(a => new SelectableAttributesViewModel(a, GetSelectableValues(a.Name)))
                .ToList();

            // Category and Descriptive attributes are only shown; Save walks only the editable and
            // selectable lists.
            ReadOnlyAttributes = attributes
                .Where(a => a.AttributeType == AttributeType.Category || a.AttributeType == AttributeType.Descriptive)
                .Select(a => new AttributeValueViewModel(a))
                .ToList();

            // Measures are computed from the geometry and never stored, so they are rebuilt on
            // every load.
            GeometryAttributes = GetGeometryMeasures().Select(a => new AttributeValueViewModel(a)).ToList();

            // PartTypeName has no setter, so its change is raised by hand once _feature is set.
            RaisePropertyChanged("PartTypeName");
        }

        private void Cancel()
        {
            // Revert also clears any parse error an entry holds.
            foreach (var attribute in EditableAttributes)
            {
                attribute.Revert();
            }

            // Selectable values are read from the project again on the next load; the label object
            // is the map's own, so its text is put back.
            if (Label != null)
            {
                Label.Value = Label.DisplayedValue;
            }

            Hide();
        }

        /// <summary>
        /// The feature's measures in the preferred unit: area and perimeter of a polygon, length
        /// of a line; a point has none.
        /// </summary>
        private IList<FeatureAttribute> GetGeometryMeasures()
        {
            var measures = new List<FeatureAttribute>();
            // The unit is read from preferences on each load, so a changed preference shows the
            // next time the lightbox opens.
            var measureUnit = App.Kernel.Get<Preferences>().MeasureUnit;
            var identifier = Aspect.Properties.Resources.MapObjectIdentifier;

            // Polygon and polyline are tested separately. Any other geometry type leaves the list
            // empty.
            var polygon = _feature.Geometry as Polygon;
            if (polygon != null)
            {
                measures.Add(GetMeasure(string.Format("{0} Area", identifier), polygon.GetArea(measureUnit), UnitsConverter.GetUnitString(measureUnit, true)));
                measures.Add(GetMeasure(string.Format("{0} Perimeter", identifier), polygon.GetPerimeter(measureUnit), UnitsConverter.GetUnitString(measureUnit, false)));
            }

            var polyline = _feature.Geometry as Polyline;
            if (polyline != null)
            {
                measures.Add(GetMeasure(string.Format("{0} Length", identifier), polyline.GetLength(measureUnit), UnitsConverter.GetUnitString(measureUnit, false)));
            }

            return measures;
        }

        private static FeatureAttribute GetMeasure(string name, double measure, string unit)
        {
            // "0.##" keeps at most two decimals and drops trailing zeros, so 12.3456 becomes
            // "12.35" with the current culture's separator. The unit string is appended directly
            // after the number.
            return new StringAttribute(name, measure.ToString("0.##", CultureInfo.CurrentCulture) + unit) { AttributeType = AttributeType.Descriptive };
        }

        private IList<string> GetSelectableValues(string fieldName)
        {
            var catalog = App.Kernel.Get<CatalogManager>().CurrentCatalog;
            return catalog == null ? null : catalog.Storage.GetSelectableValues(_feature.FeatureType.Name, fieldName);
        }

        private void Hide()
        {
            // The handler is copied first so a subscriber removed between the null test and the
            // call cannot cause a null invocation.
            var handler = HideRequested;
            if (handler != null)
            {
                handler(this, LightboxHideEventArgs.Empty);
            }
        }

        /// <summary>
        /// Writes the label and every changed attribute, then shows the label's new text on the
        /// part's layer.
        /// </summary>
        private void Save()
        {
            try
            {
                // Only dirty entries are written. Text that failed to parse never reached its
                // attribute, so the last value that parsed is the one saved.
                foreach (var attribute in EditableAttributes.Where(a => a.IsDirty))
                {
                    attribute.Save(_storage);
                }

                foreach (var attribute in SelectableAttributes.Where(a => a.IsDirty))
                {
                    attribute.Save(_storage);
                }

                if (Label != null)
                {
                    // The label is saved whenever one exists, whether or not its text changed.
                    _feature.SaveLabel(_storage, Label.FeatureLabel);

                    if (_layerManager != null)
                    {
                        // If no layer is found for the part type's layer key, the stored label
                        // changes but the map keeps showing the old text.
                        var layer = _layerManager.GetLayer(_feature.FeatureType.LayerKey);
                        if (layer != null)
                        {
                            layer.FeaturesLayer.SetLabelText(_feature.Key, Label.Value);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown, so Hide is skipped and the lightbox stays
                // open. Writes made before the failure are not undone here.
                ErrorLogger.Error(ex.Message, ex);
                throw;
            }

            Hide();
        }

        #endregion

        /// <summary>
        /// One attribute the user types: its text is parsed to the attribute's data type, and
        /// text that does not parse is reported and left out.
        /// </summary>
        public class AttributeValueViewModel : ViewModelBase, System.ComponentModel.IDataErrorInfo
        {
            private readonly FeatureAttribute _attribute;
            private string _error;

            public AttributeValueViewModel(FeatureAttribute attribute)
            {
                _attribute = attribute;
            }

            public AttributeDataType DataType
            {
                get { return _attribute.DataType; }
            }

            public string Error
            {
                // The last parse failure, or empty when the latest input parsed.
                get { return _error ?? string.Empty; }
            }

            public bool IsDirty
            {
                get { return _attribute.IsDirty; }
            }

            public string Name
            {
                get { return _attribute.Name; }
            }

            public string Value
            {
                get
                {
                    var value = _attribute.GetValue();
                    // The value is formatted in the current culture, the same culture TryParse
                    // reads, so a displayed number parses back to itself.
                    return value == null ? string.Empty : Convert.ToString(value, CultureInfo.CurrentCulture);
                }
                set
                {
                    object parsed;
                    // On failure the attribute keeps its previous value and only _error changes.
                    // The change is raised either way, so the view reads Value and the error
                    // again.
                    if (TryParse(value, out parsed))
                    {
                        _error = null;
                        _attribute.SetValue(parsed, false);
                    }
                    else
                    {
                        _error = string.Format("{0} is not a valid {1} value.", value, DataType);
                    }
                    RaisePropertyChanged("Value");
                }
            }

            public string this[string columnName]
            {
                // IDataErrorInfo lookup: only the Value column carries an error, and null means
                // valid.
                get { return "Value".Equals(columnName) ? _error : null; }
            }

            public void Revert()
            {
                _attribute.Revert();
                _error = null;
                RaisePropertyChanged("Value");
            }

            public void Save(IProjectStorage storage)
            {
                storage.Modify(_attribute);
            }

            private bool TryParse(string text, out object parsed)
            {
                switch (DataType)
                {
                    case AttributeDataType.Int:
                        int integer;
                        var isInt = int.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, out integer);
                        // On failure TryParse leaves 0 in integer, but the false return keeps the
                        // caller from using it.
                        parsed = integer;
                        return isInt;
                    case AttributeDataType.Double:
                        double number;
                        // Accepts exponents and the current culture's group separators, so in
                        // en-US "1,234.5" parses to 1234.5.
                        var isDouble = double.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out number);
                        parsed = number;
                        return isDouble;
                    case AttributeDataType.DateTime:
                        DateTime date;
                        var isDate = DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out date);
                        parsed = date;
                        return isDate;
                    default:
                        // Any other data type keeps the text exactly as typed and always succeeds.
                        parsed = text;
                        return true;
                }
            }
        }
    }
}
