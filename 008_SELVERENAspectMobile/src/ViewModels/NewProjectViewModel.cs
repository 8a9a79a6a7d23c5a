using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Exceptions;
using SELVEREN.Aspect.Projects;
using SELVEREN.MvvmLight.CF.Extra;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using SELVEREN.Aspect.Properties;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    /// <summary>
    ///   Provides a view model for creating a new project.
    /// </summary>
    public class NewProjectViewModel : BindingFormViewModel, System.ComponentModel.IDataErrorInfo
    {
        /// <summary>
        ///   Provides a manager that handles projects.
        /// </summary>
        private readonly ProjectManager _projectManager;

        /// <summary>
        ///   Provides the user prompter.
        /// </summary>
        private readonly IUserPrompter _prompter;

        /// <summary>
        ///   Provides the command that creates a project.
        /// </summary>
        private GalaSoft.MvvmLight.Command.ICommand _createProjectCommand;

        /// <summary>
        ///   Provides the creator.
        /// </summary>
        private string _creator;

        /// <summary>
        ///   Provides existing projects.
        /// </summary>
        private List<ProjectInfo> _existingProjects;

        /// <summary>
        ///   Provides the job number.
        /// </summary>
        private string _jobNumber;

        /// <summary>
        ///   Provides the location.
        /// </summary>
        private string _location;

        /// <summary>
        ///   Provides the name.
        /// </summary>
        private string _name;

        /// <summary>
        ///   Provides the notes.
        /// </summary>
        private string _notes;

        /// <summary>
        ///   Initializes a new instance of the NewProjectViewModel class.
        /// </summary>
        public NewProjectViewModel(IUserPrompter prompter, ProjectManager projectManager)
        {
            if (prompter == null)
            {
                throw new ArgumentNullException("prompter");
            }

            if (projectManager == null)
            {
                throw new ArgumentNullException("projectManager");
            }

            this._prompter = prompter;
            this._projectManager = projectManager;

            // The project list is loaded up front so the Name indexer can check for duplicates as
            // soon as the view binds.
            this.RefreshProjects();
        }

        /// <summary>
        ///   Gets the command that creates a project.
        /// </summary>
        public ICommand CreateProjectCommand
        {
            get
            {
                // The command is created on first access and cached, so every binding shares one
                // instance and one CanExecute source.
                return this._createProjectCommand ?? 
                    (this._createProjectCommand = new RelayCommand(this.CreateProject, this.CanCreateProject));
            }
        }

        /// <summary>
        ///   Gets or sets the creator.
        /// </summary>
        public string Creator 
        { 
            get
            {
                return this._creator;
            } 
            set
            {
                this._creator = value;
                this.RaisePropertyChanged("Creator");
            }
        }

        public string Error
        {
            // Errors are reported per field through the indexer only. The object-level error is
            // always empty.
            get { return string.Empty; }
        }

        /// <summary>
        ///   Gets or sets the job number.
        /// </summary>
        public string JobNumber 
        { 
            get
            {
                return this._jobNumber;
            } 
            set
            {
                this._jobNumber = value;
                this.RaisePropertyChanged("JobNumber");
            }
        }

        /// <summary>
        ///   Gets or sets the location.
        /// </summary>
        public string Location 
        {
            get
            {
                return this._location;
            } 
            set
            {
                this._location = value;
                this.RaisePropertyChanged("Location");
            }
        }

        /// <summary>
        ///   Gets or sets the name.
        /// </summary>
        public string Name
        {
            get
            {
                return this._name;
            }

            set
            {
                this._name = value;
                this.RaisePropertyChanged("Name");
            }
        }

        /// <summary>
        ///   Gets or sets the notes.
        /// </summary>
        public string Notes 
        {
            get
            {
                return this._notes;
            } 
            set
            {
                this._notes = value;
                this.RaisePropertyChanged("Notes");
            }
        }

        public string this[string columnName]
        {
            get
            {
                // Property names not listed here, such as Notes and JobNumber, always validate as
                // null, meaning no error.
                switch (columnName)
                {
                    case "Name":
                        // An empty or null name fails here first, so the regex and the duplicate
                        // lookup never see null.
                        if (string.IsNullOrEmpty(this.Name))
                        {
                            return "Enter a name for the project.";
                        }

                        // Rejects any character Path.GetInvalidPathChars returns, plus '?', which
                        // the regex adds but which is not listed in the message text.
                        if (this._invalidCharactersRegex.IsMatch(this.Name))
                        {
                            return string.Format("The project name cannot contain: {0}", this._invalidCharacters);
                        }

                        if (this.DoesProjectWithNameExist(this.Name))
                        {
                            return "A project with that name already exists.";
                        }

                        break;

                    case "Location":
                        if (string.IsNullOrEmpty(this.Location))
                        {
                            return "Enter a location for the project.";
                        }

                        break;

                    case "Creator":
                        if (string.IsNullOrEmpty(this.Creator))
                        {
                            return "Enter the name of the creator of the project.";
                        }

                        break;
                }

                return null;
            }
        }

        public override void CancelForm()
        {
            // Cancelling unloads whatever project is current, not only one this form might have
            // created.
            this._projectManager.UnloadCurrentProject();
            base.CancelForm();
        }

        /// <summary>
        ///   Determines whether the project can be created with the current set of validation rules.
        /// </summary>
        /// <returns>
        ///   True if the project can be created; false if the project cannot be created.
        /// </returns>
        private bool CanCreateProject()
        {
            // Each indexer call returns null when that field passes, so the command is enabled
            // only when name, location and creator all pass. The name check also scans the cached
            // project list, so a stale cache can let a duplicate name through until it is
            // refreshed.
            return this["Name"] == null && this["Location"] == null && this["Creator"] == null;
        }

        /// <summary>
        ///   Creates the project.
        /// </summary>
        private void CreateProject()
        {
            // The project list is reloaded before the checks so that a project created since this
            // form opened is caught as a duplicate here instead of at creation time.
            this.RefreshProjects();

            if (!this.CanCreateProject())
            {
                // This raises change notifications so the bound fields show their current errors
                // before the prompt appears.
                this.Revalidate();
                // The message assumes the failure is a duplicate name. A missing location or
                // creator also reaches this branch, so the wording only fits the case where the
                // other fields were already valid.
                this._prompter.ShowOkPrompt("A project with that name already exists.", Resources.ProductName );
                return;
            }

            try
            {
                using (WaitCursor cursor = this.GetWaitCursor())
                {
                    cursor.Enable();

                    ProjectInfo info = ProjectInfo.New();
                    info.Name = this.Name;
                    info.Location = this.Location;
                    info.CreatedBy = this.Creator;
                    info.Notes = this.Notes;
                    info.JobNumber = this.JobNumber;

                    // Creation and loading are separate steps. If GetProject returns null, the
                    // form stays open and nothing is loaded.
                    ProjectFactory.CreateProject(info, StorageEngine.SqlCe);
                    var storageHandler = ProjectFactory.GetProject(info, StorageEngine.SqlCe);
                    if (storageHandler != null)
                    {
                        this._projectManager.LoadProject(storageHandler);
                        // The form closes only after the new project is loaded into the manager.
                        this.CloseForm();
                    }
                }
            }
            catch (ProjectExistsException e)
            {
                // This catches creation failing on an existing project even though the refreshed
                // list passed the duplicate check. Other exceptions are not caught here.
                this._prompter.ShowOkPrompt(e.Message, Resources.ProductName );
            }
        }

        /// <summary>
        ///   Determines whether the project already exists.
        /// </summary>
        /// <param name="projectName">
        ///   Provides the project name.
        /// </param>
        /// <returns>
        ///   True if the project exists; otherwise, false.
        /// </returns>
        private bool DoesProjectWithNameExist(string projectName)
        {
            // Names are compared ordinally and ignoring case, so "Site A" and "site a" count as
            // the same project.
            return this._existingProjects.Find(v => string.Compare(v.Name, projectName, StringComparison.OrdinalIgnoreCase) == 0) != null;
        }

        /// <summary>
        ///   Refreshes the existing projects.
        /// </summary>
        private void RefreshProjects()
        {
            var info = ProjectFactory.FindLocalProjects();

            this._existingProjects = new List<ProjectInfo>();

            foreach (var item in info)
            {
                // Only the keys of the returned pairs are kept, since the duplicate check needs
                // just each project's name.
                this._existingProjects.Add(item.Key);
            }
        }
        #region invalid characters
        /// <summary>
        ///   The invalid characters regular expression.
        /// </summary>
        private readonly Regex _invalidCharactersRegex = new Regex(
            "[" + Regex.Escape(new string(Path.GetInvalidPathChars()) + "?") + "]",
            RegexOptions.Compiled);

        /// <summary>
        ///   The invalid characters.
        /// </summary>
        private readonly string _invalidCharacters = string.Join(
            ",",
            Path.GetInvalidPathChars().Select(x => x.ToString(System.Globalization.CultureInfo.InvariantCulture)).ToArray());

        #endregion

    }
}
