/*
 * Supplies the project-specific steps that the generic item synchronization base class calls for
 * ProjectInfo items. These steps create an empty SQL CE project file, remove sync provisioning
 * from an existing file, create a new project, and report the current project schema version.
 * Every step works through the SqlCe project storage types.
 */
using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Synchronization;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.Schema;
using SELVEREN.MobileBridge.MobileDevice;

namespace SELVEREN.Aspect.Desktop.Synchronization
{
    public class ProjectSynchronizationManager : ItemSynchronizationManager<ProjectViewModel, ProjectInfo>
    {
        public ProjectSynchronizationManager(string desktopItemsDirectory, string mobileItemsDirectory, IMobileDevice mobileDevice) 
            : base(desktopItemsDirectory, mobileItemsDirectory, mobileDevice)
        {
        }

        protected override void CreateEmptyItem(string itemFile, ProjectInfo catalogInfo)
        {
            var sqlProjectCatalogCreator = new SqlCeProjectCreator();
            sqlProjectCatalogCreator.CreateEmptyProject(itemFile, catalogInfo);
        }

        /// <summary>
        /// The storage's connection pool is opened before deprovisioning, and the using block
        /// disposes the storage afterwards, even if Deprovision throws.
        /// </summary>
        protected override void DeprovisionItem(string itemFile)
        {
            using (var storage = new SqlCeProjectStorage(itemFile))
            {
                storage.OpenConnectionPool();
                var projectSyncProvisioner = new SqlCeProjectFullSyncProvisioner();
                projectSyncProvisioner.Deprovision(storage);
            }
        }

        /// <summary>
        /// Only a DatabaseException becomes false; any other exception from CreateProject
        /// propagates to the caller.
        /// </summary>
        protected override bool PerformNewItemCreation(ProjectInfo itemInfo)
        {
            try
            {
                ProjectFactory.CreateProject(itemInfo, StorageEngine.SqlCE);
                return true;
            }
            catch (DatabaseException)
            {
                return false;
            }
        }

        /// <summary>
        /// Gives the base class the schema version that this build's SQL CE project storage
        /// supports.
        /// </summary>
        protected override SchemaVersion GetCurrentItemVersion()
        {
            return SqlCeProjectStorage.CurrentVersion;
        }
    }
}
