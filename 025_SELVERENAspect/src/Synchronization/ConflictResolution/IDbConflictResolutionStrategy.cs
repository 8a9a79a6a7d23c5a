namespace SELVEREN.Aspect.Synchronization.ConflictResolution
{
    using System.Data;
    using SELVEREN.Common.Data.SqlCe;
    using Microsoft.Synchronization.Data;

    /// <summary>
    /// Decides how one sync conflict is resolved; no action (null) cancels the sync.
    /// </summary>
    public interface IDbConflictResolutionStrategy<T>
        where T : SqlCeDatabase
    {
        ApplyAction? GetConflictResolutionAction(DataTable localChange, T localProject, DataTable remoteChange,
                                                 T remoteProject, DbConflictType conflictType);
    }
}
