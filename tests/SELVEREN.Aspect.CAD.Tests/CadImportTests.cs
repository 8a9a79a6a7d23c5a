/*
 * Builds DWG drawings in code, lists their layers, and imports chosen layers into new projects
 * through CadImporter, DwgProcessor and EntityImporter. Each test instance gets its own temp
 * folder, created in the constructor and removed with all its contents by Dispose. MakeDrawing
 * fixes the content: five model-space entities across three layers, in WGS 84 degrees, with an
 * ESRI_PRJ record that the import requires. Tests check geometry types and coordinates converted
 * to Web Mercator, and that refused imports leave the project unchanged.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.CAD.Exceptions;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Projects;
using Xunit;
using Polyline = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace SELVEREN.Aspect.CAD.Tests
{
    /// <summary>
    /// Drawings made and saved through the drawing database stand-in, listed and imported into a new project as the
    /// desktop program's CAD import does.
    /// </summary>
    public class CadImportTests : IDisposable
    {
        /// <summary>
        /// Projection WKT stored in the drawing's ESRI_PRJ record, marking its coordinates as
        /// longitude and latitude in degrees.
        /// </summary>
        private const string Wgs84 = "GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]]," +
                                     "PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "cad-tests-" + Guid.NewGuid().ToString("N"));

        public CadImportTests() => Directory.CreateDirectory(_folder);

        public void Dispose() => Directory.Delete(_folder, true);

        /// <summary>
        /// A drawing in WGS 84 degrees: three points on "Poles", a line on "Fences", a closed square polyline on
        /// "Fields"; with the projection record unless told otherwise.
        /// </summary>
        private string MakeDrawing(bool withProjection = true)
        {
            // A new name per drawing, since one test can make more than one.
            string path = Path.Combine(_folder, Guid.NewGuid().ToString("N") + ".dwg");
            using (var database = new Database(true, true))
            {
                // The three layers are added to the table before any entity names them.
                var layers = (LayerTable)database.LayerTableId.Open(OpenMode.ForWrite);
                foreach (string name in new[] { "Poles", "Fences", "Fields" })
                    layers.Add(new LayerTableRecord { Name = name });

                var blocks = (BlockTable)database.BlockTableId.Open(OpenMode.ForRead);
                var modelSpace = (BlockTableRecord)blocks[BlockTableRecord.ModelSpace].Open(OpenMode.ForWrite);
                // Three points 0.001 degrees apart in longitude, at latitude 42.
                for (int i = 0; i < 3; i++)
                    modelSpace.AppendEntity(new DBPoint(new Point3d(-81 + i * 0.001, 42, 0)) { Layer = "Poles" });
                modelSpace.AppendEntity(new Line(new Point3d(-81, 42, 0), new Point3d(-81.002, 42, 0)) { Layer = "Fences" });
                // Four vertices with Closed set. The import turns them into a ring of five points,
                // with the first point repeated.
                var field = new Polyline { Layer = "Fields" };
                field.AddVertexAt(0, new Point2d(-81, 42), 0, 0, 0);
                field.AddVertexAt(1, new Point2d(-81, 42.001), 0, 0, 0);
                field.AddVertexAt(2, new Point2d(-80.999, 42.001), 0, 0, 0);
                field.AddVertexAt(3, new Point2d(-80.999, 42), 0, 0, 0);
                field.Closed = true;
                modelSpace.AppendEntity(field);

                if (withProjection)
                {
                    var dictionary = (DBDictionary)database.NamedObjectsDictionaryId.Open(OpenMode.ForWrite);
                    // Type code 1 holds the WKT text. Without this record the import is refused,
                    // as a test below checks.
                    dictionary.SetAt("ESRI_PRJ", new Xrecord { Data = new ResultBuffer(new TypedValue(1, Wgs84)) });
                }
                database.SaveAs(path, DwgVersion.Current);
            }
            return path;
        }

        private SqlCeProject NewProject()
        {
            string path = Path.Combine(_folder, "Site.jam");
            // Site.jam in the test's own folder, so there is one project per test.
            new SqlCeProjectCreator().CreateEmptyProject(path, new ProjectInfo { Name = "Site" });
            var project = new SqlCeProject(path);
            project.Open();
            return project;
        }

        private static void Import(SqlCeProject project, string drawing, string layer, string newLayerName, int cap = 1000)
        {
            // Imports one layer under a new name. The cap is the highest entity count the import
            // still accepts.
            new CadImporter(cap).CadImport(project, new FileInfo(drawing), new List<string> { layer }, new List<string> { newLayerName });
        }

        [Fact]
        public void LayerList_NamesEveryLayerOfTheDrawing()
        {
            using (var processor = new DwgProcessor())
            {
                Assert.True(processor.OpenDrawing(new FileInfo(MakeDrawing())));
                // Layer "0" comes first, ahead of the three layers in the order they were added.
                Assert.Equal(new[] { "0", "Poles", "Fences", "Fields" }, processor.GetAllLayerNames());
            }
        }

        [Fact]
        public void Import_ChosenLayers_BecomePartTypesWithTheirFeaturesInWebMercator()
        {
            string drawing = MakeDrawing();
            using (SqlCeProject project = NewProject())
            {
                // Built without a cap argument.
                var importer = new CadImporter();
                importer.CadImport(project, new FileInfo(drawing), new List<string> { "Fields" }, new List<string> { "CAD Fields" });
                // Set on this importer instance by importing a polygon layer.
                Assert.True(importer.DidAddCadPolygonLayer);
                // A second import into the same project adds a second part type.
                Import(project, drawing, "Poles", "CAD Poles");

                IProjectStorage storage = project.Storage;
                var types = storage.GetFeatureLayerList().ToDictionary(t => t.Name);
                Assert.Equal(GeometryType.Polygon, types["CAD Fields"].GeometryType);
                Assert.Equal(GeometryType.Point, types["CAD Poles"].GeometryType);

                var field = (Polygon)storage.GetFeatureListByType(types["CAD Fields"].LayerKey).Single().Geometry;
                // Four corners plus the closing point.
                Assert.Equal(5, field.GetPart(0).Count);
                // -81 degrees × 20037508.342789244 / 180 is about -9016878.75 m, compared to one
                // decimal place.
                Assert.Equal(-81 * 20037508.342789244 / 180, field.GetPart(0)[0].X, 1);

                var poles = storage.GetFeatureListByType(types["CAD Poles"].LayerKey);
                Assert.Equal(3, poles.Count);
                // Latitude 42 expressed in Web Mercator metres.
                Assert.Equal(5160979.44, ((Point)poles[0].Geometry).Coordinate.Y, 1);
            }
        }

        [Fact]
        public void Processor_ThatOpenedNoDrawing_Closes()
        {
            using (var processor = new DwgProcessor())
                Assert.False(processor.OpenDrawing(new FileInfo(Path.Combine(_folder, "Missing.dwg"))));
        }

        [Fact]
        public void EntityImport_ReportsSuccess_AndAMixedListLeavesTheEarlierLayerAsItWas()
        {
            using (SqlCeProject project = NewProject())
            {
                // Points are given directly in Web Mercator metres, without any drawing.
                EntityGeometry Pole(double x) => new EntityGeometry(AspectEntityType.Point) { GeometryCoordinates = new List<Coordinate> { new Coordinate(x, 5160979) } };
                IList<EntityGeometry> poles = new List<EntityGeometry> { Pole(-9016878), Pole(-9016868) };
                Assert.True(new EntityImporter().ImportEntitiesToDatabase(project, "CAD Poles", ref poles));

                IList<EntityGeometry> mixed = new List<EntityGeometry>
                {
                    Pole(-9016858),
                    new EntityGeometry(AspectEntityType.Polyline) { GeometryCoordinates = new List<Coordinate> { new Coordinate(-9016878, 5160979), new Coordinate(-9016858, 5160979) } }
                };
                // A list mixing a point with a line is refused as a whole.
                Assert.False(new EntityImporter().ImportEntitiesToDatabase(project, "CAD Poles", ref mixed));
                var layer = project.Storage.GetFeatureLayerList().Single();
                // Only the first two poles remain, because the third, from the refused list, was
                // not added.
                Assert.Equal(new[] { -9016878.0, -9016868.0 }, project.Storage.GetFeatureListByType(layer.LayerKey).Select(p => ((Point)p.Geometry).Coordinate.X).OrderBy(x => x));
            }
        }

        [Fact]
        public void Import_DrawingWithoutTheProjectionRecord_IsRefused()
        {
            string drawing = MakeDrawing(withProjection: false);
            using (SqlCeProject project = NewProject())
            {
                // The import throws before creating anything, so the project has no part type.
                Assert.Throws<NotSupportedCadFileFormatException>(() => Import(project, drawing, "Poles", "CAD Poles"));
                Assert.Empty(project.Storage.GetFeatureLayerList());
            }
        }

        [Fact]
        public void Import_DrawingWithMoreEntitiesThanTheCap_IsRefused()
        {
            string drawing = MakeDrawing();
            using (SqlCeProject project = NewProject())
            {
                // Five entities in model space: the cap counts them all, whichever layer is chosen.
                Assert.Throws<MaxImportableEntitiesExceededException>(() => Import(project, drawing, "Fences", "CAD Fences", cap: 4));
                // With the cap at 5, the same import passes because it equals the drawing's entity
                // count.
                Import(project, drawing, "Fences", "CAD Fences", cap: 5);
                Assert.Single(project.Storage.GetFeatureLayerList());
            }
        }
    }
}
