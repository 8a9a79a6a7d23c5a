/*
 * Builds one attribute view model for each catalog category of a part type, reading the categories
 * from the storage of the current catalog resolved through the application kernel. It then funnels
 * the Value changes of those children into a single AttributeValueChanged event tagged with the
 * part key. Handlers are attached to each child as it is added, and listeners subscribe to the
 * aggregate event after construction.
 */
using GalaSoft.MvvmLight;

using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.DataStorage;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{

    public class PartCatalogAttributesViewModel : ViewModelBase
    {
        private readonly ICatalogStorage _catalogStorage;
        private ObservableCollection<PartCatalogAttributeViewModel> _attributes;
        private readonly Key _partKey;

        public event EventHandler<PartCatalogAttributeValueChangedEventArgs> AttributeValueChanged;

        public PartCatalogAttributesViewModel(string partTypeName, Key partKey)
        {
            _partKey = partKey;
            // Read once here, and the categories below are loaded only in this constructor, so the
            // attribute list stays fixed for the life of this instance.
            _catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;

            this.Attributes = new ObservableCollection<PartCatalogAttributeViewModel>();

            var attributesForCatalog = _catalogStorage.GetCategories(partTypeName);
            foreach (var attr in attributesForCatalog)
            {
                PartCatalogAttributeViewModel attributeViewModel = new PartCatalogAttributeViewModel(partKey, attr.CatalogAttributeKey);
                attributeViewModel.PropertyChanged += new PropertyChangedEventHandler(this.OnAttributeViewmodelPropertyChanged);
                this.Attributes.Add(attributeViewModel);
            }
        }

        void OnAttributeViewmodelPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only Value changes are forwarded; other property notifications, and any change
            // raised while no listener is attached, are dropped.
            if ("Value".Equals(e.PropertyName) && this.AttributeValueChanged != null)
            {
                PartCatalogAttributeViewModel attrViewModel = sender as PartCatalogAttributeViewModel;
                if (attrViewModel != null)
                {
                    // The event carries the part key captured at construction, together with the
                    // changed attribute's name and its new value.
                    this.AttributeValueChanged(this, new PartCatalogAttributeValueChangedEventArgs(this._partKey, attrViewModel.Name, attrViewModel.Value));
                }
            }
        }

        public ObservableCollection<PartCatalogAttributeViewModel> Attributes
        {
            get
            {
                return this._attributes;
            }
            private set
            {
                this._attributes = value;
                RaisePropertyChanged("Attributes");
            }
        }
    }
}
