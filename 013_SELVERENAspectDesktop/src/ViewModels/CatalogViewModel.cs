/*
 * Shows one catalog as a synchronizable list item. LoadItemInfo copies a CatalogInfo's name,
 * editors and edit date into bindable properties. SetSyncStatus turns the inherited sync state
 * into a status sentence built from the configured map-object wording.
 */
using System;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Properties;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// Each setter raises PropertyChanged with its own property name, so bound views refresh.
    /// </summary>
    public class CatalogViewModel : SynchableListItemViewModel<CatalogInfo>
    {
        private string _createdBy;
        private string _lastUpdatedBy;

        public CatalogViewModel()
        {
        }

        public CatalogViewModel(Guid projectId)
            : base(projectId)
        {
        }


        public string CreatedBy
        {
            get { return _createdBy; }
            set
            {
                _createdBy = value;
                RaisePropertyChanged("CreatedBy");
            }
        }

        public string LastUpdatedBy
        {
            get { return _lastUpdatedBy; }
            set
            {
                _lastUpdatedBy = value;
                RaisePropertyChanged("LastUpdatedBy");
            }
        }

        /// <summary>
        /// Forwards the value unchanged to the inherited ProgressPercent. The valid range is
        /// decided there and by the views.
        /// </summary>
        public void UpdateProgress(float progressPercent)
        {
            ProgressPercent = progressPercent;
        }

        /// <summary>
        /// CreatedBy and LastUpdatedBy are set through their setters, so both raise change
        /// notifications during the load.
        /// </summary>
        public override void LoadItemInfo(CatalogInfo projectInfo)
        {
            ItemName = projectInfo.Name;
            CreatedBy = projectInfo.CreatedBy;
            LastUpdatedBy = projectInfo.LastEditedBy;
            // DateTime.MinValue means no edit date was recorded. In that case the LastEditedDate
            // already held is kept and not overwritten.
            if (projectInfo.LastEditedDate != DateTime.MinValue)
            {
                LastEditedDate = projectInfo.LastEditedDate;
            }
            // The info object is stored after the display fields taken from it.
            ItemInfo = projectInfo;
        }

        /// <summary>
        /// Each known state gets its own sentence. The Error text uses the capitalised identifier
        /// because it begins the sentence.
        /// </summary>
        protected override void SetSyncStatus()
        {
            switch (SyncState)
            {
                case SynchableItemSyncState.Synchronized:
                    SyncStatus = "The " + Resources.MapObjectIdentifierLower + " catalog is synchronized.";
                    break;
                case SynchableItemSyncState.UpdateAvailableForMobile:
                    SyncStatus = "The " + Resources.MapObjectIdentifierLower + " catalog can be copied to the handheld.";
                    break;
                case SynchableItemSyncState.UpdateAvailableForDesktop:
                    SyncStatus = "The " + Resources.MapObjectIdentifierLower + " catalog can be copied to the desktop.";
                    break;
                case SynchableItemSyncState.UpdateAvailableForBoth:
                    SyncStatus = "The " + Resources.MapObjectIdentifierLower + " catalog has updates to be synchronized.";
                    break;
                case SynchableItemSyncState.Error:
                    SyncStatus = Resources.MapObjectIdentifier + " catalog status is unknown due to an error.";
                    break;
                // Any state not listed above clears the status text.
                default:
                    SyncStatus = string.Empty;
                    break;
            }
        }
    }
}
