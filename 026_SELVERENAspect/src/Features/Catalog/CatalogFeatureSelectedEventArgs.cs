/*
 * Carries the details of a selected catalog feature: the part's key, its category attribute values
 * and extra in-field attributes. Each is set once in the constructor and is read-only to outside
 * code afterwards.
 */
namespace SELVEREN.Aspect.Features.Catalog
{
    using System.Collections.Generic;
    using DataStorage;

    public class CatalogFeatureSelectedEventArgs : System.EventArgs
    {
        public CatalogFeatureSelectedEventArgs(Key partKey,
                                               IList<CatalogAttributeValue> categoryValues,
                                               IList<InFieldAttribute> additionalInfoFields)
        {
            PartKey = partKey;
            AdditionalInfoFields = additionalInfoFields;
            CategoryValues = categoryValues;
        }

        public IList<InFieldAttribute> AdditionalInfoFields { get; private set; }
        public IList<CatalogAttributeValue> CategoryValues { get; private set; }
        public Key PartKey { get; private set; }
    }
}
