/*
 * Lets the user pick up to three catalog attributes as browser categories for a feature type,
 * writing the choice straight into the type's three BrowserCategory values. Every change to an
 * attribute's Selected value re-runs UpdateState, which clears the three values, refills them from
 * the selected attributes, sets which attributes may still be toggled and raises Update. The
 * constructor first marks attributes that match the type's existing categories as selected.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using GalaSoft.MvvmLight;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class SelectBrowserAttributesViewModel : ViewModelBase
    {
		/// <summary>
		/// Shared with the caller and changed in place; UpdateState overwrites its three category
		/// values on each run.
		/// </summary>
		private readonly CatalogFeatureType _catalogFeatureType;
		private ObservableCollection<SelectableBrowserAttributeViewModel> _attributes;

		public SelectBrowserAttributesViewModel(IEnumerable<CatalogAttribute> categories, CatalogFeatureType catalogFeatureType)
        {
			_catalogFeatureType = catalogFeatureType;
			Attributes = new ObservableCollection<SelectableBrowserAttributeViewModel>();
            SelectableBrowserAttributeViewModel attribute;
            foreach (var cat in categories)
            {
                attribute = new SelectableBrowserAttributeViewModel(cat) { Enabled = true };
				// Matching must run before UpdateState, because UpdateState clears the three
				// values before refilling them.
				if (IsSelected(cat.CatalogAttributeKey.CategoryName))
				{
					attribute.Selected = true;
				}

                // The handler is attached only after the initial Selected value is set, so the
                // constructor recomputes once at the end and not once per pre-selected attribute.
                attribute.PropertyChanged += OnPropertyChanged;
                Attributes.Add(attribute);
            }

            UpdateState();
        }

        public event Action Update;

        public ObservableCollection<SelectableBrowserAttributeViewModel> Attributes
        {
            get { return _attributes; }
            set
            {
                _attributes = value;
                RaisePropertyChanged("Attributes");
            }
        }

		private bool IsSelected(string attributeName)
		{
			return _catalogFeatureType.BrowserCategory1.Equals(attributeName) || _catalogFeatureType.BrowserCategory2.Equals(attributeName) ||
			       _catalogFeatureType.BrowserCategory3.Equals(attributeName);
		}

		private void UpdateState()
        {
            // Slots are filled in the order of the Attributes collection, not in click order: with
            // attributes [A, B, C], selecting C and then A gives Category1 = A and Category2 = C.
            ClearCurrent();
            var count = 0;
            IEnumerable<SelectableBrowserAttributeViewModel> query = _attributes.Where(viewModel => viewModel.Selected);
            foreach (SelectableBrowserAttributeViewModel viewModel in query)
            {
                count++;
                if (string.IsNullOrEmpty(_catalogFeatureType.BrowserCategory1))
                {
                    _catalogFeatureType.BrowserCategory1 = viewModel.Name;
                }
                else if (string.IsNullOrEmpty(_catalogFeatureType.BrowserCategory2))
                {
                    _catalogFeatureType.BrowserCategory2 = viewModel.Name;
                }
                else if (string.IsNullOrEmpty(_catalogFeatureType.BrowserCategory3))
                {
                    _catalogFeatureType.BrowserCategory3 = viewModel.Name;
                }
            }

            // At three selections the unselected attributes are disabled, so a fourth can't be
            // picked. At one selection that attribute is disabled, so at least one always stays
            // selected. At zero or two, all attributes are enabled.
            if (count == 3)
            {
                SetUnselectedState(false);
            }
            else if (count == 1)
            {
                SetAllState(true);
                SetSelectedState(false);
            }
            else
            {
                SetAllState(true);
            }
            
            // Notify Browser that the selected attributes have changed
            if (Update != null)
            {
                // Raised after every recompute, even when the category values end up unchanged.
                Update();
            }
        }

        private void ClearCurrent()
        {
			_catalogFeatureType.BrowserCategory1 = string.Empty;
			_catalogFeatureType.BrowserCategory2 = string.Empty;
			_catalogFeatureType.BrowserCategory3 = string.Empty;
        }

        private void SetAllState(bool enabled)
        {
            foreach (SelectableBrowserAttributeViewModel viewModel in _attributes)
            {
                viewModel.Enabled = enabled;
            }
        }

        private void SetUnselectedState(bool enabled)
        {
            foreach (SelectableBrowserAttributeViewModel viewModel in _attributes)
            {
                if (!viewModel.Selected)
                {
                    viewModel.Enabled = enabled;
                }
            }
        }

        private void SetSelectedState(bool enabled)
        {
            foreach (SelectableBrowserAttributeViewModel viewModel in _attributes)
            {
                if (viewModel.Selected)
                {
                    viewModel.Enabled = enabled;
                }
            }
        }
        
        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only Selected changes trigger a recompute; other property changes, including the
            // Enabled updates made by UpdateState, are ignored.
            if ("Selected".Equals(e.PropertyName))
            {
                UpdateState();
            }
        }
    }
}
