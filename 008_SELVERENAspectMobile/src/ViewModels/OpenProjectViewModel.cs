/*
 * Supplies a form with the locally stored projects and records which project the user picks. The
 * constructor checks its dependencies and loads only the projects whose storage version equals the
 * current SQL CE project storage version, sorted by name. Calling SortProjects with no argument
 * moves through four orders in turn. Each sort reorders the same list in place and raises a change
 * notification for Projects. OpenProject stores the chosen project and closes the form, while
 * CancelForm clears the selection before closing.
 */
using System;
using System.Collections.Generic;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.MvvmLight.CF.Extra;
using SELVEREN.MvvmLight.CF.Extra.Binding;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    public class OpenProjectViewModel : BindingFormViewModel
    {
        private readonly CatalogManager _catalogManager;
        private readonly ProjectManager _projectManager;
        private readonly IUserPrompter _prompter;

        private ProjectSortOrder _currentSortOrder;
        private ICommand _openProjectCommand;
        private List<ProjectInfo> _projects;

        public OpenProjectViewModel(IUserPrompter prompter, ProjectManager projectManager, CatalogManager catalogManager)
        {
            if (prompter == null) throw new ArgumentNullException("prompter");
            if (projectManager == null) throw new ArgumentNullException("projectManager");
            if (catalogManager == null) throw new ArgumentNullException("catalogManager");

            _prompter = prompter;
            _projectManager = projectManager;
            _catalogManager = catalogManager;

            LoadExistingProjects();
        }

        public ICommand OpenProjectCommand
        {
            // Created on first access and reused after that.
            get { return _openProjectCommand ?? (_openProjectCommand = new RelayCommand<ProjectInfo>(OpenProject)); }
        }

        public IList<ProjectInfo> Projects
        {
            get { return _projects; }
        }

        /// <summary>
        /// Null until OpenProject runs, and reset to null by CancelForm.
        /// </summary>
        public ProjectInfo SelectedProjectInfo { get; private set; }

        #region Command Methods

        public override void CancelForm()
        {
            SelectedProjectInfo = null;
            base.CancelForm();
        }

        public void OpenProject(ProjectInfo projectInfo)
        {
            // The argument is stored as is, with no null check, before the form closes.
            SelectedProjectInfo = projectInfo;
            CloseForm();
        }

        public void SortProjects()
        {
            // Cycles from name ascending to name descending, then date ascending, then date
            // descending, and back to name ascending; any other current value restarts at name
            // ascending.
            if (_currentSortOrder == ProjectSortOrder.AlphabeticalAscending)
                SortProjects(ProjectSortOrder.AlphabeticalDescending);
            else if (_currentSortOrder == ProjectSortOrder.AlphabeticalDescending)
                SortProjects(ProjectSortOrder.DateAscending);
            else if (_currentSortOrder == ProjectSortOrder.DateAscending)
                SortProjects(ProjectSortOrder.DateDescending);
            else
                SortProjects(ProjectSortOrder.AlphabeticalAscending);
        }

        #endregion

        #region Private Methods

        private void LoadExistingProjects()
        {
            var projectData = ProjectFactory.FindLocalProjects();
            _projects = new List<ProjectInfo>();
            foreach (var projectInfoPair in projectData)
            {
                // Each pair's key is the project and its value carries the storage version;
                // projects saved with any other version are left out.
                if (projectInfoPair.Value.ProjectVersion == Aspect.DataStorage.SqlCe.Project.SqlCeProjectStorage.CurrentVersion)
                    _projects.Add(projectInfoPair.Key);
            }
            // Ordinal comparison orders by character code, so it is case-sensitive and "Zeta"
            // sorts before "alpha".
            _projects.Sort((a, b) => string.CompareOrdinal(a.Name, b.Name));
            // Recording the initial order makes the first call to SortProjects() switch to name
            // descending.
            _currentSortOrder = ProjectSortOrder.AlphabeticalAscending;
            RaisePropertyChanged("Projects");
        }

        private void SortProjects(ProjectSortOrder sortOrder)
        {
            // Asking for the order already in effect does nothing, not even a notification.
            if (_currentSortOrder == sortOrder) return;

            switch (sortOrder)
            {
                case ProjectSortOrder.AlphabeticalAscending:
                    _projects.Sort((a, b) => string.CompareOrdinal(a.Name, b.Name));
                    break;
                case ProjectSortOrder.AlphabeticalDescending:
                    // Swapping the parameter names reverses the comparison, which gives a
                    // descending sort.
                    _projects.Sort((b, a) => string.CompareOrdinal(a.Name, b.Name)); // swap here for descending
                    break;
                case ProjectSortOrder.DateAscending:
                    _projects.Sort((a, b) => a.CreationDate.CompareTo(b.CreationDate));
                    break;
                case ProjectSortOrder.DateDescending:
                    _projects.Sort((b, a) => a.CreationDate.CompareTo(b.CreationDate)); // swap here for descending
                    break;
            }

            _currentSortOrder = sortOrder;
            // The list instance is unchanged, so the notification is what tells bound views to
            // refresh.
            RaisePropertyChanged("Projects");
        }

        #endregion
    }
}
