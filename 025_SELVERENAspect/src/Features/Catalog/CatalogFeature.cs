using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CatalogFeature : Feature<CatalogFeatureType>
    {
        /// <summary>
        /// The key passed in decides whether Save adds the feature and whether Delete removes it.
        /// </summary>
        public CatalogFeature(CatalogFeatureType catalogFeature, Key partKey) :
            base(catalogFeature)
        {
            Key = partKey;
        }

        public void Delete(ICatalogStorage storage)
        {
            // Only delete this feature if it has already been assigned a Key.
            // Saving this instance to the repository will cause this instance to be assigned a Key.
            if (Key.Id != 0)
            {
                storage.Delete(this);
            }
        }

        public void Save(ICatalogStorage storage)
        {
            // If the part type has not been stored yet, store it.
            if (!storage.DoesPartTypeExist(FeatureType.Name))
            {
                FeatureType.Save(storage);
            }
            
            // If this instance has not been assigned a Key, then we have not stored it yet. Store it.
            if (Key.Id == 0)
            {
                storage.Add(this);
            }
        }
    }
}
