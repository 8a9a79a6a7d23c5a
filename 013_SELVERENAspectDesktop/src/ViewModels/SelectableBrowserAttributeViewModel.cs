/*
 * Wraps a catalog attribute for a selectable list. Name shows the attribute key's category name.
 * The Selected and Enabled flags raise change notifications whenever they are set, even to the
 * same value.
 */
using GalaSoft.MvvmLight;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class SelectableBrowserAttributeViewModel : ViewModelBase
    {
        private readonly CatalogAttribute _catalogAttribute;

        private bool _enabled;
        private bool _selected;

        public SelectableBrowserAttributeViewModel(CatalogAttribute catalogAttribute)
        {
            _catalogAttribute = catalogAttribute;
        }

        public string Name
        {
            // Reads through the wrapped attribute on each call, so a null attribute given to the
            // constructor fails here rather than at construction.
            get { return _catalogAttribute.CatalogAttributeKey.CategoryName; }
        }

        public bool Selected
        {
            get { return _selected; }
            set
            {
                _selected = value;
                RaisePropertyChanged("Selected");
            }
        }

        public bool Enabled
        {
            get { return _enabled; }
            set
            {
                _enabled = value;
                RaisePropertyChanged("Enabled");
            }
        }
    }
}
