/*
 * Wraps another catalog storage and forwards every ICatalogStorage call to it unchanged, with one
 * addition: after Update succeeds it raises CatalogInfoChanged from this wrapper. All catalog
 * state, including the DeferTimeStamp flag, lives in the wrapped instance. The file also defines
 * an event-args type that carries a category key with its list of values.
 */
namespace SELVEREN.Aspect.Features.Catalog
{
    using System;
    using System.Collections.Generic;
    using Projects;
    using Symbology;

    public class CatalogStorage : ICatalogStorage
    {
        /// <summary>
        /// The wrapped storage that holds all data; it is set once in the constructor and is never
        /// null after that.
        /// </summary>
        private readonly ICatalogStorage _internalStorage;

        /// <summary>
        /// Rejects null up front so every forwarding member can call the inner storage without its
        /// own null check.
        /// </summary>
        public CatalogStorage(ICatalogStorage internalStorage)
        {
            if (internalStorage == null)
            {
                throw new ArgumentNullException("internalStorage");
            }

            _internalStorage = internalStorage;
        }

        #region ICatalogStorage Members

        /// <summary>
        /// Fires when the catalog info changed.
        /// </summary>
        public event EventHandler<CatalogInfoChangedEventArgs> CatalogInfoChanged;
        
        /// <summary>
        /// There is no local copy: reads and writes go straight to the inner storage, so the flag
        /// is shared with anyone else using that instance.
        /// </summary>
        public bool DeferTimeStamp
        {
            get { return _internalStorage.DeferTimeStamp; }
            set { _internalStorage.DeferTimeStamp = value; }
        }

        /// <summary>
        /// The Add overloads are plain pass-throughs; validation, duplicate handling and failures
        /// are whatever the inner storage does, and none of them raises CatalogInfoChanged.
        /// </summary>
        public void Add(CatalogFeatureType featureType)
        {
            _internalStorage.Add(featureType);
        }

        public void Add(CatalogFeature part)
        {
            _internalStorage.Add(part);
        }

        public void Add(InFieldAttribute fieldAttribute)
        {
            _internalStorage.Add(fieldAttribute);
        }

        public void Add(CatalogAttribute catalogAttribute)
        {
            _internalStorage.Add(catalogAttribute);
        }

        public void Add(CatalogAttributeValue catalogAttributeValue)
        {
            _internalStorage.Add(catalogAttributeValue);
        }

        public void Add(SymbolSettings symbolSettings)
        {
            _internalStorage.Add(symbolSettings);
        }

        /// <summary>
        /// The Delete overloads likewise only forward, and any exception from the inner storage
        /// reaches the caller unchanged.
        /// </summary>
        public void Delete(CatalogFeatureType featureType)
        {
            _internalStorage.Delete(featureType);
        }

        public void Delete(CatalogFeature part)
        {
            _internalStorage.Delete(part);
        }

        public void Delete(InFieldAttribute inFieldAttribute)
        {
            _internalStorage.Delete(inFieldAttribute);
        }

        public void Delete(CatalogAttribute catalogAttribute)
        {
            _internalStorage.Delete(catalogAttribute);
        }

        public void Delete(CatalogAttributeValue catalogAttributeValue)
        {
            _internalStorage.Delete(catalogAttributeValue);
        }

        public void Delete(SymbolSettings symbolSettings)
        {
            _internalStorage.Delete(symbolSettings);
        }

        /// <summary>
        /// The existence checks return the inner storage's answer directly with no caching, so each
        /// call reaches the inner storage.
        /// </summary>
        public bool DoesAdditionalInfoFieldExist(string partTypeName, string additionalInfoFieldName)
        {
            return _internalStorage.DoesAdditionalInfoFieldExist(partTypeName, additionalInfoFieldName);
        }

        public bool DoesCategoryExist(CatalogAttributeKey catalogAttribute)
        {
            return _internalStorage.DoesCategoryExist(catalogAttribute);
        }

        public bool DoesCategoryValueExist(DataStorage.Key partKey, CatalogAttributeKey catalogAttributeKey)
        {
            return _internalStorage.DoesCategoryValueExist(partKey, catalogAttributeKey);
        }

        public bool DoesPartTypeExist(string partTypeName)
        {
            return _internalStorage.DoesPartTypeExist(partTypeName);
        }

        public IList<InFieldAttribute> GetAdditionalInfoFields(string partTypeName)
        {
            return _internalStorage.GetAdditionalInfoFields(partTypeName);
        }

        public IList<string> GetAvailableCategoryValues(CatalogAttributeKey catalogAttributeKey)
        {
            return _internalStorage.GetAvailableCategoryValues(catalogAttributeKey);
        }

        /// <summary>
        /// Differs from the previous overload only by passing partKeys on; how that list narrows
        /// the result is decided by the inner storage.
        /// </summary>
        public IList<string> GetAvailableCategoryValues(CatalogAttributeKey catalogAttributeKey, IList<DataStorage.Key> partKeys)
        {
            return _internalStorage.GetAvailableCategoryValues(catalogAttributeKey, partKeys);
        }

        public Guid GetCatalogId()
        {
            return _internalStorage.GetCatalogId();
        }

        public CatalogInfo GetCatalogInfo()
        {
            return _internalStorage.GetCatalogInfo();
        }

