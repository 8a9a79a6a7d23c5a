namespace SELVEREN.Common.Updates
{
    /// <summary>
    /// How far a licence may move up from the running version.
    /// </summary>
    public enum AllowedUpgradeLevel
    {
        /// <summary>Same major and minor version.</summary>
        Patch = 0,
        /// <summary>Same major version.</summary>
        Minor,
        /// <summary>Any newer version.</summary>
        Major,
    }
}
