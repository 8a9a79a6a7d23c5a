using System.Collections.Generic;
using System.Linq;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Projects
{
    /// <summary>
    /// Lists the project databases in a directory and holds at most one open project, which it
    /// disposes.
    /// </summary>
    public class ProjectManager : System.IDisposable
    {
        private SqlCeProjectEnumerator _projectEnumerator;
        private string _projectPath;

        public ProjectManager() {
            ProjectPath = Locations.ActiveProjectDirectory;
        }

        public string ProjectPath {
            get { return _projectPath; }
            set {
                _projectPath = value;
                // Setting the path replaces the enumerator but leaves both project lists as they
                // were. Call RefreshProjects to list the new directory.
                _projectEnumerator = new SqlCeProjectEnumerator(_projectPath, new FileEx(), new DirectoryEx());
            }
        }

        /// <summary>
        /// Null until RefreshProjects first runs. Before then, HasProject and LoadProject(Guid)
        /// throw ArgumentNullException from FirstOrDefault.
        /// </summary>
        public IList<ProjectInfo> UsableProjects { get; private set; }
        public IList<ProjectInfo> ExistingProjects { get; private set; }
        public IDataContainer<ProjectStorage> CurrentProject { get; private set; }

        /// <summary>
        /// Determines whether a project already exists locally.
        /// </summary>
        /// <param name="projectId">The id of the project to check for.</param>
        /// <returns>True if the project exists; otherwise false.</returns>
        public bool HasProject(System.Guid projectId) {
            // This checks only usable projects, so a project on disk with a different version
            // reports false.
            return UsableProjects.FirstOrDefault(pi => pi.Id == projectId) != null;
        }

        /// <summary>
        /// Loads and opens a project.
        /// </summary>
        /// <param name="project">The project container to load.</param>
        public void LoadProject(IDataContainer<ProjectStorage> project) {
            // The previous project is disposed before the new one is assigned. If Open throws,
            // CurrentProject still refers to the unopened container.
            if (CurrentProject != null) {
                CurrentProject.Dispose();
                CurrentProject = null;
            }

            CurrentProject = project;
            project.Open();
        }

        /// <summary>
        /// Loads a compatible project on the device.
        /// </summary>
        /// <param name="projectId">The id of the project to load.</param>
        /// <exception cref="System.InvalidOperationException">The project does not exist on the device.</exception>
        public void LoadProject(System.Guid projectId) {
            // Only projects whose version matches the current storage version can be loaded by id.
            ProjectInfo info = UsableProjects.FirstOrDefault(ci => ci.Id == projectId);
            if (info == null)
                throw new System.InvalidOperationException("The id does not belong to an existing project.");
            IDataContainer<ProjectStorage> project = ProjectFactory.GetProject(info, StorageEngine.SqlCe);
            LoadProject(project);
        }

        /// <summary>
        /// Updates the existing and usable projects stored in the project manager.
        /// </summary>
        public void RefreshProjects() {
            Dictionary<ProjectInfo, ProjectVersionInfo> infos = _projectEnumerator.EnumerateItems();
            // New lists are built on each call, so lists that callers already hold keep their old
            // contents.
            ExistingProjects = new List<ProjectInfo>();
            UsableProjects = new List<ProjectInfo>();
            foreach (KeyValuePair<ProjectInfo, ProjectVersionInfo> pair in infos) {
                ExistingProjects.Add(pair.Key);

                // Only an exact version match is usable. Older and newer projects both appear only
                // in ExistingProjects.
                if (pair.Value.ProjectVersion == SqlCeProjectStorage.CurrentVersion)
                    UsableProjects.Add(pair.Key);
            }
        }

        /// <summary>
        /// Unloads the current project if one is loaded.
        /// </summary>
        public void UnloadCurrentProject() {
            if (CurrentProject != null) {
                CurrentProject.Dispose();
                CurrentProject = null;
            }
        }

        #region IDisposable
        /// <summary>
        /// There is no finalizer, so a call with disposing false does nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (disposing && CurrentProject != null) {
                CurrentProject.Dispose();
                CurrentProject = null;
            }
        }

        public void Dispose() {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }
        #endregion

    }
}
