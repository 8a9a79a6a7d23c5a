/*
 * Project counterpart of the catalog organizer: each override opens a SqlCeProject on the item
 * file for one read, write or upgrade, and disposes it before returning. It also adds a Basemap
 * subfolder to each new project directory and sanitizes project info files on disk before
 * deserializing them.
 */
using System;
using System.IO;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Projects
{
    public class ProjectOrganizer : SynchableItemOrganizer<ProjectInfo>
    {
        private readonly XmlSerializer<ProjectInfo> _projectInfoSerializer = new XmlSerializer<ProjectInfo>();

        public ProjectOrganizer(IFile fileProvider, IDirectory directoryProvider)
            : base(fileProvider, directoryProvider)
        {
        }

        /// <summary>
        /// Builds on the base directory layout. The Basemap folder is created only when it is
        /// absent, so calling this again on an existing project leaves the folder as it is.
        /// </summary>
        public override string OrganizeNewItemDirectory(string projectsDirectory, Guid projectId)
        {
            var basePath = base.OrganizeNewItemDirectory(projectsDirectory, projectId);

            // Setup the project to allow for a Basemap folder as well
            var basemapPath = Path.Combine(basePath, Locations.BasemapFolderName);
            if (!DirectoryProvider.Exists(basemapPath))
            {
                DirectoryProvider.CreateDirectory(basemapPath);
            }

            return basePath;
        }

        protected override ProjectInfo ExtractItemInfoFromItemFile(string itemFile)
        {            
            using (var project = new SqlCeProject(itemFile))
            {
                project.Open();
                return project.Storage.GetProjectInfo();
            }
        }

        protected override ProjectInfo ExtractItemInfoFromItemInfoFile(string itemInfoFile)
        {
            // This may rewrite the info file in place before it is deserialized.
            ProjectInfo.Sanitize(itemInfoFile);

            return _projectInfoSerializer.Deserialize(itemInfoFile);
        }

        protected override ProjectVersionInfo ExtractItemVersionInfoFromItemFile(string itemFile)
        {
            using (var project = new SqlCeProject(itemFile))
            {
                project.Open();
                return project.GetProjectVersionInfo();
            }
        }

        protected override ProjectInfo InsertItemInfoIntoItemFile(string itemFile, ProjectInfo itemInfo)
        {
            using (var project = new SqlCeProject(itemFile))
            {
                project.Open();
                // The returned info is read back from storage after the update rather than echoing
                // the argument.
                project.Storage.Update(itemInfo);
                var info = project.Storage.GetProjectInfo();
                return info;
            }
        }

        protected override void InsertItemInfoIntoItemInfoFile(string itemInfoFile, ProjectInfo projectInfo)
        {
            projectInfo.Serialize(_projectInfoSerializer, itemInfoFile);
        }

        protected override ProjectVersionInfo UpgradeItem(string itemFile)
        {
            using (var project = new SqlCeProject(itemFile))
            {
                project.Open();
                // Update runs before the version is read, so the returned version is the one after
                // the upgrade.
                project.Update();
                return project.GetProjectVersionInfo();
            }
        }
    }
}
