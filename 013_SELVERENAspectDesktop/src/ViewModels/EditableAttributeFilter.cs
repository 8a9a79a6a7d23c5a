/*
 * View model for one attribute condition in a feature filter: the user picks an attribute, a
 * comparison operand and a value, and GetAttributeFilter turns that choice into a filter built by
 * project storage. Setting Attribute drives everything else. From the attribute's data type and
 * kind it chooses the operand list, a default operand and value, and, when UI creation is on, a
 * bound editor control: text box, combo box, spin editor or date editor. It then raises change
 * notifications in an order that lets the bindings refresh cleanly. For relation string
 * attributes, the selectable values come from the layer's catalog or from values already stored in
 * the project. Removing the filter is left to the parent multi-filter through a command.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using DevExpress.Xpf.Editors;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class EditableAttributeFilter : IEditableAttributeFilter
    {
        private readonly ICatalogManager _catalogManager;
        /// <summary>
        /// When false, the editor-building steps create no controls, so the filter can be
        /// configured and turned into an attribute filter without any visual tree.
        /// </summary>
        private readonly bool _createUiElements;
        /// <summary>
        /// Taken from the parent when there is one, otherwise read from storage for this layer. It
        /// is never reassigned after construction.
        /// </summary>
        private readonly IList<FeatureAttribute> _filterableAttributes;

        private readonly IEditableMultiFilter _parent;
        private readonly IProjectStorage _storage;
        private FeatureAttribute _attribute;
        private LayerKey _layerKey;
        private ICommand _notifyDeleteFilterCommand;
        private object _operand;
        /// <summary>
        /// Holds either StringFilterComparison or EqualityFilterComparison values, depending on the
        /// attribute's data type. The combo box path narrows it to Equals and NotEquals.
        /// </summary>
        private IList _operands;
        private IList<string> _selectableValues;
        /// <summary>
        /// Its boxed type follows the data type: int 0 or double 0.0 for numbers, a DateTime for
        /// dates, null after a text box is built, and otherwise whatever a bound editor wrote.
        /// </summary>
        private object _value;
        private FrameworkElement _valueEditor;

        public EditableAttributeFilter(LayerKey layerKey, IProjectStorage storage, IEditableMultiFilter parent, ICatalogManager catalogManager, bool createUIElements = true)
        {
            if (storage == null)
            {
                throw new ArgumentNullException("storage");
            }

            _createUiElements = createUIElements;
            _parent = parent;
            _layerKey = layerKey;
            _storage = storage;
            _catalogManager = catalogManager;
            // The parent's list takes precedence, so storage is queried only for a filter that
            // stands alone.
            _filterableAttributes = (_parent != null) ? _parent.FilterableAttributes : _storage.GetFilterableAttributesForPartLayer(_layerKey);
            // Runs the full Attribute setter, so a new filter starts with the first attribute's
            // operands, default value and editor in place. An empty list yields null, which leaves
            // all dependent state cleared.
            Attribute = _filterableAttributes.FirstOrDefault();
        }

        public IList Operands
        {
            get { return _operands; }
            set
            {
                _operands = value;
                NotifyPropertyChanged(HelperMethods.GetPropertyName(() => Operands));
            }
        }

        public IList<string> SelectableValues
        {
            get { return _selectableValues; }
            set
            {
                _selectableValues = value;
                NotifyPropertyChanged(HelperMethods.GetPropertyName(() => SelectableValues));
            }
        }

        public IList<FeatureAttribute> Attributes
        {
            get { return _filterableAttributes; }
        }

        public ICommand NotifyDeleteFilterCommand
        {
            // Created on first read and cached, so every binding sees the same command instance.
            // Whether it can run is asked of the parent each time.
            get { return _notifyDeleteFilterCommand ?? (_notifyDeleteFilterCommand = new RelayCommand(NotifyDeleteFilter, CanDeleteFilter)); }
        }

        public FrameworkElement ValueEditor
        {
            get { return _valueEditor; }
            set
            {
                _valueEditor = value;
                NotifyPropertyChanged(HelperMethods.GetPropertyName(() => ValueEditor));
            }
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        public IEditableMultiFilter Parent
        {
            get { return _parent; }
        }

        public FeatureAttribute Attribute
        {
            get
            {
                return _attribute;
            }
            set
            {
                var oldAttribute = _attribute;
                _attribute = value;
                if (_attribute != null)
                {
                    // Switching between two attributes with the same data type and kind keeps the
                    // current operands, operand, value and editor. For example, 5 entered for one
                    // Int attribute stays when another Int attribute is chosen. Relation
                    // attributes are excluded because each has its own set of selectable values.
                    if (oldAttribute != null && oldAttribute.DataType == _attribute.DataType && oldAttribute.AttributeType == _attribute.AttributeType && _attribute.AttributeType != AttributeType.Relation)
                    {
                        NotifyPropertyChanged(HelperMethods.GetPropertyName(() => Attribute));
                        return;
                    }

                    if (_attribute.DataType == AttributeDataType.String)
                    {
                        // All string comparisons are offered at first. The combo box path below
                        // replaces them with Equals and NotEquals only.
                        var stringFilterComparisons = Enum.GetValues(typeof(StringFilterComparison)).OfType<StringFilterComparison>().ToList();
                        _operands = stringFilterComparisons;
                        _operand = stringFilterComparisons.FirstOrDefault();
                        if (Attribute.AttributeType == AttributeType.Relation)
                        {
                            try
                            {
                                // first check that we have a usable catalog
                                if (!_catalogManager.HasUsableCatalog(_layerKey.CatalogId))
                                {
                                    // Without a usable catalog, the choices are the distinct
                                    // values already stored in the project for this attribute on
                                    // this layer.
                                    var selectableValues = CreateSelectableValues();
                                    if (selectableValues == null || selectableValues.Count == 0)
                                    {
                                        ErrorLogger.Warn("Failed to load selectable attributes for attribute " + Attribute.Name + " on layer " + _layerKey.LayerName + " because could not find catalog " + _layerKey.CatalogId);
                                        SetValueEditorToTextBox();
                                    }
                                    else
                                    {
                                        SetValueEditorToCombobox(selectableValues);
                                    }
                                }
                                else
                                {
                                    // With a usable catalog, the catalog's own list for this layer
                                    // and attribute is preferred. The project's stored values are
                                    // the fallback when that list is null or empty.
                                    _catalogManager.LoadPartCatalog(_layerKey.CatalogId);
                                    _selectableValues = _catalogManager.CurrentCatalog.Storage.GetSelectableValues(_layerKey.LayerName, Attribute.Name);
                                    if (_selectableValues == null || _selectableValues.Count == 0)
                                    {
                                        _selectableValues = CreateSelectableValues();
                                    }
                                    if (_selectableValues == null || _selectableValues.Count == 0)
                                    {
                                        ErrorLogger.Warn("Failed to load selectable attributes for attribute " + Attribute.Name + " on layer " + _layerKey.LayerName + " because could not find catalog " + _layerKey.CatalogId);
                                        SetValueEditorToTextBox();
                                    }
                                    else
                                    {
                                        SetValueEditorToCombobox(_selectableValues);
                                    }
                                }
                            }
                            catch (Exception exception)
                            {
                                // Any exception while loading the catalog or reading values ends
                                // in a free-text editor with no selectable values, so the filter
                                // stays usable.
                                ErrorLogger.Warn("Failed to load selectable attributes for attribute " + Attribute.Name + " on layer " + _layerKey.LayerName, exception);
                                _selectableValues = null;
                                SetValueEditorToTextBox();
                            }
                        }
                        else
                        {
                            // A non-relation string attribute always gets free text, whatever
                            // values exist in storage.
                            SetValueEditorToTextBox();
                            _selectableValues = null; // no combobox (no edit-mode)
                        }
                    }
                    else
                    {
                        _selectableValues = null; // no combobox
                        var equalityFilterComparisons = Enum.GetValues(typeof(EqualityFilterComparison)).OfType<EqualityFilterComparison>().ToList();
                        _operands = equalityFilterComparisons;
                        _operand = equalityFilterComparisons.FirstOrDefault();

                        switch (Attribute.DataType)
                        {
                            case AttributeDataType.Int:
                            case AttributeDataType.Double:
                                // With UI creation off, the branch ends before any default value
                                // is assigned and before a spin editor is built.
                                if (_createUiElements == false)
                                {
                                    break;
                                }
                                var spinEdit = new SpinEdit
                                {
                                    MinWidth = 60
                                };
                                // The PropertyChanged trigger pushes each change into Value as it
                                // happens, rather than when focus leaves the editor.
                                spinEdit.SetBinding(BaseEdit.EditValueProperty, new Binding(HelperMethods.GetPropertyName(() => Value))
                                {
                                    Source = this,
                                    UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                                });
                                if (Attribute.DataType == AttributeDataType.Int)
                                {
                                    // Int attributes step by whole units and start at a boxed int
                                    // 0. Double attributes step by 0.5 and start at 0.0.
                                    spinEdit.IsFloatValue = false;
                                    spinEdit.Increment = 1;
                                    _value = 0;
                                }
                                else if (Attribute.DataType == AttributeDataType.Double)
                                {
                                    spinEdit.IsFloatValue = true;
                                    spinEdit.Increment = 0.5m;
                                    _value = 0.0;
                                }
                                _valueEditor = spinEdit;
                                break;
                            case AttributeDataType.DateTime:
                                {
                                    // The current time is assigned before the UI check, so a date
                                    // attribute starts with a value even when no controls are
                                    // created.
                                    _value = DateTime.Now;
                                    if (_createUiElements == false)
                                    {
                                        break;
                                    }
                                    var dateEdit = new DateEdit
                                    {
                                        MinWidth = 100
                                    };
                                    dateEdit.SetBinding(BaseEdit.EditValueProperty, new Binding(HelperMethods.GetPropertyName(() => Value))
                                    {
                                        Source = this
                                    });
                                    _valueEditor = dateEdit;
                                    break;
                                }
                            default:
                                // Any other data type falls back to a free-text editor.
                                SetValueEditorToTextBox();
                                break;
                        }
                    }
                }
                else
                {
                    // A null attribute clears every dependent piece of state, so the bindings
                    // below show empty editors and lists.
                    _valueEditor = null;
                    _operand = null;
                    _operands = null;
                    _value = null;
                    _selectableValues = null;
                }

                // Attribute is reported only when the reference changed. The early return above
                // already reported it for the same-type case.
                if (oldAttribute != _attribute)
                {
                    NotifyPropertyChanged(HelperMethods.GetPropertyName(() => Attribute));
                }
                // Raised every time, because the editor control may have been replaced even when
                // the attribute instance is the same, as with a relation attribute.
                NotifyPropertyChanged(HelperMethods.GetPropertyName(() => ValueEditor));

                // The operand is cached before Operands is announced, because a bound selector
                // that refreshes its items can write back to Operand. Re-assigning it through the
                // setter also recomputes IsSlow.
                var operand = _operand;
                NotifyPropertyChanged(HelperMethods.GetPropertyName(() => Operands));
                // We need to NotifyChangedBeforeSettingTheValues so the value editor (combobox)
                // knows what values can be set.
                Operand = operand;

                // Same pattern for the value: the selectable values are published first, so a
                // combo box has its items before Value is re-applied to select one.
                var currentValue = _value;
                NotifyPropertyChanged(HelperMethods.GetPropertyName(() => SelectableValues));
                Value = currentValue;
            }
        }

        /// <summary>
        /// Collects the distinct string values of this attribute across every feature of the layer
        /// in project storage, skipping features that lack it, then sorts them. For example, stored
        /// values b, a, b give the list a, b.
        /// </summary>
        private IList<string> CreateSelectableValues()
        {
            IList<SpatialFeature> features = _storage.GetFeatureListByType(_layerKey);
            var result = new List<string>();
            foreach (var feature in features)
            {
                var stringAttribute = _storage.GetAttributeByName<StringAttribute>(feature.Key, Attribute.Name);
                if (stringAttribute != null && result.Contains(stringAttribute.Value) == false)
                {
                    result.Add(stringAttribute.Value);
                }
            }
            result.Sort();
            return result;
        }

        private void SetValueEditorToCombobox(IList<string> selectableValues)
        {
            // Picking from a fixed list supports only exact matching, so the operands shrink to
            // Equals and NotEquals, with Equals as the default.
            var stringFilterComparisons = new List<StringFilterComparison> { StringFilterComparison.Equals, StringFilterComparison.NotEquals };
            _operands = stringFilterComparisons;
            _operand = stringFilterComparisons.FirstOrDefault();
            _selectableValues = selectableValues;
            if (_createUiElements)
            {
                var combobox = new ComboBox
                {
                    MinWidth = 50
                };
                // Items and selection both bind to this object, which is why the Attribute setter
                // publishes SelectableValues before re-applying Value.
                combobox.SetBinding(ItemsControl.ItemsSourceProperty, new Binding(HelperMethods.GetPropertyName(() => SelectableValues))
                {
                    Source = this
                });
                combobox.SetBinding(Selector.SelectedItemProperty, new Binding(HelperMethods.GetPropertyName(() => Value))
                {
                    Source = this
                });
                _valueEditor = combobox;
            }
        }

        public object Operand
        {
            get { return _operand; }
            set
            {
                _operand = value;
                // Only Contains and EndsWith mark the filter as slow. Every other operand clears
                // the flag, including a string that names one of those two, because a boxed enum
                // never equals a string.
                IsSlow = StringFilterComparison.Contains.Equals(_operand) || StringFilterComparison.EndsWith.Equals(_operand);
                NotifyPropertyChanged(HelperMethods.GetPropertyName(() => Operand));
            }
        }

        public object Value
        {
            get { return _value; }
            set
            {
                _value = value;
                NotifyPropertyChanged(HelperMethods.GetPropertyName(() => Value));
            }
        }

        public IAttributeFilter GetAttributeFilter()
        {
            if (Attribute == null)
            {
                throw new NullReferenceException("Cannot create an AttributeFilter with an Attribute set to null");
            }

            // The string path covers both StringAttribute instances and any attribute whose data
            // type is String.
            if (Attribute is StringAttribute || Attribute.DataType == AttributeDataType.String)
            {
                StringFilterComparison comparison;
                // Operand may be null, which means Equals, the enum value itself, or its name as a
                // string such as "Contains". Names are parsed case-sensitively, so an unknown name
                // makes Enum.Parse throw; any other operand type raises InvalidOperationException.
                if (Operand == null)
                {
                    comparison = StringFilterComparison.Equals;
                }
                else
                {
                    if (Operand is string)
                    {
                        comparison = (StringFilterComparison)Enum.Parse(typeof(StringFilterComparison), (string)Operand);
                    }
                    else if (Operand is StringFilterComparison)
                    {
                        comparison = (StringFilterComparison)Operand;
                    }
                    else
                    {
                        throw new InvalidOperationException(string.Format("The filter operand must be a StringFilterComparison for StringAttributes. Expected {0} but was {1}", typeof(StringFilterComparison), Operand.GetType()));
                    }
                }

                // The value is converted to its string form, whatever runtime type the bound
                // editor stored.
                return _storage.GetStringFilter(Attribute.Name, Convert.ToString(Value), comparison);
            }

            // Non-string attributes accept the same three operand forms, resolved against
            // EqualityFilterComparison.
            EqualityFilterComparison equalityComparision;
            if (Operand == null)
            {
                equalityComparision = EqualityFilterComparison.Equals;
            }
            else
            {
                if (Operand is EqualityFilterComparison)
                {
                    equalityComparision = (EqualityFilterComparison)Operand;
                }
                else if (Operand is string)
                {
                    equalityComparision = (EqualityFilterComparison)Enum.Parse(typeof(EqualityFilterComparison), (string)Operand);
                }
                else
                {
                    throw new InvalidOperationException(string.Format("The filter operand must be a EqualityFilterComparison for Non-StringAttributes. Expected {0} but was {1}", typeof(EqualityFilterComparison), Operand.GetType()));
                }
            }

            // Each case replaces a null value through the Value setter, which also notifies the
            // bound editor, and then converts it. Convert.ToInt32 rounds a double to the nearest
            // integer, and halves go to the even neighbour: 2.5 becomes 2 and 3.5 becomes 4.
            switch (Attribute.DataType)
            {
                case AttributeDataType.Int:
                    if (Value == null)
                    {
                        Value = 0;
                    }
                    return _storage.GetEqualityFilter(Attribute.Name, Convert.ToInt32(Value), equalityComparision);
                case AttributeDataType.Double:
                    if (Value == null)
                    {
                        Value = 0;
                    }
                    return _storage.GetEqualityFilter(Attribute.Name, Convert.ToDouble(Value), equalityComparision);
                case AttributeDataType.DateTime:
                    if (Value == null)
                    {
                        // A null date becomes DateTime's default value, not the current time used
                        // when the attribute was chosen.
                        Value = new DateTime();
                    }
                    return _storage.GetEqualityFilter(Attribute.Name, Convert.ToDateTime(Value), equalityComparision);
                default:
                    // Outside the string path, only Int, Double and DateTime attributes produce a
                    // filter.
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Set only through the Operand setter. It is raised with no separate change notification
        /// of its own.
        /// </summary>
        public bool IsSlow { get; private set; }

        #region valueEditors
        private void SetValueEditorToTextBox()
        {
            // With UI creation off, nothing changes here, including the current value and editor.
            if (_createUiElements)
            {
                var textbox = new TextBox();
                textbox.SetBinding(TextBox.TextProperty, new Binding(HelperMethods.GetPropertyName(() => Value))
                {
                    Source = this,
                    UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                });
                textbox.MinWidth = 80;
                _valueEditor = textbox;
                // The previous value is dropped, so the new text box starts empty and no number or
                // date carries over into free text.
                _value = null;
            }
        }
        #endregion
        #region Commands
        private bool CanDeleteFilter()
        {
            // Both command handlers go through Parent, which decides whether this filter may be
            // removed and performs the removal.
            return Parent.CanRemoveFilter(this);
        }

        private void NotifyDeleteFilter()
        {
            Parent.RemoveFilter(this);
        }

        #endregion

        #region Helper methods
        protected virtual void NotifyPropertyChanged(string propertyName)
        {
            // Raising is skipped while nothing has subscribed, since invoking a null event would
            // throw.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion
    }
}
