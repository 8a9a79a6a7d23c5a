/*
 * Specializes the mobile-device item organizer for projects: it reads and writes project metadata
 * both inside SQL CE project files and in XML descriptor files, and upgrades project files. The
 * base class moves files between device and computer and hands these hooks local temporary copies,
 * so the work here happens on local disk. One XML serializer instance serves both reading and
 * writing descriptors.
 */
using System;
using System.IO;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.Common.Serialization;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Synchronization
{
    public class RemoteProjectOrganizer : RemoteSynchableItemOrganizer<ProjectInfo>
    {
        /// <summary>
        /// The device supplies the transport and the file and directory providers, so the base
        /// class's providers act on the device's file system.
        /// </summary>
        public RemoteProjectOrganizer(IMobileDevice mobileDevice)
            : base(mobileDevice.Transport, mobileDevice.FileSystem.File, mobileDevice.FileSystem.Directory)
        {
        }

        /// <summary>
        /// Adds a Basemap subfolder to the directory the base prepares, creating it only when
        /// missing, so repeated calls are harmless.
        /// </summary>
        public override string OrganizeNewItemDirectory(string projectsDirectory, Guid projectId)
        {
            var projectDir = base.OrganizeNewItemDirectory(projectsDirectory, projectId);

            // Create Basemap directory
            string basemapFolderPath = Path.Combine(projectDir, Locations.BasemapFolderName);
            if (!this.DirectoryProvider.Exists(basemapFolderPath))
            {
                this.DirectoryProvider.CreateDirectory(basemapFolderPath);
            }

            return projectDir;
        }

        protected override ProjectInfo ExtractItemInfoFromItemFile(string itemFile)
        {
            // Disposing the project at the end of the using block releases the file before the
            // caller deletes or copies it.
            using (SqlCeProject project = new SqlCeProject(itemFile))
            {
                project.Open();
                return project.Storage.GetProjectInfo();
            }
        }

        protected override ProjectInfo ExtractItemInfoFromItemInfoFile(string itemInfoFile)
        {
            // Sanitizing rewrites the file in place, which here is the base class's temporary
            // copy, so the device file keeps its original namespaces.
            Projects.ProjectInfo.Sanitize(itemInfoFile);

            // Extract information from project descriptor
            ProjectInfo projectInfo = _projectInfoSerializer.Deserialize(itemInfoFile);

            return projectInfo;
        }

        protected override ProjectVersionInfo ExtractItemVersionInfoFromItemFile(string itemFile)
        {
            using (SqlCeProject project = new SqlCeProject(itemFile))
            {
                project.Open();
                return project.GetProjectVersionInfo();
            }
        }

        /// <summary>
        /// Writes the info into the project's storage and reads it back, so the caller gets the
        /// values as stored rather than the object it passed in.
        /// </summary>
        protected override ProjectInfo InsertItemInfoIntoItemFile(string itemFile, ProjectInfo itemInfo)
        {
            using (var project = new SqlCeProject(itemFile))
            {
                project.Open();
                project.Storage.Update(itemInfo);

                var updatedInfo = project.Storage.GetProjectInfo();

                return updatedInfo;
            }
        }

        protected override void InsertItemInfoIntoItemInfoFile(string itemInfoFile, ProjectInfo projectInfo)
        {
            projectInfo.Serialize(_projectInfoSerializer, itemInfoFile);
        }

        /// <summary>
        /// Opens the storage's connection pool, deprovisions full sync, then runs Update and
        /// returns the version info read from the same storage.
        /// </summary>
        protected override ProjectVersionInfo UpgradeItem(string itemFile)
        {
            using (var project = new SqlCeProjectStorage(itemFile))
            {
                project.OpenConnectionPool();
                var fs = new SqlCeProjectFullSyncProvisioner();
                fs.Deprovision(project);
                project.Update();
                return project.GetProjectVersionInfo();
            }
        }

        private readonly XmlSerializer<ProjectInfo> _projectInfoSerializer = new XmlSerializer<ProjectInfo>(); 
    }
}
