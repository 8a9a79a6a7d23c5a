/*
 * Adapts the generic synchable item organizer to projects. Item files are SqlCe project databases,
 * and each override opens, uses and disposes one of them. Info files are ProjectInfo XML, read and
 * written through one shared serializer. New project folders also get a basemap subfolder.
 */
namespace SELVEREN.Aspect.Projects
{
    #region Namespace Imports
    using System.IO;
    using SELVEREN.Aspect.DataStorage.SqlCe.Project;
    using SELVEREN.Common.Data.SqlCe;
    using SELVEREN.Common.Serialization;
    using SELVEREN.Common.Storage;
    #endregion

    public class ProjectOrganizer : SynchableItemOrganizer<ProjectInfo>
    {
        private readonly XmlSerializer<ProjectInfo> _projectInfoSerializer = new XmlSerializer<ProjectInfo>();

        public ProjectOrganizer(IFile fileProvider, IDirectory directoryProvider)
        : base(fileProvider, directoryProvider)
        {
        }

        /// <summary>
        /// Gets a path where a project item should be located.
        /// Creates it if it's not there.
        /// </summary>
        /// <param name="projectsDirectory">Directory that holds synchable items (specific to the type of synchable items)</param>
        /// <param name="projectId">The item's GUID, which should be included in it's folder</param>
        /// <returns>
        /// The full path to item's folder
        /// </returns>
        public override string OrganizeNewItemDirectory(string projectsDirectory, System.Guid projectId)
        {
            // The base call returns the item's folder. The basemap folder is then created inside
            // it only if it is missing, so calling this again for an existing project creates
            // nothing new.
            string projectFolder = base.OrganizeNewItemDirectory(projectsDirectory, projectId);

            string basemapFolder = Path.Combine(projectFolder, Locations.BasemapFolderName);
            if (!DirectoryProvider.Exists(basemapFolder))
            {
                DirectoryProvider.CreateDirectory(basemapFolder);
            }

            return projectFolder;
        }

        protected override ProjectInfo ExtractItemInfoFromItemFile(string itemFile)
        {
            // The project is opened only long enough to read its stored info, and the using block
            // disposes it even if reading throws.
            using (var project = new SqlCeProject(itemFile, null))
            {
                project.Open();
                return project.Storage.GetProjectInfo();
            }
        }

        protected override ProjectInfo ExtractItemInfoFromItemInfoFile(string itemInfoFile)
        {
            // Sanitize runs first and may rewrite the file on disk, so deserializing reads the
            // updated contents.
            ProjectInfo.Sanitize(itemInfoFile);
            return _projectInfoSerializer.Deserialize(itemInfoFile);
        }

        protected override ProjectVersionInfo ExtractItemVersionInfoFromItemFile(string itemFile)
        {
            using (var project = new SqlCeProject(itemFile, null))
            {
                project.Open();
                return project.GetProjectVersionInfo();
            }
        }

        protected override ProjectInfo InsertItemInfoIntoItemFile(string itemFile, ProjectInfo itemInfo)
        {
            using (var project = new SqlCeProject(itemFile, null))
            {
                project.Open();
                // The info is read back after the update, so the caller gets what the database
                // stored rather than the object that was passed in.
                project.Storage.Update(itemInfo);
                ProjectInfo info = project.Storage.GetProjectInfo();

                return info;
            }
        }

        protected override void InsertItemInfoIntoItemInfoFile(string itemInfoFile, ProjectInfo projectInfo)
        {
            projectInfo.Serialize(_projectInfoSerializer, itemInfoFile);
        }

        protected override ProjectVersionInfo UpgradeItem(string itemFile)
        {
            using (var project = new SqlCeProject(itemFile, null))
            {
                project.Open();
                // Update runs on the open project before the version is read, so the returned
                // version info reflects the upgrade.
                project.Update();
                return project.GetProjectVersionInfo();
            }
        }
    }
}
