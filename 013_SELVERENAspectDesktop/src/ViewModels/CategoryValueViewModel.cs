/*
 * Wraps a CatalogAttributeValue so that it can be edited. It exposes the value's key, its category
 * name and its text. Setting Value writes into the wrapped object, saves it through the current
 * catalog's storage, raises ValueUpdated with the new and old text, and then raises
 * PropertyChanged. The storage is looked up through App.Kernel on the first save.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using Features.Catalog;
    using GalaSoft.MvvmLight;
    using Ninject;

    public class CategoryValueViewModel : ViewModelBase
    {
        #region Fields (1)

        /// <summary>
        /// Resolved on the first save and reused afterwards, so a later switch of the current
        /// catalog does not change where this instance saves.
        /// </summary>
        private ICatalogStorage _storage;

        #endregion Fields

        #region Delegates and Events (1)

        public event ValueUpdatedEventHandler ValueUpdated;

        #endregion

        #region Constructors (1) 

        public CategoryValueViewModel(CatalogAttributeValue catalogAttributeValue)
        {
            OriginalCatalogAttributeValue = catalogAttributeValue;
        }

        #endregion Constructors 

        #region Methods (1) 


        private void OnUpdate(string newValue, string oldValue)
        {
            if (ValueUpdated != null) ValueUpdated(newValue, oldValue);
        }

        #endregion Methods 

        #region Delegates and Events (1) 

        // Delegates (1) 

        public delegate void ValueUpdatedEventHandler(string newValue, string oldValue);

        #endregion Delegates and Events 

        #region Properties (4) 

        /// <summary>
        /// The name comes from the key's CategoryName, not from the value.
        /// </summary>
        public string Name
        {
            get { return OriginalCatalogAttributeValue.CatalogAttributeKey.CategoryName; }
        }

        public CatalogAttributeValue OriginalCatalogAttributeValue { get; private set; }

        public CatalogAttributeKey CatalogAttributeKey
        {
            get { return OriginalCatalogAttributeValue.CatalogAttributeKey; }
        }

        public string Value
        {
            get { return OriginalCatalogAttributeValue.Value; }
            set
            {
                // Assigning the same text does nothing: nothing is saved and no event is raised.
                if (OriginalCatalogAttributeValue.Value == value)
                {
                    return;
                }
                // The old text is captured before it is overwritten, so ValueUpdated can report
                // both texts.
                var originalValue = OriginalCatalogAttributeValue.Value;
                OriginalCatalogAttributeValue.Value = value;
                // Saving happens before notification, so ValueUpdated handlers run only after
                // storage Modify has returned.
                SaveToDatabase();
                OnUpdate(value, originalValue);
                RaisePropertyChanged("Value");
            }
        }

        #endregion Properties 

        #region Private Methods (1) 

        private void SaveToDatabase()
        {
            if (_storage == null)
            {
                _storage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
            }

            _storage.Modify(OriginalCatalogAttributeValue);
        }

        #endregion Private Methods 
    }
}
