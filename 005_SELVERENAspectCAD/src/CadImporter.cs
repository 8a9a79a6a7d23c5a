/*
 * Imports one chosen layer of a CAD drawing into a project. CadImport opens the file through
 * DwgProcessor, rejects invalid formats and drawings over the entity limit, then runs three stages
 * for the layer: extracting entity points, converting them to map geometry with EntityConverter,
 * and writing them with EntityImporter. Progress from the converter and importer is relayed
 * through this object's ProgressChanged event, and the layer-added flags are copied from the
 * importer after each layer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using SELVEREN.Aspect.CAD.Exceptions;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;

namespace SELVEREN.Aspect.CAD
{
    public class CadImporter
    {
        #region Properties

        public bool DidAddCadPointLayer { get; set; }

        public bool DidAddCadPolygonLayer { get; set; }

        public bool DidAddCadPolylineLayer { get; set; }

        /// <summary>
        /// Upper bound on the entity count CadImport accepts; a count equal to it still passes
        /// because the check is strictly greater-than.
        /// </summary>
        public int TotalImportableEntities { get; set; }
        #endregion

        public CadImporter()
        {
            // With this default, a drawing reporting 1000 entities imports, and one reporting 1001
            // throws MaxImportableEntitiesExceededException.
            TotalImportableEntities = 1000;
        }

        public CadImporter(int maxNumberEntities)
        {
            TotalImportableEntities = maxNumberEntities;
        }

        /// <summary>
        /// Each selectedLayers entry is paired by index with userNamedLayers, whose entry names the
        /// layer written to the project. Failures from opening, converting or importing propagate
        /// to the caller after the using block disposes the processor.
        /// </summary>
        public void CadImport(IDataContainer<ProjectStorage> project, FileInfo cadFileInfo, IList<string> selectedLayers, IList<string> userNamedLayers)
        {
            // More than one selected layer is rejected before the drawing is opened; an empty list
            // still opens and validates the file but imports nothing.
            if (selectedLayers.Count > 1)
                throw new NotSupportedException("Importing more than one layer at a time has not been tested and is currently unsupported.");
            using (DwgProcessor cadLayer = new DwgProcessor())
            {

                cadLayer.OpenDrawing(cadFileInfo);

                if (!(cadLayer.IsValidFileFormat()))
                {
                    throw new NotSupportedCadFileFormatException(String.Format("Cad file is in an unsupported format."));
                }

                // The limit uses the count from GetCountOfAllEntitiesOnMsLayer, taken once before
                // the loop rather than per selected layer.
                int entCount = cadLayer.GetCountOfAllEntitiesOnMsLayer();

                // There are a limit of objects that can be added to a map at one time.  We currently have checked any attempt to add an
                // object way over the limit and not allowed the import.  Not sure how close you need to get to the max before problems occur.
                if (entCount > TotalImportableEntities)
                {
                    string errorMessage = string.Format("Max number of objects in CAD layer can not exceed {0} entities.", TotalImportableEntities);
                    throw new MaxImportableEntitiesExceededException(errorMessage);
                }

                for (int i = 0; i < selectedLayers.Count; i++)
                {
                    // Stage reports are raised only when ProgressChanged has subscribers. Each
                    // starts CurrentValue at 0 with IsComplete false; the first uses a maximum of
                    // 100, the later ones the entity and geometry counts.
                    var layerName = selectedLayers[i];

                    // CAD files can store the entity data several different ways.  This call will 
                    // extract the points and hardware data needed to build map objects.
                    if (ProgressChanged != null)
                        ProgressChanged(this, new CadProgressChangedEventArgs()
                            {
                                CurrentValue = 0,
                                IsComplete = false,
                                MaximumValue = 100,
                                Text = "Extracting geometry from CAD file..."
                            });
                    IList<EntityData> entList = cadLayer.GetListOfPointsFromAllEntitysOnLayer(layerName);

                    // Get CAD file meta data.  There was not an exact match, so we use the cloest match we could find.
                    if (ProgressChanged != null)
                        ProgressChanged(this, new CadProgressChangedEventArgs()
                        {
                            CurrentValue = 0,
                            IsComplete = false,
                            MaximumValue = entList.Count,
                            Text = "Converting Layer to Aspect format..."
                        });
                    // The drawing's coordinate system string goes to the converter with the fixed
                    // Web Mercator auxiliary sphere projection text; entList is passed by ref, so
                    // the converter may replace the list.
                    string wkid = cadLayer.GetEsriDwgCoordinateSystem();
                    var entityConverter = new EntityConverter();
                    // The handler is attached only for this conversion and detached right after,
                    // so the converter keeps no reference back to this importer.
                    entityConverter.ProgressChanged += EntProgressChanged;
                    var entityCoordinates = entityConverter.ConvertEntityToGeometry(wkid, "PROJCS[\"WGS_1984_Web_Mercator_Auxiliary_Sphere\",GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],PROJECTION[\"Mercator_Auxiliary_Sphere\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",0.0],PARAMETER[\"Standard_Parallel_1\",0.0],PARAMETER[\"Auxiliary_Sphere_Type\",0.0],UNIT[\"Meter\",1.0]]", ref entList);
                    entityConverter.ProgressChanged -= EntProgressChanged;

                    if (ProgressChanged != null)
                        ProgressChanged(this, new CadProgressChangedEventArgs()
                        {
                            CurrentValue = 0,
                            IsComplete = false,
                            MaximumValue = entityCoordinates.Count,
                            Text = "Importing Layer to Aspect..."
                        });
                    var entityImporter = new EntityImporter();
                    entityImporter.ProgressChanged += EntProgressChanged;
                    entityImporter.ImportEntitiesToDatabase(project, userNamedLayers[i], ref entityCoordinates);
                    entityImporter.ProgressChanged -= EntProgressChanged;

                    // The flags are overwritten on each pass, so after the loop they describe the
                    // last layer imported.
                    this.DidAddCadPointLayer = entityImporter.DidAddCadPointLayer;
                    this.DidAddCadPolygonLayer = entityImporter.DidAddCadPolygonLayer;
                    this.DidAddCadPolylineLayer = entityImporter.DidAddCadPolylineLayer;
                }
            }
        }

        /// <summary>
        /// Re-raises a stage event unchanged but with this importer as sender, so subscribers see
        /// one source for all stages.
        /// </summary>
        private void EntProgressChanged(object sender, CadProgressChangedEventArgs e)
        {
            if (ProgressChanged != null)
                ProgressChanged(this, e);
        }

        public event EventHandler<CadProgressChangedEventArgs> ProgressChanged;
    }

    /// <summary>
    /// Pairs an Aspect entity type with its map coordinates; GeometryCoordinates is not set by the
    /// constructor and stays null until assigned.
    /// </summary>
    public class EntityGeometry
    {
        public EntityGeometry(AspectEntityType aspectType)
        {
            AspectType = aspectType;
        }
        
        public AspectEntityType AspectType { get; set; }
        
        public List<ESRI.ArcGIS.Mobile.Geometries.Coordinate> GeometryCoordinates { get; set; }
    }
}
