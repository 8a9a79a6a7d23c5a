/*
 * Creates lightboxes by type: each Lightboxes value maps to a view, and the view's DataContext
 * supplies the ILightbox view model. That view model receives the bundle through OnLightboxLoad
 * before view and view model are wrapped in a Lightbox. In unit-test mode, fake view and view
 * model objects are used and no bundle is delivered.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using System;
    using System.Collections.Generic;

    using SELVEREN.Aspect.Desktop.Views;
    using SELVEREN.Aspect.Desktop.Views.Controls;
    using SELVEREN.Common;
    using SELVEREN.Common.Logging;

    using System.Windows;

    public static class LightboxFactory
    {
        /// <summary>
        /// Only this view is kept and reused across calls; every other type gets a new view each
        /// time.
        /// </summary>
        private static AttributesEditor _attributesEditorLightbox;

        public static bool IsUnitTest { get; set; }

        private static AttributesEditor AttributesEditorLightbox
        {
            get { return _attributesEditorLightbox ?? (_attributesEditorLightbox = new AttributesEditor()); }
        }

        public static Lightbox GetLightbox(Lightboxes lightboxType, Dictionary<string, object> resetBundle)
        {
            if (IsUnitTest)
            {
                return new Lightbox(
                    new FakeLightbox(),
                    new FakeLightboxViewModel(), 
                    lightboxType);
            }

            ILightboxView lightboxView;
            switch (lightboxType)
            {
                case Lightboxes.ExportCatalog:
                    lightboxView = new ExportCatalogLightbox();
                    break;
                case Lightboxes.ExportProjectLightbox:
                    lightboxView = new ExportProjectLightbox();
                    break;
                case Lightboxes.ImportCatalog:
                    lightboxView = new ImportCatalogLightbox();
                    break;
                case Lightboxes.AttributesEditor:
                    // Same view instance as earlier calls, so its view model gets OnLightboxLoad
                    // again on each request.
                    lightboxView = AttributesEditorLightbox;
                    break;
                case Lightboxes.LabelColor:
                    lightboxView = new LabelColorLightbox();
                    break;
                case Lightboxes.ImportFile:
                    lightboxView = new ImportFileLightbox();
                    break;
                case Lightboxes.GenerateReport :
                    lightboxView = new SchedulePropertiesLightBox();
                    break;
                  case Lightboxes.ImportCad :
                    lightboxView = new CADfileImportLightBox();
                    break;
                case Lightboxes.FreeVersionOnlyLightbox:
                    lightboxView = new FreeVersionOnlyLightbox();
                    break;
                case Lightboxes.FilterEditor:
                    lightboxView = new LayerFilterEditorLightbox();
                    break;
                case Lightboxes.FilterCopier:
                    lightboxView = new LayerFilterCopierLightbox();
                    break;
                default:
                    throw new ArgumentOutOfRangeException("lightboxType");
            }

            // A view whose DataContext is not an ILightbox makes the method return null, and no
            // bundle is delivered.
            var viewModel = lightboxView.DataContext as ILightbox;
            if (viewModel != null)
            {
                viewModel.OnLightboxLoad(resetBundle);

                return new Lightbox(lightboxView, viewModel, lightboxType);
            }

            return null;
        }

        /// <summary>
        /// Passes a null bundle; view models that require one, such as FilterCopierViewModel, throw
        /// ArgumentNullException from OnLightboxLoad.
        /// </summary>
        public static Lightbox GetLightbox(Lightboxes lightboxType)
        {
            return GetLightbox(lightboxType, null);
        }
    }

    /// <summary>
    /// Test view model for unit-test mode: it ignores the bundle and never raises HideRequested.
    /// </summary>
    public class FakeLightboxViewModel : ILightbox
    {
        public event EventHandler<LightboxHideEventArgs> HideRequested;

        public void OnLightboxLoad(Dictionary<string, object> bundle)
        {
            // Fake can't do anything with bundle
        }
    }

    /// <summary>
    /// Its DataContext is a new plain object on each read, not an ILightbox; GetLightbox pairs it
    /// with FakeLightboxViewModel directly.
    /// </summary>
    public class FakeLightbox : ILightboxView
    {
        public object DataContext
        {
            get
            {
                return new object();
            }
        }
    }
}
