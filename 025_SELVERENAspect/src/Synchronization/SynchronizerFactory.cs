namespace SELVEREN.Aspect.Synchronization
{
    using System;

    using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
    using SELVEREN.Aspect.DataStorage.SqlCe.Project;
    using SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution;
    using SELVEREN.Aspect.Features.Catalog;
    using SELVEREN.Aspect.Projects;

    /// <summary>
    /// Factory for creating a data synchronizer between two instances of some data type.
    /// 
    /// </summary>
    public class SynchronizerFactory
    {
        ///<summary>
        /// Creates a synchronizer object for the specified data type.
        /// 
        ///</summary>
        ///
        ///<param name="item1File">The path to the first item file to Synchronize</param>
        ///<param name="item2File">The path to the second item file to Synchronize</param>
        ///<param name="conflictResolverFactory">Conflict resolver factory to be passed into the syncronizer to resolve any conflicts between the projects.</param>
        ///<typeparam name="T">The type of item to synchronize.</typeparam>
        ///
        ///<returns>An item synchronizer configured to synchronize the specified item type.</returns>
        ///
        ///<exception cref="System.NotSupportedException"></exception>
        public static ISyncOrchestrator GetItemSynchronizer<T>(string item1File, string item2File, IConflictResolverFactory conflictResolverFactory) where T : SynchableItemInfo
        {
            // Project and catalog files get different storage and synchronizer types, so T picks
            // the pair. Both storages have their connection pools opened here, before the
            // synchronizer gets them.
            if (typeof(T) == typeof(ProjectInfo))
            {
                var projectStorage1 = new SqlCeProjectStorage(item1File);
                projectStorage1.OpenConnectionPool();

                var projectStorage2 = new SqlCeProjectStorage(item2File);
                projectStorage2.OpenConnectionPool();

                // The returned synchronizer receives both storages, and nothing in this method
                // closes their pools.
                return new SqlCeProjectSynchronizer(projectStorage1, projectStorage2, new SqlCeProjectFullSyncProvisioner(), conflictResolverFactory);
            }

            // Only ProjectInfo and CatalogInfo are handled. Any other SynchableItemInfo type gets
            // past the constraint and ends in the NotSupportedException below.
            if (typeof(T) == typeof(CatalogInfo))
            {
                var catalogStorage1 = new SqlCeCatalogStorage(item1File);
                catalogStorage1.OpenConnectionPool();

                var catalogStorage2 = new SqlCeCatalogStorage(item2File);
                catalogStorage2.OpenConnectionPool();

                return new SqlCePartCatalogSynchronizer(catalogStorage1, catalogStorage2, new SqlCePartCatalogFullSyncProvisioner(), conflictResolverFactory);
            }

            // Both checks compare exact types, so a subclass of ProjectInfo or CatalogInfo also
            // ends up here.
            throw new NotSupportedException("The specified type is not supported.");
        }
    }
}
