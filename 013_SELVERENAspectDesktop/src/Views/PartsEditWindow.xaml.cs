/*
 * Hosts the parts editor window: it applies a DevExpress theme, builds a PartsEditViewModel with
 * callbacks into this window, and keeps the grid and the view model in step. The view model calls
 * UpdateGridColumns, OnPartAdded and OnPartDeleted. Grid events pass the focused row to
 * PartsViewModel.CurrentPartsViewRow and hide the PartId and PartClientId columns after each
 * column rebuild. Window placement is restored when the window source is initialized and saved to
 * settings once size and location stop changing.
 */
using System;
using System.Data;
using System.Reactive;
using System.Reactive.Linq;
using System.Windows;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;
using Ninject;
using HM.Galtenix;
using SELVEREN.Aspect.Desktop.Properties;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Common.Licensing;

namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// Interaction logic for PartsEditWindow.xaml
    /// </summary>
    public partial class PartsEditWindow
    {
        private readonly PartsEditViewModel _partsEditViewModel;

		public PartsEditWindow()
        {
            // The theme is set before InitializeComponent, so it is already in place when the XAML
            // content is built.
            var theme = new Theme("Aspect", "DevExpress.Xpf.Themes.Aspect.v12.2") {AssemblyName = "DevExpress.Xpf.Themes.Aspect.v12.2"};
            ThemeManager.SetTheme(this, theme);

            InitializeComponent();

            // The license provider is resolved from the Ninject kernel under the name "Volume".
            var licenseProvider = App.Kernel.Get<LicenseProvider<AspectLicense>>("Volume");
            // This runs after InitializeComponent because the callbacks use _partView, which
            // exists only once the XAML is loaded.
            _partsEditViewModel = new PartsEditViewModel(UpdateGridColumns, OnPartAdded, OnPartDeleted, licenseProvider);
            DataContext = _partsEditViewModel;

            _partView.gridControl1.View.FocusedRowChanged += OnGridViewFocusedRowChanged;
            _partView.gridControl1.ColumnsPopulated += OnGridColumnsPopulated;
            _partView.gridControl1.EndSorting += OnGridEndSorting;

            // Each event is projected to Unit, so size and location changes share one type and can
            // be merged.
            var placementChanged = from e in Observable.FromEventPattern<SizeChangedEventHandler, SizeChangedEventArgs>(
                h => SizeChanged += h,
                h => SizeChanged -= h)
                                               select Unit.Default;

            // After the merge, Throttle waits for two seconds with no events, so a drag that
            // raises many events saves the placement once, on the deferred scheduler.
            var locationChanged = from e in Observable.FromEventPattern<EventHandler, EventArgs>(
                h => LocationChanged += h,
                h => LocationChanged -= h)
                                               select Unit.Default;

            (placementChanged.Merge(locationChanged)).Throttle(TimeSpan.FromSeconds(2), ReactiveUI.RxApp.DeferredScheduler).Subscribe(_ => SavePlacement());

        }

        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);

            // When SetPlacement returns false for the stored placement, the window opens
            // maximized.
            if (!this.SetPlacement(Settings.Default.CatalogWindowPosition))
            {
                WindowState = WindowState.Maximized;
            }
        }

        /// <summary>
        /// The DevExpress datagrid recreates all the columns when data is initially loaded and when the sorting order changes.
        /// This makes the columns that hold the Id and ClientId of the parts appear.  We need to hide them.
        /// </summary>
        private void OnGridColumnsPopulated(object sender, RoutedEventArgs e)
        {
            // Matching is by field name, so a rebuild that brings these columns back has them
            // hidden again.
            foreach (var column in _partView.gridControl1.Columns)
            {
                if (column.FieldName == "PartClientId" || column.FieldName == "PartId")
                {
                    column.Visible = false;
                }
            }
        }

        private void OnGridEndSorting(object sender, RoutedEventArgs e)
        {
        }

        private void OnGridViewFocusedRowChanged(object sender, FocusedRowChangedEventArgs e)
        {
            // The cast yields null when the new row is missing or is not a DataRowView, and in
            // that case the previous current row is kept.
            var dataView = e.NewRow as DataRowView;

            // Only set the current part row if the data view is not null.
            if (dataView != null)
            {
                _partsEditViewModel.PartTypesViewModel.PartsViewModel.CurrentPartsViewRow = dataView;
            }            
        }

        private void OnPartAdded(object sender, EventArgs e)
        {
            // Sorting is cleared first, so the move goes to the last row of the unsorted data
            // rather than the last row of the sorted order.
            _partView.gridControl1.ClearSorting();
            _partView.gridControl1.View.MoveLastRow();
        }

        private void OnPartDeleted(object sender, EventArgs e)
        {
            // The current row is reset only when nothing is focused after a delete.
            var dataView = _partView.gridControl1.GetFocusedRow();

            // Clear the current part row when no row is focused any more.
            if (dataView == null)
            {
                _partsEditViewModel.PartTypesViewModel.PartsViewModel.CurrentPartsViewRow = null;
            }
        }

        private void SavePlacement()
        {
            // The placement is written and saved at once, so the last throttled position persists.
            Settings.Default.CatalogWindowPosition = this.GetPlacement();
            Settings.Default.Save();
        }

        private void UpdateGridColumns()
        {
            // Rebuilding the columns brings the id columns back; OnGridColumnsPopulated hides them
            // again.
            _partView.gridControl1.PopulateColumns();
        }
    }
}
