/*
 * A conflict strategy that ignores both changes and the conflict type and always answers
 * ApplyAction.Continue.
 */
namespace SELVEREN.Aspect.Synchronization.ConflictResolution
{
    using System.Data;
    using SELVEREN.Common.Data.SqlCe;
    using Microsoft.Synchronization.Data;

    public class ContinueConflictResolutionStrategy<T> : IDbConflictResolutionStrategy<T>
        where T : SqlCeDatabase
    {
        /// <summary>
        /// It never returns null, although the return type is nullable.
        /// </summary>
        public ApplyAction? GetConflictResolutionAction(DataTable localChange, T localProject, DataTable remoteChange,
                                                        T remoteProject, DbConflictType conflictType)
        {
            return ApplyAction.Continue;
        }
    }
}
