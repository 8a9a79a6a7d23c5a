/*
 * Event data for a change inside a filter tree. It carries the parent multi-filter, the filter
 * node that changed and the PropertyChangedEventArgs it raised. Handlers read the property name
 * from it, as LayerFilterEditorViewModel does when it checks for "Value". All three values are set
 * once in the constructor, without null checks, and exposed read-only.
 */
using System;
using System.ComponentModel;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class FilterChangedEventArgs : EventArgs
    {
        private readonly IEditableMultiFilter _parent;
        private readonly IFilterNode _filterNode;
        private readonly PropertyChangedEventArgs _propertyChangedEventArgs;

        public FilterChangedEventArgs(IEditableMultiFilter parent, IFilterNode filterNode, PropertyChangedEventArgs propertyChangedEventArgs)
        {
            _parent = parent;
            _filterNode = filterNode;
            _propertyChangedEventArgs = propertyChangedEventArgs;
        }

        public IFilterNode Filter
        {
            get { return _filterNode; }
        }

        public IEditableMultiFilter Parent
        {
            get { return _parent; }
        }

        public PropertyChangedEventArgs EventArgs
        {
            get { return _propertyChangedEventArgs; }
        }
    }
}
