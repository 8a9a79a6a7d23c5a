/*
 * Event data that pairs a catalog attribute key with the category values found for it. Both are
 * set once in the constructor and exposed read-only to handlers.
 */
using System;
using System.Collections.Generic;

namespace SELVEREN.Aspect.Features.Catalog
{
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
