/*
 * Modes of the object browser; Nothing and CatalogList share the values of ObjectTypeMode and
 * DatabaseSelectionMode.
 */
namespace SELVEREN.Aspect.Features.Catalog
{
    public enum ObjectBrowserState
    {
        ObjectTypeMode,
        CategoryMode,
        CategoryValueMode,
        ObjectMode,
        DatabaseSelectionMode,

        // Names the programs use.
        Nothing = ObjectTypeMode,
        CatalogList = DatabaseSelectionMode,
    }
}
