/*
 * Exports the current catalog to CSV by handing the shared lightbox flow a CatalogCsvExporter
 * built from the chosen folder, file name and overwrite choice.
 */
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class ExportCatalogViewModel : BackgroundIoLightboxViewModel
    {
        public ExportCatalogViewModel() : base(IoType.Export)
        {
            // Reset restores the last export folder and, through OnReset, defaults the file name
            // to the current catalog's name.
            Reset();
        }

        protected override SELVEREN.Aspect.BackgroundIo.IBackgroundIo GetBackgroundWorker()
        {
            var catalog = App.Kernel.Get<SELVEREN.Aspect.Features.Catalog.CatalogManager>().CurrentCatalog;
            var exporter = new SELVEREN.Aspect.Features.Catalog.Csv.CatalogCsvExporter(catalog.Storage, FileName, FolderPath) {Overwrite = Overwrite};
            return exporter;
        }

        protected override void OnReset(System.Collections.Generic.Dictionary<string, object> bundle)
        {
            FileName = App.Kernel.Get<SELVEREN.Aspect.Features.Catalog.CatalogManager>().CurrentCatalog.Storage.GetCatalogInfo().Name;
        }
    }
}
