/*
 * Event data carrying a single catalog attribute, fixed at construction; a null attribute is
 * accepted as is.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class PartTypeCatalogAttributeEventArgs : System.EventArgs
    {
        public PartTypeCatalogAttributeEventArgs(SELVEREN.Aspect.Features.Catalog.CatalogAttribute catalogAttribute)
        {
            CatalogAttribute = catalogAttribute;
        }

        public SELVEREN.Aspect.Features.Catalog.CatalogAttribute CatalogAttribute { get; private set; }
    }
}
