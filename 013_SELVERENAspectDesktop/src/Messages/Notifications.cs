/*
 * Supplies the keys that view models compare against the text of a NotificationMessage.
 */
namespace SELVEREN.Aspect.Desktop.Messages
{
    public static class Notifications
    {
        /// <summary>
        /// Each GUID-based key is generated once when the class is first used, so its value differs
        /// between runs and only matches within one process.
        /// </summary>
        public static readonly string Reload = System.Guid.NewGuid().ToString();
        public static readonly string ConfirmShutdown = System.Guid.NewGuid().ToString();
        public static readonly string NotifyShutdown = System.Guid.NewGuid().ToString();
        public static readonly string NotifyUser = System.Guid.NewGuid().ToString();
        public static readonly string ActivationReady = System.Guid.NewGuid().ToString();
        public static readonly string RefreshDevice = System.Guid.NewGuid().ToString();
        /// <summary>
        /// Unlike the other keys, this one is a fixed literal and stays the same across runs.
        /// </summary>
        public static readonly string GraphicRightClick = "GraphicRightClick";
        public static readonly string UpdateLocation = System.Guid.NewGuid().ToString();
    }
}
