using System;
using System.Collections.Generic;

using GalaSoft.MvvmLight;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// Wraps one named schedule attribute and its selected flag so that a list can bind to it and
    /// sort it by name.
    /// </summary>
    public class SelectableScheduleAttributeViewModel : ViewModelBase, IComparable
    {
        /// <summary>
        /// The attribute that this ViewModel is an interface for.
        /// </summary>
        private KeyValuePair<string, bool> _attribute;

        public SelectableScheduleAttributeViewModel(KeyValuePair<string, bool> attribute)
        {
            _attribute = attribute;

            _enabled = true;
        }

        public string Name
        {
            get { return _attribute.Key; }
        }

        public bool Selected
        {
            get { return _attribute.Value; }
            set
            {
                // KeyValuePair is immutable, so the pair is rebuilt to change the flag while
                // keeping the same key.
                _attribute = new KeyValuePair<string, bool>(_attribute.Key, value);

                RaisePropertyChanged("Selected");
            }
        }

        /// <summary>
        /// Whether or not the user can change the <code>Selected</code> state of this attribute.
        /// This should only be used to signal the it should not be changed from it's current state.
        /// </summary>
        private bool _enabled;
        public bool Enabled 
        {
            get { return _enabled; }
            set
            {
                _enabled = value;

                RaisePropertyChanged("Enabled");
            }
        }

        /// <summary>
        /// Orders entries by Name with string.CompareTo, which is culture-sensitive; for example
        /// "alpha" sorts before "beta".
        /// </summary>
        public int CompareTo(object obj)
        {
            if (obj is SelectableScheduleAttributeViewModel)
            {
                return Name.CompareTo(((SelectableScheduleAttributeViewModel)obj).Name);
            }
            else
            {
                // A null argument sorts before this entry; any other object type cannot be compared.
                if (obj == null)
                {
                    return 1;
                }
                throw new ArgumentException("Object is not a SelectableScheduleAttributeViewModel.", "obj");
            }
        }
    }
}
