/*
 * Keeps the list of projects found on disk and at most one open project. Setting ProjectPath
 * rebuilds the enumerator. UsableProjects and ExistingProjects stay null until RefreshProjects
 * runs, and HasProject and LoadProject(Guid) read UsableProjects. Opening a project disposes the
 * previous one first. Disposing the manager disposes the current project.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SELVEREN.Common.Data;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Projects
{
    public class ProjectManager : IDisposable
    {
        private SELVEREN.Aspect.DataStorage.SqlCe.Project.SqlCeProjectEnumerator _projectEnumerator;
        private string _projectPath;

        public ProjectManager()
        {
            this.ProjectPath = Locations.ActiveProjectDirectory;
        }

        public string ProjectPath
        {
            get { return _projectPath; }
            set
            {
                _projectPath = value;
                // Changing the path does not refresh the project lists; call RefreshProjects
                // afterwards.
                _projectEnumerator = new SELVEREN.Aspect.DataStorage.SqlCe.Project.SqlCeProjectEnumerator(_projectPath, new FileEx(), new DirectoryEx());
            }
        }

		/// <summary>
		/// holds the projects that can be accessed with the current version of the application.
		/// </summary>
        public IList<ProjectInfo> UsableProjects { get; private set; }

		/// <summary>
		/// Holds the existing projects.  
		/// </summary>
        public IList<ProjectInfo> ExistingProjects { get; private set; }

        public IDataContainer<ProjectStorage> CurrentProject { get; private set; }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        public bool HasProject(Guid projectId)
        {
            // This only searches UsableProjects, so a project that exists but has another version
            // returns false.
            return UsableProjects.FirstOrDefault(pi => pi.Id == projectId) != null;
        }

        public void LoadProject(IDataContainer<ProjectStorage> project)
        {
            if (this.CurrentProject != null)
            {
                this.CurrentProject.Dispose();
                this.CurrentProject = null;
            }

            // The project is stored before Open, so if Open throws the manager still holds it and
            // disposes it on the next unload, load or Dispose.
            CurrentProject = project;
            project.Open();
        }

        public void LoadProject(Guid projectId)
        {
            ProjectInfo projInfo = UsableProjects.FirstOrDefault(ci => ci.Id == projectId);
            if (projInfo == null)
            {
                throw new InvalidOperationException("The id does not belong to an existing project.");
            }

            var proj = ProjectFactory.GetProject(projInfo, StorageEngine.SqlCe);
            this.LoadProject(proj);
        }

        public void RefreshProjects()
        {
            var projects = _projectEnumerator.EnumerateItems();
            // The lists are replaced, not cleared, so a list a caller took earlier keeps its old
            // contents.
            this.ExistingProjects = new List<ProjectInfo>();
            this.UsableProjects = new List<ProjectInfo>();
            foreach (var kvPair in projects)
            {
                this.ExistingProjects.Add(kvPair.Key);
                // A project is usable only when its version equals the current SqlCe storage
                // version exactly. Both older and newer versions stay in ExistingProjects only.
                if (kvPair.Value.ProjectVersion == DataStorage.SqlCe.Project.SqlCeProjectStorage.CurrentVersion)
                {
                    this.UsableProjects.Add(kvPair.Key);
                }
            }
        }

        public void UnloadCurrentProject()
        {
            if (this.CurrentProject != null)
            {
                this.CurrentProject.Dispose();
                this.CurrentProject = null;
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.CurrentProject != null)
                {
                    this.CurrentProject.Dispose();
                    this.CurrentProject = null;
                }
            }
        }
    }
}
