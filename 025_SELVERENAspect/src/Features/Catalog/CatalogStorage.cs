/*
 * Wraps another ICatalogStorage and forwards every catalog query, add, delete, modify and
 * selectable-value call to it unchanged. Its only added behaviour is in Update, which raises this
 * wrapper's own CatalogInfoChanged event after the inner storage has stored the new CatalogInfo.
 */
using System;
using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CatalogStorage: ICatalogStorage
    {
        /// <summary>
        /// Required and fixed at construction, so no member needs to check it for null.
        /// </summary>
        private readonly ICatalogStorage _internalStorage;

        public CatalogStorage(ICatalogStorage internalStorage)
        {
            if (internalStorage == null)
            {
                throw new ArgumentNullException("internalStorage");
            }
            _internalStorage = internalStorage;
        }

        #region Implementation of ICatalogStorage
        /// <summary>
        /// Raised only by this wrapper's Update. Changes made by calling the inner storage directly
        /// are not reported here, and neither is the inner storage's own event.
        /// </summary>
        public event EventHandler<CatalogInfoChangedEventArgs> CatalogInfoChanged;

        /// <summary>
        /// Kept on the inner storage, so the setting is shared with anyone else using that
        /// instance.
        /// </summary>
        public bool DeferTimeStamp
        {
            get
            {
                return _internalStorage.DeferTimeStamp;
            }
            set
            {
                _internalStorage.DeferTimeStamp = value;
            }
        }

        /// <summary>
        /// The Add, Delete and Modify methods add nothing of their own: exceptions from the inner
        /// storage reach the caller unchanged, and none of these methods raises CatalogInfoChanged.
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
        /// Queries return the inner storage's results as they are, including whatever it gives for
        /// names or keys it does not know.
        /// </summary>
        public bool DoesAdditionalInfoFieldExist(string partTypeName, string additionalInfoFieldName)
        {
            return _internalStorage.DoesAdditionalInfoFieldExist(partTypeName, additionalInfoFieldName);
        }

        public bool DoesCategoryExist(CatalogAttributeKey catalogAttribute)
        {
            return _internalStorage.DoesCategoryExist(catalogAttribute);
        }

        public bool DoesCategoryValueExist(Key partKey, CatalogAttributeKey catalogAttributeKey)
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

        public IList<string> GetAvailableCategoryValues(CatalogAttributeKey catalogAttributeKey, IList<Key> partKeys)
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

        public CatalogAttributeValue GetCategoryValue(Key partKey, CatalogAttributeKey catalogAttributeKey)
        {
            return _internalStorage.GetCategoryValue(partKey, catalogAttributeKey);
        }

        public IList<CatalogAttributeValue> GetCategoryValues(Key partKey)
        {
            return _internalStorage.GetCategoryValues(partKey);
        }

        /// <summary>
        /// A null timestamp from the inner storage is passed on as is.
        /// </summary>
        public DateTime? GetLastUpdateTimeStamp()
        {
            return _internalStorage.GetLastUpdateTimeStamp();
        }
 
        public IList<CatalogFeatureType> GetListOfPartTypes()
        {
            return _internalStorage.GetListOfPartTypes();
        }

        public IList<Key> GetListOfParts(string partTypeName)
        {
            return _internalStorage.GetListOfParts(partTypeName);
        }

        public IList<Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value)
        {
            return _internalStorage.GetMatchingParts(catalogAttributeKey, value);
        }

        public IList<Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value, IList<Key> partKeys)
        {
            return _internalStorage.GetMatchingParts(catalogAttributeKey, value, partKeys);
        }

        public CatalogFeature GetPart(Key partKey)
        {
            return _internalStorage.GetPart(partKey);
        }

        public CatalogFeatureType GetPartType(string partTypeName)
        {
            return _internalStorage.GetPartType(partTypeName);
        }

        public IList<CatalogAttributeKey> GetRemainingCategories(string partTypeName, IList<Key> partKeys, IList<CatalogAttributeKey> categoriesToExclude)
        {
            return _internalStorage.GetRemainingCategories(partTypeName, partKeys, categoriesToExclude);
        }

        public IList<string> GetSelectableValues(string partTypeName, string fieldName)
        {
            return _internalStorage.GetSelectableValues(partTypeName, fieldName);
        }

        public SymbolSettings GetSymbolSettings(Key symbolSettingsKey)
        {
            return _internalStorage.GetSymbolSettings(symbolSettingsKey);
        }
 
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
        /// The event is raised only after the inner Update returns, so if that call throws, no
        /// notification is sent. Subscribers receive the same CatalogInfo object that was passed
        /// in.
        /// </summary>
        public void Update(CatalogInfo catalogInfo)
        {
            _internalStorage.Update(catalogInfo);
            RaiseCatalogInfoChanged(new CatalogInfoChangedEventArgs(catalogInfo));
        }
        #endregion
        #region RaiseEvents
        /// <summary>
        /// Protected, so derived classes can raise the event for changes they make themselves.
        /// </summary>
        protected void RaiseCatalogInfoChanged(CatalogInfoChangedEventArgs args)
        {
            // Copied to a local first, so a handler removed on another thread between the check
            // and the call cannot cause a null invocation.
            EventHandler<CatalogInfoChangedEventArgs> catalogInfoChangedEvent = CatalogInfoChanged;
            if (catalogInfoChangedEvent != null)
            {
                catalogInfoChangedEvent(this, args);
            }
        }
        #endregion
    }
}
