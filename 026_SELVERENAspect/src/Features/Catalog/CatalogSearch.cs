/*
 * Carries one catalog search: the search type is fixed at construction, while the criteria and the
 * matched categories and part keys are plain settable properties with no validation.
 */
using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CatalogSearch
    {
        public CatalogSearch(CatalogSearchType searchType)
        {
            SearchType = searchType;
        }

        public CatalogSearchType SearchType { get; private set; }

        public IList<CategoryMatch> MatchingCategories { get; set; }

        public IList<Key> MatchingPartKeys { get; set; }

        public CatalogAttributeKey CatalogAttributeKey { get; set; }

        public FeatureType FeatureType { get; set; }

        public string CategoryName { get; set; }
    }
}
