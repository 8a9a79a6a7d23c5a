/*
 * Names what a catalog search looks for: categories, category values or parts.
 */
namespace SELVEREN.Aspect.Features.Catalog
{
    public enum CatalogSearchType
    {
        Categories,
        CategoryValues,
        Part
    }
}
