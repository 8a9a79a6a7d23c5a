/*
 * Searches for addresses in the background as the user types and reports the chosen location's
 * viewport to listeners. Setting SearchText starts a search once the text has four or more
 * characters, while SearchCommand searches any non-blank text and marks it complete. Each new
 * search cancels the previous token and worker under a shared lock and starts a fresh
 * BackgroundWorker. The worker queries the primary geocoder, falls back to the older one when the
 * result is empty, and stores what it finds in Results. Picking a result, or a complete search
 * that returns exactly one, raises LocationSelected and hides the tab.
 */
using System.Threading;
using SELVEREN.Aspect.Location;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using System.ComponentModel;
    using System.Windows.Input;
    using ESRI.ArcGIS.Client.Geometry;
    using GalaSoft.MvvmLight;
    using GalaSoft.MvvmLight.Command;
    using SELVEREN.Common.Logging;
    using System;
    using System.Collections.Generic;

    public class LocationSelectedEventArgs : EventArgs
    {
        public LocationSelectedEventArgs(AddressResult locationResult)
        {
            // Only the viewport of the result is carried to listeners.
            ViewPort = locationResult.ViewPort;
        }
        public Geometry ViewPort { get; private set; }
    }

    public class SearchAddressViewModel : ViewModelBase
    {
        private string _searchText;
        private IList<AddressResult> _results;
        /// <summary>
        /// Guards replacing Worker and the token source, and the check of which worker has
        /// finished.
        /// </summary>
        private readonly object _locker = new object();
        private BackgroundWorker _worker;
        private ICommand _searchCommand;
        private bool _showTab;
        private ICommand _toggleSlideStateCommand;
        private AddressResult _selected;
        public event EventHandler<LocationSelectedEventArgs> LocationSelected;

        public string SearchText
        {
            get
            {
                return _searchText;
            }
            set
            {
                _searchText = value;

                // A search starts on every edit, before the change notification is raised; text
                // under four characters is ignored there.
                BeginSearch(_searchText, false);

                RaisePropertyChanged("SearchText");
            }
        }

        private class SearchArgs
        {
            public bool AddressComplete { get; set; }

            public string SearchText { get; set; }

            public CancellationToken Token { get; set; }
        }

        private BackgroundWorker Worker
        {
            get { return _worker; }
            set
            {
                _worker = value;

                if (_worker != null)
                {
                    // Assigning a new worker turns the progress indicator on; OnSearchComplete
                    // turns it off only for the current worker.
                    ShowIndeterminantProgress = true;
                }
            }
        }

        public IList<AddressResult> Results
        {
            get
            {

                return _results;
            }
            set
            {
                _results = value;

                RaisePropertyChanged("Results");
            }
        }

        public ICommand SearchCommand
        {
            get { return _searchCommand ?? (_searchCommand = new RelayCommand(BeginSearch)); }
        }

        public bool ShowTab
        {
            get { return _showTab; }
            set
            {
                _showTab = value;
                RaisePropertyChanged("ShowTab");
            }
        }

        public ICommand ToggleSlideStateCommand
        {
            get { return _toggleSlideStateCommand ?? (_toggleSlideStateCommand = new RelayCommand(ToggleSlideState)); }
        }

        public AddressResult SelectedResult
        {
            get
            {
                return _selected;
            }
            set
            {
                _selected = value;

                RaisePropertyChanged("SelectedResult");

                // Clearing the selection to null raises no event.
                if (_selected != null)
                {
                   NotifyLocationSelected(new LocationSelectedEventArgs(_selected));
                }
            }
        }

        private void ToggleSlideState()
        {
            ShowTab = !ShowTab;
        }

        private void BeginSearch()
        {
            BeginSearch(SearchText, true);
        }

        private void BeginSearch(string searchText, bool addressComplete)
        {
            // For example, typing "Mai" does nothing and "Main" starts a search, while the search
            // command also searches "Mai" because addressComplete is true.
            if (string.IsNullOrWhiteSpace(searchText) || (searchText.Length < 4 && !addressComplete))
            { 
                return;
            }

            lock (_locker)
            {
                if (Worker != null)
                {
                    // If a token is available, use this to cancel any HTTP requests to the geocoding services
                    if (_cancellationToken != null)
                    {
                        // The token is cancelled first, then the worker. The worker notices only
                        // at its CancellationPending checks.
                        _cancellationToken.Cancel();
                    }

                    // As well, cancel the background worker of the current search
                    Worker.CancelAsync();
                }

                Worker = new BackgroundWorker();

                Worker.DoWork += SearchForLocation;
                Worker.WorkerSupportsCancellation = true;
                Worker.RunWorkerCompleted += OnSearchComplete;

                _cancellationToken = new CancellationTokenSource();
                
                Worker.RunWorkerAsync(new SearchArgs() {
                    AddressComplete = addressComplete,
                    SearchText = searchText, 
                    Token = _cancellationToken.Token });
            }
        }

        private void OnSearchComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            // Typed searches always complete as cancelled, because SearchForLocation sets e.Cancel
            // in its finally block when AddressComplete is false. So only a command search with
            // exactly one result selects that result automatically.
            if (Results != null && Results.Count == 1 && !e.Cancelled)
            {
                NotifyLocationSelected(new LocationSelectedEventArgs(Results[0]));
            }

            lock (_locker)
            {
                // A superseded worker that finishes late leaves the indicator on for the newer
                // search.
                if (sender == Worker)
                {
                    ShowIndeterminantProgress = false;
                }
            }
        }

        public SearchAddressViewModel()
        {

        }

        private void SearchForLocation(object sender, DoWorkEventArgs e)
        {
            var worker = sender as BackgroundWorker;
            var searchArgs = e.Argument as SearchArgs;

            if (searchArgs == null)
            {
                e.Cancel = true;
                return;
            }

            string searchText = searchArgs.SearchText;

            if (string.IsNullOrWhiteSpace(searchText) || worker == null)
            {
                e.Cancel = true;
                return;
            }

            if (worker.CancellationPending)
            {
                e.Cancel = true;
                return;
            }

            try
            {
                IList<AddressResult> results = ArcGisAddressFinder.FindAddress(searchText, searchArgs.Token);

                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    return;
                }

                // If the token is cancelled but the worker is not flagged, this returns without
                // storing results, and Cancel is then decided only by the finally block.
                if (searchArgs.Token.IsCancellationRequested)
                {
                    return;
                }

                // if nothing was found with the primary (newer, more comprehensive) API, try the older
                if (results == null || results.Count == 0)
                {
                    results = ArcGisOlderAddressFinder.FindAddress(searchText, searchArgs.Token);

                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }
                }

                // Results is assigned here inside the worker, before OnSearchComplete reads it.
                Results = results;
            }
            catch (Exception ex)
            {
                // Errors are logged and leave Results as it was.
                ErrorLogger.Error("Error searching for address: " + searchText, ex);
            }
            finally
            {
                if (!searchArgs.AddressComplete)
                {
                    e.Cancel = true;
                }
            }
        }

        private ArcGISRestGeocoder _arcGisAddressFinder;
        private ArcGISRestGeocoder ArcGisAddressFinder
        {
            get
            {
                // Created on first use and reused for every later search.
                return _arcGisAddressFinder ?? (_arcGisAddressFinder = new ArcGISRestGeocoder());
            }
        }

        private ArcGISOnlineAddressFinder _arcGisAddressOlderFinder;
        private ArcGISOnlineAddressFinder ArcGisOlderAddressFinder
        {
            get
            {
                return _arcGisAddressOlderFinder ?? (_arcGisAddressOlderFinder = new ArcGISOnlineAddressFinder());
            }
        }

#region IndeterminateProgressBar
        private bool _showIndeterminantProgress;
        private CancellationTokenSource _cancellationToken;

        public bool ShowIndeterminantProgress
        {
            get { return _showIndeterminantProgress; }
            set
            {
                _showIndeterminantProgress = value;
                RaisePropertyChanged("ShowIndeterminantProgress");
            }
        }
#endregion

        /// <summary>
        /// Called when [location selected].
        /// </summary>
        /// <param name="e">The <see cref="LocationSelectedEventArgs"/> instance containing the event data.</param>
        public void NotifyLocationSelected(LocationSelectedEventArgs e)
        { 
            // The tab is hidden before listeners are told about the selection.
            ShowTab = false;

            if (LocationSelected != null)
            {
                LocationSelected(this, e);
            }
        }
    }
}
