/*
 * Creates a fresh SqlCe project, loads it, and drives the part workflow view model through two
 * sessions. The first session captures a picture for a new point part and saves it. The second
 * loads the saved part with its attributes, opens the picture viewer through the same capture
 * command, deletes the only picture and saves again. Layers builds the layer manager each view
 * model needs from a separate host form with a map and the stored license provision. The Dialogs
 * helper runs a handler when the viewer form appears and records the message texts it is shown.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Ninject;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Mobile.ArcGIS;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Mobile.Views;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Licensing;
using Xunit;
using Map = ESRI.ArcGIS.Mobile.WinForms.Map;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>
    /// M10: capturing a picture of a part starts the camera program beside the field program and
    /// keeps the picture it leaves, once its size is within the limit; the saved part's pictures
    /// show as thumbnails, and the checked ones are deleted.
    /// </summary>
    [Collection("Settings folder")]
    public class PictureTests
    {
        /// <summary>
        /// Reading the form's Handle creates its window and the map's, and the non-zero assert
        /// ensures the window exists before MapLayerManager is given the map.
        /// </summary>
        private static MapLayerManager Layers(Form mapForm, SELVEREN.Common.Data.IDataContainer<ProjectStorage> project)
        {
            var map = new Map();
            mapForm.Controls.Add(map);
            Assert.NotEqual(IntPtr.Zero, mapForm.Handle);
            var provision = Runner.NinjectKernel.Get<LicenseProvider<AspectLicense>>().GetStoredLicenseProvision(false);
            return new MapLayerManager(project.Storage, map, Resolution.QVGA, provision);
        }

        [Fact]
        public void CaptureImageRunsTheCameraThenThePartsPicturesAreViewedAndDeleted()
        {
            // The snap file is removed first, so its presence after the capture shows that this
            // run wrote it.
            if (File.Exists(Locations.ImageSnapPath))
                File.Delete(Locations.ImageSnapPath);
            var info = ProjectInfo.New();
            info.Name = "Pictures " + Guid.NewGuid().ToString("N");
            info.Location = "Farm 7";
            info.CreatedBy = "Ann";
            ProjectFactory.CreateProject(info, StorageEngine.SqlCe);

            var projectManager = Runner.NinjectKernel.Get<ProjectManager>();
            var project = ProjectFactory.GetProject(info, StorageEngine.SqlCe);
            projectManager.LoadProject(project);
            using (var mapForm = new Form())
            using (var form = new PartWorkflowForm())
            {
                var viewModel = new PartWorkflowViewModel(project, Layers(mapForm, project), new RecordingPrompter());
                var partType = new SpatialFeatureType("Points", ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point, Guid.NewGuid()) { IsNew = true };
                viewModel.LoadPart(new SpatialFeature(partType, Key.Empty, new ESRI.ArcGIS.Mobile.Geometries.Point(10, 20)), null);
                form.ViewModel = viewModel;
                Assert.False(viewModel.HasImages);

                viewModel.CaptureImageCommand.Execute(null);

                Assert.True(File.Exists(Locations.ImageSnapPath));
                // The size check runs on the file just written and must accept it before the
                // picture counts.
                Assert.True(PartWorkflowViewModel.IsSnappedImageResolutionAllowed());
                Assert.True(viewModel.HasImages);
                viewModel.SaveCommand.Execute(null);
            }

            // Edited again as the part menu's Edit loads it: the camera button shows the pictures.
            using (var mapForm = new Form())
            using (var form = new PartWorkflowForm())
            {
                var viewModel = new PartWorkflowViewModel(project, Layers(mapForm, project), new RecordingPrompter());
                // Single holds because the first session's save stored exactly one feature.
                var part = project.Storage.GetFeatureList().Single();
                viewModel.LoadPart(part, project.Storage.GetAttributeListForFeature(part.Key));
                form.ViewModel = viewModel;
                // -1 stays only if the viewer handler never runs.
                int thumbnails = -1;
                using (var dialogs = new Dialogs().When<PictureViewForm>(viewer =>
                {
                    var list = Ui.Field<ListView>(viewer, "listView1");
                    thumbnails = list.Items.Count;
                    // The first thumbnail is checked and menuItem2 then deletes the checked
                    // pictures; the confirmation's text is recorded by Dialogs, and the picture is
                    // gone afterwards.
                    list.Items[0].Checked = true;
                    Ui.Choose(viewer, "menuItem2");
                }))
                {
                    viewModel.CaptureImageCommand.Execute(null);
                    dialogs.Check();
                    Assert.Equal(new[] { "Delete 1 image?" }, dialogs.Messages);
                }
                Assert.Equal(1, thumbnails);
                Assert.False(viewModel.HasImages);
                viewModel.SaveCommand.Execute(null);
                // After the save, no ImageAttribute remains stored for the part.
                Assert.Empty(project.Storage.GetAttributeListForFeature(part.Key).OfType<ImageAttribute>());
            }
            // The project is unloaded so it is not left loaded for later tests in the same
            // collection.
            projectManager.UnloadCurrentProject();
        }
    }
}
