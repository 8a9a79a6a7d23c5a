/*
 * Delegate signature for handlers told that an asynchronous operation completed.
 */
namespace ESRI.ArcGIS.Mobile.MobileServices
{
    public delegate void AsyncCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
}
