using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Common;

namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// A search for categories and the parts that are attached to them.
    /// </summary>
    public class CatalogSearch
    {
        /// <summary>
        /// Initializes a new instance of the CatalogSearch class.
        /// </summary>
        /// <param name="searchType">The type of search to perform.</param>
        public CatalogSearch(CatalogSearchType searchType)
        {
            // SearchType is fixed for the life of the search; the other criteria are settable and
            // may stay null.
            SearchType = searchType;
        }

        /// <summary>
        /// The type of search to perform (for categories, attributes, or both).
        /// </summary>
        public CatalogSearchType SearchType { get; private set; }

        /// <summary>
        /// Categories that match the search (leave null to search all categories).
        /// </summary>
        public IList<CategoryMatch> MatchingCategories { get; set; }

        /// <summary>
        /// Part keys that match the search. If this is null, all parts will be allowed.
        /// </summary>
        public IList<Key> MatchingPartKeys { get; set; }

        /// <summary>
        /// The attribute table that other attributes belong to when searching by attribute.
        /// </summary>
        public CatalogAttributeKey CatalogAttributeKey { get; set; }
        
        /// <summary>
        /// The feature type the catalog search is being done against. This is so that the
        /// correct category children can be found.
        /// </summary>
        public FeatureType FeatureType { get; set; }

        /// <summary>
        /// The name of the category to filter to.
        /// </summary>
        public string CategoryName { get; set; }
    }
}
