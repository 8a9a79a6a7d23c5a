namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using System;
    using System.Windows.Input;

    using GalaSoft.MvvmLight;
    using GalaSoft.MvvmLight.Command;

    /// <summary>
    /// Navigation implementation providing paged "wizard" style flows.
    /// </summary>
    public abstract class PagedNavigationViewModel : PageViewModel
    {
        #region Fields
        private ICommand _backCommand;
        private ICommand _cancelCommand;
        private ICommand _finishCommand;
        private String _finishText;
        private ICommand _nextCommand;
        private int _page;
        private bool _showBackButton;
        private bool _showFinishButton;
        private bool _showNextButton;
        private bool _showCancelButton;
        #endregion

        #region Abstract Methods

        /// <summary>
        /// A value indicating whether a request from the user to cancel can be performed.
        /// </summary>
        /// <returns>
        ///   <c>true</c> if cancel is allowed; otherwise, <c>false</c>.
        /// </returns>
        protected abstract bool CanCancel();

        /// <summary>
        /// A value indicating whether a request from the user to finish can be performed.
        /// </summary>
        /// <returns>
        ///   <c>true</c> if finish is allowed; otherwise, <c>false</c>.
        /// </returns>
        protected abstract bool CanFinish();

        /// <summary>
        /// A value indicating whether a request from the user to go back can be performed.
        /// </summary>
        /// <returns>
        ///   <c>true</c> if go back is allowed; otherwise, <c>false</c>.
        /// </returns>
        protected abstract bool CanGoBack();

        /// <summary>
        /// A value indicating whether a request from the user to proceed can be performed.
        /// </summary>
        /// <returns>
        ///   <c>true</c> if going next is allowed; otherwise, <c>false</c>.
        /// </returns>
        protected abstract bool CanGoNext();

        /// <summary>
        /// Cancels this instance.
        /// </summary>
        protected abstract void Cancel();

        /// <summary>
        /// Finishes this instance.
        /// </summary>
        protected abstract void Finish();

        /// <summary>
        /// Goes back.
        /// </summary>
        protected abstract void GoBack();

        /// <summary>
        /// Goes the next.
        /// </summary>
        protected abstract void GoNext();

        /// <summary>
        /// Called when the page changed is complete.
        /// This allows downstream navigation models to update any bindings or UI behavior beyond
        /// the base class.
        /// </summary>
        /// <param name="page">
        /// The page the navigation is currently on.
        /// </param>
        protected abstract void OnPageChanged(int page);
        #endregion

        #region Constructors
        protected PagedNavigationViewModel(bool showMenuButton)
            : base(showMenuButton)
        {
        }
        #endregion

        #region INavigationStep Members

        public ICommand CancelCommand
        {
            get
            {
                // Each command is created on first read and then reused, so bindings always get
                // the same instance.
                return _cancelCommand ?? (_cancelCommand = new RelayCommand(Cancel, CanCancel));
            }
        }

        public ICommand FinishCommand
        {
            get
            {
                return _finishCommand ?? (_finishCommand = new RelayCommand(Finish, CanFinish));
            }
        }

        public String FinishText 
        {
            get
            {
                return _finishText;
            }
            set
            {
                _finishText = value;
                RaisePropertyChanged("FinishText");
            }
        }

        public ICommand GoBackCommand
        {
            get
            {
                return _backCommand ?? (_backCommand = new RelayCommand(GoBack, CanGoBack));
            }
        }

        public ICommand GoNextCommand
        {
            get
            {
                return _nextCommand ?? (_nextCommand = new RelayCommand(GoNext, CanGoNext));
            }
        }

        public int Page
        {
            get
            {
                return _page;
            }

            // Private so the page can change only through SetPage, which also runs OnPageChanged.
            private set
            {
                this._page = value;
                RaisePropertyChanged("Page");
            }
        }

        public bool ShowBackButton
        {
            get
            {
                return this._showBackButton;
            }
            set
            {
                this._showBackButton = value;
                RaisePropertyChanged("ShowBackButton");
            }
        }

        public bool ShowFinishButton
        {
            get
            {
                return _showFinishButton;
            }
            set
            {
                _showFinishButton = value;
                RaisePropertyChanged("ShowFinishButton");
            }
        }

        public bool ShowNextButton
        {
            get
            {
                return this._showNextButton;
            }
            set
            {
                this._showNextButton = value;
                RaisePropertyChanged("ShowNextButton");
            }
        }

        public bool ShowCancelButton
        {
            get
            {
                return this._showCancelButton;
            }
            set
            {
                this._showCancelButton = value;
                RaisePropertyChanged("ShowCancelButton");
            }
        }
        #endregion

        #region Protected Methods

        /// <summary>
        /// Sets the page.
        /// </summary>
        /// <param name="page">The page.</param>
        protected void SetPage(int page)
        {
            // Page is set first so OnPageChanged and any bindings see the new value.
            this.Page = page;

            // The derived class is expected to set the Show flags here for the new page.
            OnPageChanged(this.Page);

            // Raised again after OnPageChanged so bindings update even if the flags were left
            // unchanged and their setters never ran.
            RaisePropertyChanged("ShowBackButton");
            RaisePropertyChanged("ShowNextButton");
            RaisePropertyChanged("ShowFinishButton");
        }
        #endregion
    }
}
