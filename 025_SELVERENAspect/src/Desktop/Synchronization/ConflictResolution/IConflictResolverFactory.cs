/*
 * Picks a conflict resolution strategy for one sync conflict, typed to the SqlCe database class
 * the strategy works on.
 */
using Microsoft.Synchronization.Data;

namespace SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution
{
    public interface IConflictResolverFactory
    {
        Aspect.Synchronization.ConflictResolution.IDbConflictResolutionStrategy<T>
            GetDbConflictResolutionStrategy<T>(DbSyncConflict conflict)
            where T : SELVEREN.Common.Data.SqlCe.SqlCeDatabase;
    }
}
