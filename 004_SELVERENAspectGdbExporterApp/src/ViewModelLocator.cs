/*
 * Lazily creates one shared ExportProjectViewModel and shuts down the WPF application whenever
 * that view model asks to hide. As a result, closing or cancelling the export dialog ends the
 * program.
 */
using System;

namespace SELVEREN.Aspect.GdbExporterApp
{
    public class ViewModelLocator
    {
        private ExportProjectViewModel _exportProjectViewModel;

        public ExportProjectViewModel ViewModel
        {
            get
            {
                if (_exportProjectViewModel == null)
                {
                    _exportProjectViewModel = new ExportProjectViewModel();
                    _exportProjectViewModel.HideRequested += OnHideRequested;
                }
                return _exportProjectViewModel;
            }
        }

        private void OnHideRequested(object sender, EventArgs e)
        {
            System.Windows.Application.Current.Shutdown();
        }
    }
}
