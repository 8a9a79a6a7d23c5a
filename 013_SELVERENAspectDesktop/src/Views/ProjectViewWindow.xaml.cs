/*
 * Hosts a project's map view model in a window and lets the user switch between the map and a
 * print preview of a report built from several page sets. The constructor creates the view model,
 * binds it as DataContext and handles its GenerateReport event. OnGenerateReport builds the
 * reports, keeps them in _reportsToDispose and shows the preview, and ClosePrintPreviewButtonClick
 * disposes them and brings the map back. Window placement is restored in OnSourceInitialized and
 * saved through a throttled stream of resize and move events. IDispatcherContext calls are passed
 * on to the window's Dispatcher.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Reactive;
using System.Reactive.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using DevExpress.XtraReports.UI;
using HM.Galtenix;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Common.Licensing;
using Ninject;
using ReactiveUI;
using IDispatcherContext = SELVEREN.Aspect.Desktop.IDispatcherContext;
using Properties = SELVEREN.Aspect.Desktop.Properties;

// ReSharper disable CheckNamespace
namespace SELVEREN.Aspect.Desktop.Views
// ReSharper restore CheckNamespace
{
    public partial class ProjectViewWindow : IDispatcherContext
    {
        /// <summary>
        /// Created once in the constructor and never replaced; it is both the DataContext and the
        /// source of report requests.
        /// </summary>
        readonly IMapViewModel _mapViewModel;
        /// <summary>
        /// Holds every report whose pages are in the current preview until the preview is closed;
        /// each is then disposed and the list cleared.
        /// </summary>
        readonly IList<XtraReport> _reportsToDispose;

        public ProjectViewWindow()
        {
            // The theme is set on this window before InitializeComponent, so it is already in
            // place when the XAML content is created.
            var theme = new DevExpress.Xpf.Core.Theme("Aspect", "DevExpress.Xpf.Themes.Aspect.v12.2") { AssemblyName = "DevExpress.Xpf.Themes.Aspect.v12.2" };
            DevExpress.Xpf.Core.ThemeManager.SetTheme(this, theme);

            InitializeComponent();

            // Resolves the license provider registered under the name "Volume" from the
            // application's Ninject kernel and passes it to the view model.
            var provider = App.Kernel.Get<LicenseProvider<AspectLicense>>("Volume");
            // IntuiMap is a named element from the XAML, so this must follow InitializeComponent;
            // before that call the field is still null.
            _mapViewModel = new ManageProjectViewModel(new EsriMap(IntuiMap), provider);
            // Report requests from the view model arrive only through this handler.
            _mapViewModel.GenerateReport += this.OnGenerateReport;
            this.DataContext = _mapViewModel;

            this._reportsToDispose = new List<XtraReport>();

            // subscribe to the UI events which necessitate saving the window
            // placement, and save it a few seconds afterwards (but only the last one)
            Observable.Merge(
                    Observable.FromEventPattern<SizeChangedEventHandler, SizeChangedEventArgs>(h => this.SizeChanged += h, h => this.SizeChanged -= h).Select(e => Unit.Default),
                    Observable.FromEventPattern<EventHandler, EventArgs>(h => this.LocationChanged += h, h => this.LocationChanged -= h).Select(e => Unit.Default)
                )
                .Throttle(TimeSpan.FromSeconds(2), RxApp.DeferredScheduler)
                .Subscribe(_ => this.SavePlacement());
        }

        /// <summary>
        /// Gets a value indicating whether access is synchronized (thread safe).
        /// </summary>
        /// <returns>
        /// Always false.
        /// </returns>
        public bool IsSynchronized
        {
            get { return false; }
        }

        /// <summary>
        /// Executes the specified delegate asynchronously on the thread the System.Windows.Threading.Dispatcher is associated with.
        /// </summary>
        /// <param name="action">A delegate to a method that takes no arguments.</param>
        /// <remarks>
        /// Executes the delegate asynchronously with normal priority.
        /// </remarks>
        public void BeginInvoke(Action action)
        {
            this.Dispatcher.BeginInvoke(action);
        }

        /// <summary>
        /// Executes the specified delegate synchronously on the thread the System.Windows.Threading.Dispatcher is associated with.
        /// </summary>
        /// <param name="action">A delegate to a method that takes no arguments.</param>
        /// <remarks>
        /// Executes the delegate synchronously with normal priority.
        /// </remarks>
        public void Invoke(Action action)
        {
            this.Dispatcher.Invoke(action);
        }

        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);

            // OnSourceInitialized runs once the native window handle exists and before the window
            // is shown, so the saved placement is applied before first display; if SetPlacement
            // returns false the window opens maximized.
            if (!WindowPlacement.SetPlacement(this, Properties.Settings.Default.ProjectWindowPosition))
            {
                this.WindowState = WindowState.Maximized;
            }
        }

        private void CanGenerateReport(object sender, CanExecuteRoutedEventArgs e)
        {
            // Report generation is disabled while the map is in edit mode; any other MapMode
            // allows it.
            e.CanExecute = this._mapViewModel.MapMode != MapMode.Edit;
        }

        private void ClosePrintPreviewButtonClick(object sender, RoutedEventArgs e)
        {
            // Disposes the main report and any appended page set reports, then clears the list so
            // the next preview starts empty.
            foreach (var r in this._reportsToDispose)
            {
                r.Dispose();
            }
            this._reportsToDispose.Clear();

            // Reverses each button and ribbon group change made by OnGenerateReport, so the map
            // and its groups are usable again.
            this.bGenerateReport.Content = "Generate Report";
            this.bClosePreview.IsVisible = false;

            this.ReportPrintPreviewWindow.Visibility = Visibility.Hidden;
            this.MapandTabControlGridWindow.Visibility = Visibility.Visible;
            this.MapTab.IsEnabled = true;

            this.EditingGroup.IsVisible = true;
            this.LayersGroup.IsVisible = true;
            this.NavigationGroup.IsVisible = true;
            this.SelectedPartGroup.IsVisible = true;
        }

        /// <summary>
        /// The first report holds the map and schedule. Parts list and part image page sets are
        /// built as separate reports, and their pages are appended to the first one, so the preview
        /// shows a single document.
        /// </summary>
        private void OnGenerateReport(object sender, GenerateReportEventArgs e)
        {
            this.bClosePreview.IsVisible = true;
            this.MapandTabControlGridWindow.Visibility = Visibility.Hidden;

            MapReport8by11 map8By11;
            MapReport8by11pg2 parts8By11Pg2;
            MapReport8by11pg3 parts8By11Pg3;

            MapReport11by17 map11By17;
            MapReport11by17pg2 parts11By17Pg2;
            MapReport11by17pg3 parts11By17Pg3;

            var reportInfo = e.ReportInfo;

            switch (reportInfo.PaperSize)
            {
                case ReportInfo.ReportSize.EightByEleven:
                    map8By11 = new MapReport8by11(MapReport8by11.ReportMode.MapAndSchedule);
                    map8By11.LoadReportInfo(reportInfo);
                    map8By11.CreateDocument();
                    this._reportsToDispose.Add(map8By11);

                    // A null table or zero rows skips the parts list pages even when
                    // IncludePartsList is true.
                    if (reportInfo.PartListSummary != null && reportInfo.PartListSummary.Rows.Count > 0 && reportInfo.IncludePartsList)
                    {
                        parts8By11Pg2 = new MapReport8by11pg2(reportInfo);
                        parts8By11Pg2.LoadData(reportInfo.PartListSummary, reportInfo.PartListHeader);
                        parts8By11Pg2.LoadReportInfo(reportInfo);
                        parts8By11Pg2.CreateDocument();
                        // Pages are appended only after CreateDocument has built them; the page
                        // set report is still added to _reportsToDispose so it is disposed with
                        // the preview.
                        map8By11.Pages.AddRange(parts8By11Pg2.Pages);
                        this._reportsToDispose.Add(parts8By11Pg2);
                    }

                    // Image pages need only the flag and a non-null list; ImagesPerPage is passed
                    // through to LoadImages.
                    if (reportInfo.IncludePartImages && reportInfo.PartsImageList != null)
                    {
                        parts8By11Pg3 = new MapReport8by11pg3();
                        parts8By11Pg3.LoadImages(reportInfo.PartsImageList, reportInfo.ImagesPerPage);
                        parts8By11Pg3.LoadReportInfo(reportInfo);
                        parts8By11Pg3.CreateDocument();
                        map8By11.Pages.AddRange(parts8By11Pg3.Pages);
                        this._reportsToDispose.Add(parts8By11Pg3);
                    }
                    
                    // The preview model wraps only the main report, which by now holds the pages
                    // appended from the other reports.
                    ReportPrintPreviewWindow.Model = new DevExpress.Xpf.Printing.XtraReportPreviewModel(map8By11);
                    break;

                // Repeats the letter-size steps with the 11 by 17 report classes and the same
                // conditions for the extra page sets.
                case ReportInfo.ReportSize.ElevenBySeventeen:
                    map11By17 = new MapReport11by17(MapReport11by17.ReportMode.MapAndSchedule);
                    map11By17.LoadReportInfo(reportInfo);
                    map11By17.CreateDocument();
                    this._reportsToDispose.Add(map11By17);

                    if (reportInfo.PartListSummary != null && reportInfo.PartListSummary.Rows.Count > 0 && reportInfo.IncludePartsList)
                    {
                        parts11By17Pg2 = new MapReport11by17pg2(reportInfo);
                        parts11By17Pg2.LoadData(reportInfo.PartListSummary, reportInfo.PartListHeader);
                        parts11By17Pg2.LoadReportInfo(reportInfo);
                        parts11By17Pg2.CreateDocument();
                        map11By17.Pages.AddRange(parts11By17Pg2.Pages);
                        this._reportsToDispose.Add(parts11By17Pg2);
                    }

                    if (reportInfo.IncludePartImages && reportInfo.PartsImageList != null)
                    {
                        parts11By17Pg3 = new MapReport11by17pg3();
                        parts11By17Pg3.LoadImages(reportInfo.PartsImageList, reportInfo.ImagesPerPage);
                        parts11By17Pg3.LoadReportInfo(reportInfo);
                        parts11By17Pg3.CreateDocument();
                        map11By17.Pages.AddRange(parts11By17Pg3.Pages);
                        this._reportsToDispose.Add(parts11By17Pg3);
                    }
                    
                    ReportPrintPreviewWindow.Model = new DevExpress.Xpf.Printing.XtraReportPreviewModel(map11By17);
                    break;
                default:
                    // Any paper size other than the two handled throws
                    // ArgumentOutOfRangeException.
                    throw new ArgumentOutOfRangeException();
            }

            this.ReportPrintPreviewWindow.Visibility = Visibility.Visible;
            this.MapandTabControlGridWindow.Visibility = Visibility.Hidden;
            this.EditingGroup.IsVisible = false;
            this.LayersGroup.IsVisible = false;
            this.NavigationGroup.IsVisible = false;
            this.SelectedPartGroup.IsVisible = false;
            this.bGenerateReport.Content = "Modify Report";
            this.Cursor = Cursors.Arrow;
        }

        private void OnMapWindowLoaded(object sender, RoutedEventArgs e)
        {
            // Layers are loaded on the UI thread first. The task below then polls every 10 ms
            // until all base map layers report IsInitialized, and only then runs
            // InitializeMapCommand. An empty BasemapLayers makes All return true, so the command
            // runs at once.
            _mapViewModel.LoadMapLayers();

            Task.Factory.StartNew(() =>
            {
                bool isInitialized = false;
                while (!isInitialized)
                {
                    // ReSharper disable PossibleNullReferenceException
                    isInitialized = _mapViewModel.LayerManager.BasemapLayers.All(layer => layer.IsInitialized);
                    // ReSharper restore PossibleNullReferenceException
                    if (!isInitialized)
                    {
                        Thread.Sleep(10);
                    }
                }

                // The polling runs on a thread pool thread, so the command is sent back to the UI
                // thread through the Dispatcher.
                Dispatcher.Invoke((Action)(() =>
                {
                    _mapViewModel.InitializeMapCommand.Execute(null);
                }));
            });
        }

        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            // The prompt appears only when there are pending edits and editing is enabled;
            // otherwise the window closes without asking.
            if (_mapViewModel != null && _mapViewModel.EditTracker.HasEdits && _mapViewModel.EditingEnabled)
            {
                var answer = MessageBox.Show("There are unsaved edits. Would you like to save them now?",
                                             "Unsaved Edits", MessageBoxButton.YesNoCancel, MessageBoxImage.Question);
                // Cancel keeps the window open by setting e.Cancel. No discards the edits and Yes
                // runs SaveEditsCommand, and in both of those cases the close goes ahead.
                if (answer == MessageBoxResult.Cancel)
                {
                    // Cancel
                    e.Cancel = true;
                    return;
                }

                if (answer == MessageBoxResult.No)
                {
                    // Don't Save
                    _mapViewModel.EditTracker.CancelEdits();
                }

                if (answer == MessageBoxResult.Yes)
                {
                    // Save
                    _mapViewModel.SaveEditsCommand.Execute(null);
                }
            }
        }

        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0"), SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "sender")]
        private void RibbonWindowPreviewKeyUp(object sender, KeyEventArgs e)
        {
        }

        private void SavePlacement()
        {
            // Runs from the throttled resize and move stream; the placement saved here is what
            // OnSourceInitialized reads back the next time the window opens.
            Properties.Settings.Default.ProjectWindowPosition = WindowPlacement.GetPlacement(this);
            Properties.Settings.Default.Save();
        }
    }
}
