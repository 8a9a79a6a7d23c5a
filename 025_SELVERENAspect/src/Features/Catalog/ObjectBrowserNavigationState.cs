namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// Whether the browser is navigating back.
    /// </summary>
    public enum ObjectBrowserNavigationState
    {
        None,
        Back,

        // Names the programs use: the browser is in a subset (category) it can go back from.
        Category = Back,
        Subset = Back,
    }
}
