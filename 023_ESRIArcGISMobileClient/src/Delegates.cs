namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// Called when credentials are required.
    /// </summary>
    /// <param name="credentialsType">The kind of credentials required</param>
    /// <param name="state">Additional information for the request</param>
    /// <returns>The credentials</returns>
    public delegate object CredentialsRequiredCallback(CredentialsType credentialsType, object state);

    /// <summary>
    /// Performs an action on a feature shown by a page.
    /// </summary>
    /// <param name="feature">The feature</param>
    /// <param name="page">The page showing the feature</param>
    public delegate void FeatureActionDelegate(Feature feature, IFeatureActionPage page);

    /// <summary>
    /// Performs a simple action.
    /// </summary>
    public delegate void SimpleActionDelegate();
}
