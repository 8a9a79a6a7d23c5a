using System;
using System.IO;
using System.Windows.Forms;
using Ninject;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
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
    /// keeps the picture it leaves, once its size is within the limit.
    /// </summary>
    [Collection("Settings folder")]
    public class PictureTests
    {
        [Fact]
        public void CaptureImageRunsTheCameraAndAddsItsPictureToThePart()
        {
            if (File.Exists(Locations.ImageSnapPath))
                File.Delete(Locations.ImageSnapPath);
            var info = ProjectInfo.New();
            info.Name = "Pictures " + Guid.NewGuid().ToString("N");
            info.Location = "Farm 7";
            info.CreatedBy = "Ann";
            ProjectFactory.CreateProject(info, StorageEngine.SqlCe);
            var provision = Runner.NinjectKernel.Get<LicenseProvider<AspectLicense>>().GetStoredLicenseProvision(false);

            var projectManager = new ProjectManager();
            var project = ProjectFactory.GetProject(info, StorageEngine.SqlCe);
            projectManager.LoadProject(project);
            using (var mapForm = new Form())
            using (var form = new PartWorkflowForm())
            {
                var map = new Map();
                mapForm.Controls.Add(map);
                Assert.NotEqual(IntPtr.Zero, mapForm.Handle);
                var layers = new MapLayerManager(project.Storage, map, Resolution.QVGA, provision);
                var viewModel = new PartWorkflowViewModel(project, layers, new RecordingPrompter());
                var partType = new SpatialFeatureType("Points", ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point, Guid.NewGuid());
                viewModel.LoadPart(new SpatialFeature(partType, Key.Empty, new ESRI.ArcGIS.Mobile.Geometries.Point(10, 20)), null);
                form.ViewModel = viewModel;
                Assert.False(viewModel.HasImages);

                viewModel.CaptureImageCommand.Execute(null);

                Assert.True(File.Exists(Locations.ImageSnapPath));
                Assert.True(PartWorkflowViewModel.IsSnappedImageResolutionAllowed());
                Assert.True(viewModel.HasImages);
            }
            projectManager.UnloadCurrentProject();
        }
    }
}
