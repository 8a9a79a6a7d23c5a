using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// A catalog part; Key.Id of 0 marks one that has not yet been stored.
    /// </summary>
    public class CatalogFeature : Feature<CatalogFeatureType>
    {
        /// <summary>
        /// Creates a Feature from its Feature Type and unique Key.
        /// </summary>
        /// <param name="catalogFeature">The FeatureType of this Feature. Also specifies the Feature's geometry.</param>
        /// <param name="partKey">The unique Key of this Feature.</param>
        public CatalogFeature(CatalogFeatureType catalogFeature, Key partKey) : base(catalogFeature)
        {
            Key = partKey;
        }

        public void Delete(ICatalogStorage storage)
        {
            // An unsaved part, with Id 0, has nothing in storage to delete.
            if (Key.Id != 0)
                storage.Delete(this);
        }

        public void Save(ICatalogStorage storage)
        {
            // The part type is created first so the part row has a type to reference.
            if (!storage.DoesPartTypeExist(FeatureType.Name))
                FeatureType.Save(storage);

            // Adds only when unsaved; saving an already stored part changes nothing in storage.
            if (Key.Id == 0)
                storage.Add(this);
        }
    }
}
