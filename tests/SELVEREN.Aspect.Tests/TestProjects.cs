/*
 * Creates a project on disk for a test, records where its folder and project file lie, opens it on
 * demand and deletes the folder on Dispose. AddLayer gives tests a point layer to put features in,
 * and every layer it makes refers to the same fixed catalog id.
 */
using System;
using System.IO;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Data;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Features;

namespace SELVEREN.Aspect.Tests
{
    /// <summary>
    /// A project made through the library's factory in the program's project folder, removed when
    /// disposed.
    /// </summary>
    internal sealed class TestProject : IDisposable
    {
        /// <summary>
        /// A fixed catalog id stamped on every layer from AddLayer; no catalog with this id is
        /// created here.
        /// </summary>
        public static readonly Guid CatalogId = new Guid("6b1f7a52-3c1e-4c55-9a8e-2f8d1b4c7e01");

        public TestProject(string name)
        {
            Info = new ProjectInfo(Guid.NewGuid()) { Name = name, Location = "Field", CreatedBy = "tester", JobNumber = "J-1", Notes = "notes" };
            ProjectFactory.CreateProject(Info, StorageEngine.SqlCe);
            Directory = Path.Combine(Locations.ActiveProjectDirectory, Info.Id.ToString());
            // The path is the project's name plus the project extension inside its folder, and
            // SyncTests opens this path directly.
            FilePath = Path.Combine(Directory, Info.Name + "." + FileExtensions.Project);
        }

        public ProjectInfo Info { get; private set; }

        public string Directory { get; private set; }

        public string FilePath { get; private set; }

        public IDataContainer<ProjectStorage> Open()
        {
            // Every call returns a new, opened project that the caller must dispose. While one is
            // open, another open is refused with ItemLockedException, as ProjectTests checks.
            var project = ProjectFactory.GetProject(Info, StorageEngine.SqlCe);
            project.Open();
            return project;
        }

        /// <summary>
        /// Adds a point layer with its symbol to the project.
        /// </summary>
        public static SpatialFeatureType AddLayer(ProjectStorage storage, string name)
        {
            var symbol = SymbolSettings.New();
            // The symbol is stored first so that its key exists when the layer refers to it.
            storage.Add(symbol);
            var layer = new SpatialFeatureType(name, GeometryType.Point, CatalogId) { SymbolSettingsKey = symbol.Key, SpatialReferenceWkid = 102100 };
            storage.Add(layer);
            return layer;
        }

        public void Dispose()
        {
            // Deletes the folder with every file in it, and skips a folder that does not exist.
            if (System.IO.Directory.Exists(Directory))
            {
                System.IO.Directory.Delete(Directory, true);
            }
        }
    }
}
