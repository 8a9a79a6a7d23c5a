/*
 * Base view model for list rows that mirror a synchronizable item, generic over its
 * SynchableItemInfo type. Most display properties raise change notifications through MvvmLight's
 * RaisePropertyChanged. The desktop and mobile date and version pairs are plain auto-properties
 * that raise none. Subclasses fill the row through LoadItemInfo and supply the status text through
 * SetSyncStatus, which the SyncState setter calls on every assignment.
 */
using System;
using System.ComponentModel;
using GalaSoft.MvvmLight;
using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public abstract class SynchableListItemViewModel<T> : ViewModelBase, IDataErrorInfo
        where T : SynchableItemInfo
    {
        private string _busyStatus;
        private string _errorStatus;
        private string _itemName;
        private DateTime _lastEditedDate;
        private SynchableItemLoadState _loadState;
        private float _progressPercent;
        private SynchableItemStorageLocation _storoageLocation;
        private SynchableItemSyncState _syncState;
        private string _syncStatus;
        private string _lockedUser;
        

        protected SynchableListItemViewModel() {}

        protected SynchableListItemViewModel(Guid itemId)
        {
            ItemId = itemId;
        }

       
        public string BusyStatus
        {
            get { return _busyStatus; }

            set
            {
                _busyStatus = value;
                RaisePropertyChanged(() => BusyStatus);
            }
        }

        public string LockedUser 
        { 
            get { return _lockedUser; }

            set
            {
                _lockedUser = value;
                RaisePropertyChanged(() => LockedUser);
            }
        }

        public DateTime DesktopLastEditedDate { get; set; }
        public ProjectVersionInfo DesktopVersionInfo { get; set; }

        public string ErrorStatus
        {
            get { return _errorStatus; }

            set
            {
                _errorStatus = value;
                RaisePropertyChanged(() => ErrorStatus);
            }
        }

        public Guid ItemId { get; set; }
        /// <summary>
        /// Set only by subclasses, normally at the end of LoadItemInfo.
        /// </summary>
        public T ItemInfo { get;  protected set; }
       
        public string ItemName
        {
            get { return _itemName; }

            set
            {
                _itemName = value;
                RaisePropertyChanged(() => ItemName);
            }
        }

        public DateTime LastEditedDate
        {
            get
            {
                return _lastEditedDate;
            }

            set
            {
                _lastEditedDate = value;
                RaisePropertyChanged(() => LastEditedDate);
                // LastUpdateDate and LastUpdateTime are derived from the same field and have no
                // setters of their own, so they are announced here as well.
                RaisePropertyChanged(() => LastUpdateDate);
                RaisePropertyChanged(() => LastUpdateTime);
            }
        }

        public string LastUpdateDate
        {
            // Formatted with the current culture's short date pattern. An unset field formats as
            // the minimum DateTime rather than an empty string.
            get { return _lastEditedDate.ToShortDateString(); }
        }

        public string LastUpdateTime
        {
            get { return _lastEditedDate.ToShortTimeString(); }
        }

        public SynchableItemLoadState LoadState
        {
            get { return _loadState; }

            set
            {
                _loadState = value;
                RaisePropertyChanged(() => LoadState);
            }
        }

        public DateTime MobileLastEditedDate { get; set; }
        public ProjectVersionInfo MobileVersionInfo { get; set; }

        public float ProgressPercent
        {
            get { return _progressPercent; }

            set
            {
                _progressPercent = value;
                RaisePropertyChanged(() => ProgressPercent);
            }
        }

        public SynchableItemStorageLocation StorageLocation
        {
            get { return _storoageLocation; }

            set
            {
                _storoageLocation = value;
                RaisePropertyChanged(() => StorageLocation);
            }
        }

        public SynchableItemSyncState SyncState
        {
            get { return _syncState; }

            set
            {
                _syncState = value;
                RaisePropertyChanged(() => SyncState);
                // Called after the notification so the subclass can set SyncStatus through its
                // protected setter; the status therefore tracks the latest state.
                SetSyncStatus();
            }
        }

        public string SyncStatus
        {
            get { return _syncStatus; }

            protected set
            {
                _syncStatus = value;
                RaisePropertyChanged(() => SyncStatus);
            }
        }

        #region IDataErrorInfo Members

        public abstract void LoadItemInfo(T projectInfo);
        /// <summary>
        /// Returns null for every column, which IDataErrorInfo reads as no error. Subclasses can
        /// override it to add validation.
        /// </summary>
        public virtual string this[string columnName]
        {
            get
            {
               
                return null;
            }
        }

        public string Error
        {
            // An empty string reports no object-level error.
            get { return string.Empty; }
        }

        #endregion

        /// <summary>
        /// Implementations are expected to set SyncStatus, because nothing else in this class does.
        /// </summary>
        protected abstract void SetSyncStatus();
    }
}