        public IList<CatalogAttribute> GetCategories(string partTypeName)
        {
            return _internalStorage.GetCategories(partTypeName);
        }

        public CatalogAttribute GetCategory(CatalogAttributeKey catalogAttributeKey)
        {
            return _internalStorage.GetCategory(catalogAttributeKey);
        }

        public CatalogAttributeValue GetCategoryValue(DataStorage.Key partKey, CatalogAttributeKey catalogAttributeKey)
        {
            return _internalStorage.GetCategoryValue(partKey, catalogAttributeKey);
        }

        public IList<CatalogAttributeValue> GetCategoryValues(DataStorage.Key partKey)
        {
            return _internalStorage.GetCategoryValues(partKey);
        }

        /// <summary>
        /// Nullable, so callers must handle the case where the inner storage reports no timestamp.
        /// </summary>
        public DateTime? GetLastUpdateTimeStamp()
        {
            return _internalStorage.GetLastUpdateTimeStamp();
        }

        public IList<CatalogFeatureType> GetListOfPartTypes()
        {
            return _internalStorage.GetListOfPartTypes();
        }

        public IList<DataStorage.Key> GetListOfParts(string partTypeName)
        {
            return _internalStorage.GetListOfParts(partTypeName);
        }

        public IList<DataStorage.Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value)
        {
            return _internalStorage.GetMatchingParts(catalogAttributeKey, value);
        }

        /// <summary>
        /// Same as the overload above, with a partKeys list forwarded unchanged.
        /// </summary>
        public IList<DataStorage.Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value, IList<DataStorage.Key> partKeys)
        {
            return _internalStorage.GetMatchingParts(catalogAttributeKey, value, partKeys);
        }

        public CatalogFeature GetPart(DataStorage.Key partKey)
        {
            return _internalStorage.GetPart(partKey);
        }

        public CatalogFeatureType GetPartType(string partTypeName)
        {
            return _internalStorage.GetPartType(partTypeName);
        }

        /// <summary>
        /// All three arguments are forwarded as given; this wrapper neither copies nor filters the
        /// exclusion list.
        /// </summary>
        public IList<CatalogAttributeKey> GetRemainingCategories(string partTypeName, IList<DataStorage.Key> partKeys, IList<CatalogAttributeKey> categoriesToExclude)
        {
            return _internalStorage.GetRemainingCategories(partTypeName, partKeys, categoriesToExclude);
        }

        public IList<string> GetSelectableValues(string partTypeName, string fieldName)
        {
            return _internalStorage.GetSelectableValues(partTypeName, fieldName);
        }

        public SymbolSettings GetSymbolSettings(DataStorage.Key symbolSettingsKey)
        {
            return _internalStorage.GetSymbolSettings(symbolSettingsKey);
        }

        /// <summary>
        /// There is no CatalogInfo overload of Modify; catalog info changes go through Update, the
        /// only member that raises the event.
        /// </summary>
        public void Modify(CatalogFeatureType catalogFeatureType)
        {
            _internalStorage.Modify(catalogFeatureType);
        }

        public void Modify(CatalogAttributeValue catalogAttributeValue)
        {
            _internalStorage.Modify(catalogAttributeValue);
        }

        public void Modify(SymbolSettings symbolSettings)
        {
            _internalStorage.Modify(symbolSettings);
        }

        public void RemoveSelectableValues(string partTypeName, string fieldName)
        {
            _internalStorage.RemoveSelectableValues(partTypeName, fieldName);
        }

        public void SetSelectableValues(string partTypeName, string fieldName, IList<string> values)
        {
            _internalStorage.SetSelectableValues(partTypeName, fieldName, values);
        }

        /// <summary>
        /// The inner Update runs first, so handlers see the stored state, and if it throws the
        /// event is not raised. Changes made on the inner storage directly raise nothing here,
        /// because this wrapper does not subscribe to the inner storage's own event.
        /// </summary>
        public void Update(CatalogInfo catalogInfo)
        {
            _internalStorage.Update(catalogInfo);
            RaiseCatalogInfoChanged(new CatalogInfoChangedEventArgs(catalogInfo));
        }

        #endregion

        /// <summary>
        /// Copies the delegate to a local so a handler unsubscribing between the null check and the
        /// call cannot cause a NullReferenceException. Handlers run synchronously on the caller's
        /// thread, and an exception from one stops later handlers and surfaces from Update.
        /// </summary>
        protected void RaiseCatalogInfoChanged(CatalogInfoChangedEventArgs args)
        {
            var handler = CatalogInfoChanged;
            if (handler != null)
            {
                handler(this, args);
            }
        }
    }

    /// <summary>
    /// Event data pairing a category key with its values; both are set once in the constructor, and
    /// the list is kept by reference, so later changes to it are visible to readers.
    /// </summary>
    public class CategoryValuesFoundEventArgs : EventArgs
    {
        public CategoryValuesFoundEventArgs(CatalogAttributeKey catalogAttributeKey, IList<string> categoryValues)
        {
            CategoryValues = categoryValues;
            CatalogAttributeKey = catalogAttributeKey;
        }

        public CatalogAttributeKey CatalogAttributeKey { get; private set; }
        public IList<string> CategoryValues { get; private set; }
    }
}
