using GalaSoft.MvvmLight;
using Ninject;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// One catalog attribute (category) of one part: its name and the part's value for it, read
    /// from the current catalog. A new value is saved to the catalog before "Value" is raised, so
    /// listeners see the value already written.
    /// </summary>
    public class PartCatalogAttributeViewModel : ViewModelBase
    {
        private readonly ICatalogStorage _catalogStorage;
        private readonly CatalogAttributeValue _attributeValue;

        public PartCatalogAttributeViewModel(Key partKey, CatalogAttributeKey catalogAttributeKey)
        {
            _catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;

            // A part with no value for the category yet starts empty; the first save adds it.
            _attributeValue = _catalogStorage.GetCategoryValue(partKey, catalogAttributeKey)
                              ?? new CatalogAttributeValue(catalogAttributeKey, partKey, string.Empty);
        }

        public string Name
        {
            get { return _attributeValue.CatalogAttributeKey.CategoryName; }
        }

        public string Value
        {
            get { return _attributeValue.Value; }
            set
            {
                if (_attributeValue.Value == value)
                {
                    return;
                }

                _attributeValue.Value = value;
                _attributeValue.Save(_catalogStorage);
                RaisePropertyChanged("Value");
            }
        }
    }
}
