/*
 * Chooses a sync conflict resolution strategy for a SQL CE database type. For project storage,
 * error conflicts are logged and continued, and conflicts where both sides deleted are continued.
 * Every other conflict is routed by the local change's table name to a label, data tag or part
 * strategy, while the listed settings tables and any unknown table are continued. Default hands
 * out one shared instance that is created on first use.
 */
using SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution;
using SELVEREN.Aspect.Synchronization.ConflictResolution;
using Microsoft.Synchronization.Data;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution
{
    /// <summary>
    /// Picks a conflict resolution strategy per conflict type and table. Only project storages
    /// get table-specific strategies; every other database type just continues.
    /// </summary>
    public class ConflictResolverFactory : IConflictResolverFactory
    {
        #region Singleton

        /// <summary>
        /// Created on the first read of Default and reused after that.
        /// </summary>
        private static ConflictResolverFactory _internalFactory;

        public static ConflictResolverFactory Default
        {
            get { return _internalFactory ?? (_internalFactory = new ConflictResolverFactory()); }
        }

        #endregion

        #region IConflictResolver Impl.

        public IDbConflictResolutionStrategy<T> GetDbConflictResolutionStrategy<T>(
            DbSyncConflict conflict) where T : SqlCeDatabase
        {
            // An exact type match: a subclass of SqlCeProjectStorage passed as T does not match
            // and gets the continue strategy at the end.
            if (typeof (T) == typeof (SqlCeProjectStorage))
            {
                switch (conflict.Type)
                {
                    case DbConflictType.ErrorsOccurred:
                        // The error message is logged, and then the conflict is continued like the
                        // other pass-through cases.
                        ErrorLogger.Error(conflict.ErrorMessage);
                        return new ContinueConflictResolutionStrategy<T>();

                    case DbConflictType.LocalDeleteRemoteDelete:
                        return new ContinueConflictResolutionStrategy<T>();

                    default:
                        // Routed by the local change's table name, compared case-sensitively. For
                        // example, a conflict on "DoubleDataTags" gets the data tag strategy,
                        // while "DataTags" and "ImageDataTags" are only continued.
                        switch (conflict.LocalChange.TableName)
                        {
                            case "ProjectInfo":
                            case "SymbolSettings":
                            case "PartTypes":
                            case "DataTags":
                            case "ImageDataTags":
                                return new ContinueConflictResolutionStrategy<T>();

                            case "Labels":
                                // These concrete strategies are cast with 'as'; because T was just
                                // checked to be SqlCeProjectStorage, the cast matches the interface they
                                // implement for that type.
                                return new LabelDbConflictResolutionStrategy() as IDbConflictResolutionStrategy<T>;

                            case "DateTimeDataTags":
                            case "DoubleDataTags":
                            case "IntegerDataTags":
                            case "StringDataTags":
                            case "BinaryDataTags":
                                return new DataTagDbConflictResolutionStrategy() as IDbConflictResolutionStrategy<T>;

                            case "Parts":
                                return new PartDbConflictResolutionStrategy() as IDbConflictResolutionStrategy<T>;

                            default:
                                return new ContinueConflictResolutionStrategy<T>();
                        }
                }
            }

            // Every database type other than project storage ends up here.
            return new ContinueConflictResolutionStrategy<T>();
        }

        #endregion
    }
}
