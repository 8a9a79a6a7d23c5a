/*
 * Presents a feature attribute as a choice from a list of strings: SelectedValue reads and writes
 * the attribute's value directly, and Save passes the attribute to project storage to persist it.
 */
using System;
using System.Collections.Generic;

using GalaSoft.MvvmLight;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Desktop.ViewModels
{

    public class SelectableAttributesViewModel : ViewModelBase
    {
        private readonly FeatureAttribute _originalAttribute;
        private readonly IList<string> _selectableValues;

        public SelectableAttributesViewModel(FeatureAttribute selectableAttribute,IList<string> selectableValues) 
        {
            // A null or empty list is replaced by the choices "1", "2" and "3", so the first-item
            // fallback below always has an item.
            if (selectableValues == null || selectableValues.Count == 0)
            {
                selectableValues = new List<string> { "1", "2", "3" };
            }

            _originalAttribute = selectableAttribute;
            _selectableValues = selectableValues;

            var stringValue = _originalAttribute.GetValue() as String;
            // A value that is not a non-empty string is overwritten at construction with the first
            // choice, through the SelectedValue setter.
            if (string.IsNullOrEmpty(stringValue))
            {
                SelectedValue = _selectableValues[0];
            }
        }

        public bool IsDirty 
        {
            get
            {
                return _originalAttribute.IsDirty;
            }
        }

        public string SelectedValue
        {
            // A non-string attribute value reads as null.
            get { return _originalAttribute.GetValue() as string; }
            set
            {
                _originalAttribute.SetValue(value, false);
                RaisePropertyChanged("SelectedValue");
            }
        }

        public IList<string> SelectableValues
        {
            get { return _selectableValues; }
        }

        public string Name
        {
            get { return _originalAttribute.Name; }
        }

        public AttributeType AttributeType
        {
            get{ return _originalAttribute.AttributeType; }
        }

        public void Save(IProjectStorage projectStorage)
        {
            projectStorage.Modify(_originalAttribute);
        }
    }
}
