/*
 * Presents one project in a synchronizable list. LoadItemInfo copies the fields of a ProjectInfo
 * into notifying properties. The base class's SyncState setter calls SetSyncStatus here to turn
 * the sync state into a sentence shown to the user. Progress reported from outside arrives through
 * UpdateProgress.
 */
using System;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class ProjectViewModel : SynchableListItemViewModel<ProjectInfo>
    {
        private string _createdBy;
        private DateTime _creationDate;
        private string _jobNumber;
        private string _lastUpdatedBy;
        private string _location;
        private string _notes;

        /// <summary>
        /// Leaves ItemId at Guid.Empty; the other constructor passes the project's id to the base
        /// class.
        /// </summary>
        public ProjectViewModel() {}

        public ProjectViewModel(Guid projectId) : base(projectId) {}

        public string CreatedBy
        {
            get { return _createdBy; }

            set
            {
                _createdBy = value;
                RaisePropertyChanged(() => CreatedBy);
            }
        }

        public DateTime CreationDate
        {
            get { return _creationDate; }

            set
            {
                _creationDate = value;
                RaisePropertyChanged(() => CreationDate);
            }
        }

        public string JobNumber
        {
            get { return _jobNumber; }

            set
            {
                _jobNumber = value;
                RaisePropertyChanged(() => JobNumber);
            }
        }

        public string LastUpdatedBy
        {
            get { return _lastUpdatedBy; }

            set
            {
                _lastUpdatedBy = value;
                RaisePropertyChanged(() => LastUpdatedBy);
            }
        }

        public string Location
        {
            get { return _location; }

            set
            {
                _location = value;
                RaisePropertyChanged(() => Location);
            }
        }

        public string Notes
        {
            get { return _notes; }

            set
            {
                _notes = value;
                RaisePropertyChanged(() => Notes);
            }
        }

        public override void LoadItemInfo(ProjectInfo projectInfo)
        {
            ItemName = projectInfo.Name;
            Location = projectInfo.Location;
            CreatedBy = projectInfo.CreatedBy;
            LastUpdatedBy = projectInfo.LastEditedBy;
            CreationDate = projectInfo.CreationDate;

            // A default DateTime is treated as meaning no edit was recorded, so LastEditedDate
            // keeps its previous value instead of showing that placeholder.
            if (projectInfo.LastEditedDate != new DateTime())
            {
                LastEditedDate = projectInfo.LastEditedDate;
            }

            JobNumber = projectInfo.JobNumber;
            Notes = projectInfo.Notes;
            // Assigned last, after every displayed field has been copied from the same object.
            ItemInfo = projectInfo;
        }

        /// <summary>
        /// Only forwards to the base ProgressPercent, whose setter raises the change notification.
        /// </summary>
        public void UpdateProgress(float progressPercent)
        {
            ProgressPercent = progressPercent;
        }

        /// <summary>
        /// Runs from the base SyncState setter after it raises its change notification. Each known
        /// state gets a fixed message; for example, UpdateAvailableForMobile yields the handheld
        /// message. Any other value clears the status to an empty string.
        /// </summary>
        protected override void SetSyncStatus()
        {
            switch (SyncState)
            {
                case SynchableItemSyncState.Synchronized:
                    SyncStatus = "The project is synchronized.";
                    break;
                case SynchableItemSyncState.UpdateAvailableForMobile:
                    SyncStatus = "The project can be copied to the handheld.";
                    break;
                case SynchableItemSyncState.UpdateAvailableForDesktop:
                    SyncStatus = "The project can be copied to the desktop.";
                    break;
                case SynchableItemSyncState.UpdateAvailableForBoth:
                    SyncStatus = "The project has updates to be synchronized.";
                    break;
                case SynchableItemSyncState.Error:
                    SyncStatus = "Project status is unknown due to an error.";
                    break;
                default:
                    SyncStatus = string.Empty;
                    break;
            }
        }
    }
}
