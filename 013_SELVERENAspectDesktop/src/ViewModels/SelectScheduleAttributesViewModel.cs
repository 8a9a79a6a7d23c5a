/*
 * Keeps a sorted list of selectable schedule attribute view models and an ordered list of the
 * names that are selected. Every item's PropertyChanged is routed to OnPropertyChanged, and a
 * Selected change there runs UpdateState. UpdateState appends newly selected names, locks the
 * unselected items once exactly six are selected, and raises UpdateSelected. Names of deselected
 * items are removed from the ordered list only when GetSelectedAttributes is called.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using GalaSoft.MvvmLight;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class SelectScheduleAttributesViewModel : ViewModelBase
    {
        #region Events

        public event Action UpdateSelected;

        #endregion

        #region Fields

        private List<SelectableScheduleAttributeViewModel> _attributes;
        /// <summary>
        /// Ordered selected names. Names are added in UpdateState and ResetAttributes and removed
        /// only in GetSelectedAttributes, so the list can briefly hold names whose items are
        /// unselected.
        /// </summary>
        private readonly List<string> _selectedAttributes;

        #endregion

        #region Constructors (1)

        public SelectScheduleAttributesViewModel(IEnumerable<KeyValuePair<string, bool>> selectableAttributeNames)
        {
            Attributes = new List<SelectableScheduleAttributeViewModel>();
            _selectedAttributes = new List<string>();
            foreach (var keyValuePair in selectableAttributeNames)
            {
                var viewModel = new SelectableScheduleAttributeViewModel(keyValuePair);
                if (keyValuePair.Value)
                {
                    // Selected is set before the handler is attached, so preset selections do not
                    // run UpdateState while the lists are still being built.
                    viewModel.Selected = true;
                    _selectedAttributes.Add(keyValuePair.Key);
                }
                viewModel.PropertyChanged += OnPropertyChanged;
                Attributes.Add(viewModel);
            }
            // Sorting relies on the item type's own comparison.
            Attributes.Sort();
            // Preset selections end up in reverse input order: input A, B, C, all selected, gives
            // C, B, A. Later selections are appended after them.
            _selectedAttributes.Reverse();
            // One call applies the six-item limit to the preset selections and raises
            // UpdateSelected once.
            UpdateState();
        }

        #endregion Constructors

        #region Methods (5)

        // Public Methods (3)

        public void ResetAttributes(IEnumerable<KeyValuePair<string, bool>> selectableAttributeNames)
        {
            // Unlike the constructor, this method does not call UpdateState, so the Enabled states
            // and UpdateSelected are not refreshed here.
            foreach (var keyValuePair in selectableAttributeNames)
            {
                var viewModel = new SelectableScheduleAttributeViewModel(keyValuePair);
                if (keyValuePair.Value)
                {
                    viewModel.Selected = true;
                    if (!_selectedAttributes.Contains(keyValuePair.Key)) _selectedAttributes.Add(keyValuePair.Key);
                }
                viewModel.PropertyChanged += OnPropertyChanged;
                // Names already listed are skipped, and a selected name is kept in the
                // selected list only once.
                if (!AlreadyExists(viewModel)) Attributes.Add(viewModel);
            }
            Attributes.Sort();
        }

        private bool AlreadyExists(SelectableScheduleAttributeViewModel viewModel)
        {
            return
                Attributes.Any(attribute => attribute.Name == viewModel.Name);
        }

        /// <summary>
        /// Removes the names of unselected items and returns the internal list itself, not a copy.
        /// For example, with C, B, A selected and B then cleared, the result is C, A.
        /// </summary>
        public List<string> GetSelectedAttributes()
        {
            foreach (var attribute in _attributes.Where(attribute => !attribute.Selected))
            {
                if (_selectedAttributes.Contains(attribute.Name))
                {
                    _selectedAttributes.Remove(attribute.Name);
                }
            }

            return _selectedAttributes;
        }

        /// <summary>
        /// Cleared names stay in the selected list until GetSelectedAttributes removes them, and
        /// the closing UpdateState re-enables every item.
        /// </summary>
        public void DeselectAll()
        {
            foreach (var attribute in _attributes.Where(attribute => attribute.Selected))
            {
                attribute.Selected = false;
            }

            UpdateState();
        }

        // Private Methods (2)

        private void UpdateState()
        {
            // Counts every selected item while adding any selected name that is missing to the end
            // of the ordered list.
            var numSelected = 0;
            foreach (var viewModel in _attributes.Where(viewModel => viewModel.Selected))
            {
                numSelected++;
                if (!_selectedAttributes.Contains(viewModel.Name))
                {
                    _selectedAttributes.Add(viewModel.Name);
                }
            }

            // With exactly six selected, every unselected item is disabled so that no seventh can
            // be picked, and selected items keep their state. Any other count enables all items.
            if (numSelected == 6)
            {
                SetUnselectedState(false);
            }
            else
            {
                SetAllState(true);
            }

            if (UpdateSelected != null)
            {
                UpdateSelected();
            }
        }

        #endregion Methods

        #region Properties (1)

        public List<SelectableScheduleAttributeViewModel> Attributes
        {
            get { return _attributes; }
            set
            {
                _attributes = value;
                RaisePropertyChanged("Attributes");
            }
        }

        #endregion Properties

        #region Private Methods (4) 

        /// <summary>
        /// Sets Enabled on every item regardless of its selection.
        /// </summary>
        private void SetAllState(bool enabled)
        {
            foreach (var attribute in _attributes)
            {
                attribute.Enabled = enabled;
            }
        }

        private void SetSelectedState(bool enabled)
        {
            foreach (var attribute in _attributes)
            {
                if (attribute.Selected)
                {
                    attribute.Enabled = enabled;
                }
            }
        }

        private void SetUnselectedState(bool enabled)
        {
            foreach (var attribute in _attributes)
            {
                if (!attribute.Selected)
                {
                    attribute.Enabled = enabled;
                }
            }
        }

        /// <summary>
        /// Any other property name is ignored, so an Enabled change made by UpdateState cannot run
        /// UpdateState again.
        /// </summary>
        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if ("Selected".Equals(e.PropertyName))
            {
                UpdateState();
            }
        }

        #endregion Private Methods 
    }
}
