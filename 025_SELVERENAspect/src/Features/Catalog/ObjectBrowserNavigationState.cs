namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// Whether the browser is navigating back.
    /// </summary>
    public enum ObjectBrowserNavigationState
    {
        None,
        Back
    }
}
