namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// 
    /// </summary>
    public interface IFeatureActionPage
    {
        /// <summary>
        /// 
        /// </summary>
        bool AllowAttributeEditing { get; }

        /// <summary>
        /// 
        /// </summary>
        FeatureCollection<Feature> Features { get; }

        /// <summary>
        /// 
        /// </summary>
        void NotifySelectedFeatureDeleted();

        /// <summary>
        /// 
        /// </summary>
        /// <param name="actionType"></param>
        /// <returns></returns>
        bool SupportsSystemFeatureAction(SystemFeatureActionType actionType);

        /// <summary>
        /// 
        /// </summary>
        void NotifySelectedFeatureRemoved();

        /// <summary>
        /// 
        /// </summary>
        void BrowseOnMap();

        /// <summary>
        /// 
        /// </summary>
        void NotifyCancelledEditsOnSelectedFeature();
    }
}
