/*
 * Creates a project file on disk for each test, optionally fills it with fixed part types and
 * features, and deletes it all on Dispose. The constructor creates an empty project, opens it,
 * then adds content through its storage. AddType stores a symbol before the part type that refers
 * to its key.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;

namespace SELVEREN.Aspect.GdbExporterApp.Tests
{
    /// <summary>
    /// A project in a temporary folder; with content, it holds two poles (points with an owner, a height, a label and a
    /// photo), a fence (a line of two parts) and a field (a polygon with a hole and a yield), in Web Mercator metres.
    /// </summary>
    internal sealed class TestProject : IDisposable
    {
        public TestProject(bool withContent)
        {
            // A fresh folder each time, so no test sees another's files.
            Folder = Path.Combine(Path.GetTempPath(), "gdbexporter-tests-" + Guid.NewGuid().ToString("N"));
            var info = new ProjectInfo(Guid.NewGuid()) { Name = "Site", Notes = "test site" };
            // As in the programs' project folder: one folder a project, named by its id.
            ProjectFolder = Path.Combine(Folder, info.Id.ToString());
            Directory.CreateDirectory(ProjectFolder);
            // The project file is named after the project, Site, with the project extension.
            string path = Path.Combine(ProjectFolder, info.Name + "." + FileExtensions.Project);
            new SqlCeProjectCreator().CreateEmptyProject(path, info);
            Project = new SqlCeProject(path);
            Project.Open();
            if (withContent) AddContent(Project.Storage);
        }

        /// <summary>The test's folder, where exports go.</summary>
        public string Folder { get; }

        public string ProjectFolder { get; }

        public SqlCeProject Project { get; }

        public IProjectStorage Storage => Project.Storage;

        private static SpatialFeatureType AddType(ProjectStorage storage, string name, GeometryType geometryType)
        {
            // Stored first, so its key can be read into the part type below.
            var symbol = SymbolSettings.New();
            storage.Add(symbol);
            var type = new SpatialFeatureType(name, geometryType, Guid.NewGuid()) { SymbolSettingsKey = symbol.Key };
            storage.Add(type);
            return type;
        }

        /// <summary>
        /// A closed square of five points, going up, right, down and back, with the first point
        /// repeated at the end.
        /// </summary>
        private static CoordinateCollection Ring(double x, double y, double size) => new CoordinateCollection
        {
            new Coordinate(x, y), new Coordinate(x, y + size), new Coordinate(x + size, y + size), new Coordinate(x + size, y), new Coordinate(x, y)
        };

        private static void AddContent(ProjectStorage storage)
        {
            var poles = AddType(storage, "Poles", GeometryType.Point);
            for (int i = 0; i < 2; i++)
            {
                // The poles stand 10 m apart in x at the same y, and each label sits on its pole.
                var pole = new SpatialFeature(poles, Key.Empty, new Point(-9016878 + i * 10, 5169235));
                storage.Add(pole);
                storage.Add(pole, new StringAttribute("Owner", "Owner " + i));
                storage.Add(pole, new IntegerAttribute("Height", 10 + i));
                storage.Add(pole, new FeatureLabel { Text = "P" + i, Location = new Point(-9016878 + i * 10, 5169235) });
                // Each photo is written as a 4x4 JPEG to a temp file, added as an attribute, and
                // the temp file then deleted.
                string photo = Path.GetTempFileName();
                using (var bitmap = new Bitmap(4, 4)) bitmap.Save(photo, ImageFormat.Jpeg);
                storage.Add(pole, new JpegImageAttribute("Photo", photo));
                File.Delete(photo);
            }

            var fences = AddType(storage, "Fences", GeometryType.Polyline);
            // Two separate parts make the fence one feature with two lines.
            var fence = new Polyline(new[]
            {
                new CoordinateCollection { new Coordinate(-9016900, 5169200), new Coordinate(-9016800, 5169200) },
                new CoordinateCollection { new Coordinate(-9016800, 5169300), new Coordinate(-9016700, 5169300) }
            });
            storage.Add(new SpatialFeature(fences, Key.Empty, fence));

            var fields = AddType(storage, "Fields", GeometryType.Polygon);
            // A 100 m square with a 10 m hole whose corner is 20 m in from the outer corner, so
            // the hole lies fully inside, giving an area of 9900.
            var outline = new Polygon(Ring(-9017000, 5169000, 100));
            outline.AddHole(Ring(-9016980, 5169020, 10));
            var field = new SpatialFeature(fields, Key.Empty, outline);
            storage.Add(field);
            storage.Add(field, new DoubleAttribute("Yield", 2.5));
        }

        public void Dispose()
        {
            // The project is closed first so that its file is no longer in use when the folder
            // holding it is deleted.
            Project.Dispose();
            Directory.Delete(Folder, true);
        }
    }
}
