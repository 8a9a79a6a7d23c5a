namespace SELVEREN.MobileBridge.Types
{
    /// <summary>
    /// The desktop folder a custom action's file lies under.
    /// </summary>
    public enum ActionRootPathType
    {
        RunningDirectory,
        ApplicationData,
        SharedDocuments,
        UserDocuments
    }
}
