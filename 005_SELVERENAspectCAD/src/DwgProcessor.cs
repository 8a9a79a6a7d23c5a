using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Exception = Autodesk.AutoCAD.Runtime.Exception;

using SELVEREN.Aspect.CAD;

namespace SELVEREN.Aspect.CAD
{
    /// <summary>
    /// Encapsulates the working functions of the DWG Import
    /// </summary>
    public class DwgProcessor : IDisposable
    {
        #region MemberVariables

        /// <summary>
        /// Shared by every instance, so the host services are registered with the runtime only once
        /// per process, by whichever instance is constructed first.
        /// </summary>
        static RealDwgHostServices realDWGHost;
        /// <summary>
        /// A default plane, shared by all instances, used to project every 3D point onto 2D through
        /// Convert2d.
        /// </summary>
        static private readonly Plane ConversionPlane = new Plane();
        //this is the Database we are going to work with
        //it is the one that has been opened with ReadDwgFile
        private Autodesk.AutoCAD.DatabaseServices.Database _curDwg;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="DwgProcessor"/> class.
        /// </summary>
        public DwgProcessor()
        {
            //In order to use ObjectDBX functions
            //the host services have to be registered once
            //with the runtime system.
            if (realDWGHost == null)
            {
                // The null check and this assignment are not locked, so two threads constructing
                // the first instance together could both initialize the runtime.
                realDWGHost = new RealDwgHostServices();
                Autodesk.AutoCAD.Runtime.RuntimeSystem.Initialize(realDWGHost, 1033);
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the current Dwg.
        /// </summary>
        /// <value>The current Dwg.</value>
        public Autodesk.AutoCAD.DatabaseServices.Database CurDwg
        {
            get { return _curDwg; }
            set { _curDwg = value; }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Initializes a drawing
        /// </summary>
        /// <returns>true or false - if false your work is not finished yet</returns>
        public bool CreateDrawing()
        {
            //bail out if already created
            if (alreadyInUse())
                return false;

            // Replaces the current database only when alreadyInUse reports none is held, so an
            // open drawing is never silently dropped.
            _curDwg = new Database(true, true);

            return true;
        }

        /// <summary>
        /// Disposes CAD database file
        /// </summary>
        public void Dispose()
        {
            // Nothing is released if no drawing was ever created or opened, because _curDwg is still null then.
            if (_curDwg != null)
                _curDwg.Dispose();
        }

        /// <summary>
        /// Gets the ad DWG geo data.
        /// </summary>
        /// <returns></returns>
        public GeoLocationData GetAdDwgGeoData()
        {
            // The copy is returned instead of the opened source object, which is disposed when the
            // using block ends.
            GeoLocationData geoLoc = new GeoLocationData();

            try
            {
                // Any failure, such as a drawing with no geo location object, is swallowed by the
                // catch below and turns into a null result.
                using (GeoLocationData srcLoc = _curDwg.GeoDataObject.Open(OpenMode.ForRead) as GeoLocationData)
                {
                    geoLoc.CopyFrom(srcLoc);
                }

                return geoLoc;
            }
            catch (System.Exception)
            {

            }
            // Null tells callers that no location data could be read; HasGeoLocationDataDwgFile
            // relies on this.
            return null;
        }

        /// <summary>
        /// Gets all layer names.
        /// </summary>
        /// <returns></returns>
        public List<string> GetAllLayerNames()
        {
            List<string> results = new List<string>();

            // Includes every layer in the table, so hidden, frozen and empty layers are listed
            // too.
            using (LayerTable layerTable = _curDwg.LayerTableId.Open(OpenMode.ForRead) as LayerTable)
            {
                foreach (ObjectId layerID in layerTable)
                {
                    using (LayerTableRecord record = layerID.Open(OpenMode.ForRead) as LayerTableRecord)
                    {
                        results.Add(record.Name);
                    }
                }
            }

            return results;
        }

        /// <summary>
        /// This function gets the count of all entities on the model space of the current drawing
        /// </summary>
        /// <returns></returns>
        public int GetCountOfAllEntitiesOnMsLayer()
        {
            int result = 0;

            using (BlockTable bt = _curDwg.BlockTableId.Open(OpenMode.ForRead) as BlockTable)
            {
                // Counts only direct children of model space; a block reference counts as one,
                // whatever it contains.
                using (BlockTableRecord btr = bt[BlockTableRecord.ModelSpace].Open(OpenMode.ForRead) as BlockTableRecord)
                {
                    foreach (ObjectId id in btr)
                        result++;
                }
            }

            return result;
        }


        /// <summary>
        /// Gets the ESRI DWG coordinate system.
        /// </summary>
        /// <returns></returns>
        public string GetEsriDwgCoordinateSystem()
        {
            using (DBDictionary imagesDict = _curDwg.NamedObjectsDictionaryId.Open(OpenMode.ForRead) as DBDictionary)
            {
                try
                {
                    // This first lookup only checks that the entry exists; if it is missing, GetAt
                    // throws and the catch below returns an empty string.
                    imagesDict.GetAt("ESRI_PRJ");
                    using (Xrecord xRec = (Xrecord)imagesDict.GetAt("ESRI_PRJ").Open(OpenMode.ForRead))
                    {
                        ResultBuffer rbuf = xRec.Data;
                        if (rbuf != null)
                        {
                            // The text is whatever ResultBuffer.ToString produces, not just the
                            // raw projection string. IsValidFileFormat only checks that it is
                            // non-empty.
                            return rbuf.ToString();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Only this error status is handled here. Any other AutoCAD exception is
                    // rethrown, and exceptions that are not AutoCAD exceptions are never caught.
                    if (Autodesk.AutoCAD.Runtime.ErrorStatus.ExceptionRaised == ex.ErrorStatus)
                    {
                        return string.Empty;
                    }
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Gets the list of points from all entitys on layer.
        /// </summary>
        /// <param name="layerName">Name of the layer.</param>
        /// <returns></returns>
        public List<EntityData> GetListOfPointsFromAllEntitysOnLayer(string layerName)
        {
            //get all entity Id's from the given layer in the current drawing
            List<ObjectId> idList = GetAllEntitysFromMSOnLayer(layerName);
            // Entities that give no points, or cannot be handled, are simply left out, so the list
            // can be shorter than the ID list.
            List<EntityData> entityList = new List<EntityData>();

            foreach (ObjectId id in idList)
            {
                //open the entities for read and transform the datastucture
                using (Entity entity = id.Open(OpenMode.ForRead) as Entity)
                {
                    //Check For null in case entity is not returned
                    if (entity == null)
                        continue;

                    //extract from the entity
                    ExtractFromEntity(entity, entityList);
                }
            }

            //return the new structure to the caller
            return entityList;
        }

        /// <summary>
        /// Extracts from entity.
        /// </summary>
        /// <param name="entity">The entity.</param>
        /// <param name="entityList">The entity list.</param>
        private void ExtractFromEntity(Entity entity, List<EntityData> entityList)
        {
            //is the current Entity directly transformable
            //we currently support curves and dbPoints and Polylines 
            EntityData entityData = GetPointsFromEntity(entity);

            //if not then try to explode
            if (entityData == null)
            {
                //get the current one level expanded one
                DBObjectCollection expandedEntities = new DBObjectCollection();
                // A failed explode leaves the entity and its pieces out without logging. Pieces
                // added before the failure stay in the list.
                try
                {
                    // Explode expands only one level; nested pieces are handled by the recursion
                    // below.
                    entity.Explode(expandedEntities);
                    //if the explodedEntities is empty the recursion is done

                    if (expandedEntities.Count > 0)
                    {
                        foreach (DBObject dbo in expandedEntities)
                        {
                            // Exploded pieces are new objects that do not belong to the database,
                            // so each one is disposed here.
                            using (dbo)
                            {
                                // Pieces that are not entities, or are not visible, are skipped
                                // along with anything nested inside them.
                                Entity expandedEntity = dbo as Entity;
                                //recursive call of the function
                                if (expandedEntity != null && expandedEntity.Visible)
                                    ExtractFromEntity(expandedEntity, entityList);
                            }
                        }
                    }
                }
                catch
                {
                    //not part of this show - user didn't care	or our support yet - error handling here	
                }
            }
            else if (entityData.Points.Count > 0)
            {
                //add the points	to our specified data structure
                entityList.Add(entityData);
            }
        }

        /// <summary>
        /// Determines whether [has geo location data dwg file].
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if [has geo location data dwg file]; otherwise, <c>false</c>.
        /// </returns>
        public bool HasGeoLocationDataDwgFile()
        {
            using (GeoLocationData geoloc = GetAdDwgGeoData())
            {
                if (geoloc != null)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// Determines whether [is valid file format].
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if [is valid file format]; otherwise, <c>false</c>.
        /// </returns>
        public bool IsValidFileFormat()
        {
            bool isValidFile = false;
            string result = GetEsriDwgCoordinateSystem();
            if (string.IsNullOrEmpty(result))
            {
                isValidFile = false;
            }
            else
            {
                isValidFile = true;
            }
            return isValidFile;
        }

        /// <summary>
        /// Opens the drawing.
        /// </summary>
        /// <param name="fileName">The filename.</param>
        /// <returns>true or false - true means everything worked out nice</returns>
        public bool OpenDrawing(FileInfo fileName)
        {
            //give it a try

            //we don't want to lock the file so use FileShare.Read
            //for rw access use FileShare.ReadWrite
            return openDwgFile(fileName, FileShare.Read);
        }

        /// <summary>
        /// Opens the drawing for write.
        /// </summary>
        /// <returns></returns>
        public bool OpenDrawingForWrite(FileInfo fileName)
        {
            //for writing into a dwg use the open with FileShare.ReadWrite
            return openDwgFile(fileName, FileShare.ReadWrite);
        }

        /// <summary>
        /// Saves the DWG file.
        /// </summary>
        /// <returns></returns>
        public bool SaveDwgFile()
        {
            try
            {
                _curDwg.Save();
            }
            catch (System.Exception)
            {
                return false;
            }

            return true;
        }

        #endregion

        #region private methods

        /// <summary>
        /// This function collects all entities of the actual CAD data base that are on a certain Layer 
        /// and returns their ObjectIDs in a List<ObjectID> structure
        /// </summary>
        /// <param name="layerName">Name of the layer.</param>
        /// <returns></returns>
        private List<ObjectId> GetAllEntitysFromMSOnLayer(string layerName)
        {
            // Only model space is searched; entities on the layer in paper space or inside block
            // definitions are not found.
            List<ObjectId> entityIds = new List<ObjectId>();

            using (BlockTable bt = _curDwg.BlockTableId.Open(OpenMode.ForRead) as BlockTable)
            {
                using (BlockTableRecord btr = bt[BlockTableRecord.ModelSpace].Open(OpenMode.ForRead) as BlockTableRecord)
                {
                    foreach (ObjectId id in btr)
                    {
                        using (Entity dbo = id.Open(OpenMode.ForRead) as Entity)
                        {
                            // The match is an exact, case-sensitive string comparison, and a
                            // non-entity in model space would make dbo null here.
                            if (dbo.Layer == layerName)
                                entityIds.Add(dbo.ObjectId);
                        }
                    }
                }
            }

            return entityIds;
        }

        /// <summary>
        /// This function tries to extract the necessary geometry information from an Entity
        /// </summary>
        /// <param name="entity">The entity.</param>
        /// <returns></returns>
        private EntityData GetPointsFromEntity(Entity entity)
        {
            //the EntityData object we return containing all necessary information for Esri import
            EntityData result = new EntityData
                                    {
                                        Points = new List<Point2d>()
                                    };

            //the current point we have
            Point2d currentPoint;

            //bail out on invalid entities
            if (entity == null)
                return result;

            //give us saving of the entities name
            result.EntityType = entity.GetType().Name;

            //we do not support MTexts as they cannot be exploded easily (replicate by cls?)
            if ((entity is MText) || (entity is DBText) || (entity is BlockReference) ||
                (entity is Solid3d))
                return result;

            //is it a curve
            Curve dbCrve = entity as Curve;
            // Open curves of every type, and closed curves that are not polylines, are sampled
            // here. Polyline types are handled in the next branch by exploding them.
            if (dbCrve != null && !(dbCrve is Polyline) && !(dbCrve is Polyline2d) && !(dbCrve is Polyline3d))
            {
                //if all else is failing chop it into 20 pieces
                int steps = (entity is Line) ? 2 : 20;

                //remember the length of the vector
                double length = dbCrve.EndParam - dbCrve.StartParam;

                //go get our points
                for (int i = 0; i < steps; i++)
                {
                    // Samples evenly by parameter from StartParam to EndParam inclusive. With 20
                    // steps over 0..1, i=19 gives 1, the end point. A line uses 2 steps, its two
                    // end points.
                    currentPoint =
                        dbCrve.GetPointAtParameter(dbCrve.StartParam + i * length / (steps - 1)).Convert2d(
                            ConversionPlane);

                    result.Points.Add(currentPoint);
                }

                // The Closed flag sets the type. An open polyline gets neither branch and falls
                // through to return null, so the caller tries to explode it.
                result.AspectType = (dbCrve.Closed) ? AspectEntityType.Polygon : AspectEntityType.Polyline;

                return result;
            }
            else if (dbCrve != null && dbCrve.Closed)
            {
                // Each segment of the closed polyline is sampled, and points are joined in the
                // order the segments come out of Explode.
                DBObjectCollection expandedEntities = new DBObjectCollection();
                //need to explode out the polyline
                try
                {
                    entity.Explode(expandedEntities);
                    if (expandedEntities.Count > 0)
                    {
                        foreach (DBObject dbo in expandedEntities)
                        {
                            using (dbo)
                            {
                                Curve dbCurv = dbo as Curve;
                                if (dbCurv != null && dbCurv.Visible)
                                {
                                    //if all else is failing chop it into 20 pieces
                                    int steps = (dbCurv is Line) ? 2 : 20;

                                    double length = dbCurv.EndParam - dbCurv.StartParam;

                                    for (int i = 0; i < steps; i++)
                                    {
                                        try
                                        {
                                            currentPoint =
                                                dbCurv.GetPointAtParameter(dbCurv.StartParam + i * length / (steps - 1))
                                                    .Convert2d(ConversionPlane);
                                            // Points within 1e-7 of the previous one are dropped,
                                            // so the shared end and start of neighbouring segments
                                            // appear only once.
                                            if (result.Points.Count > 0)
                                            {
                                                Point2d lastPoint = result.Points[result.Points.Count - 1];
                                                if (
                                                    (Math.Abs(lastPoint.X - currentPoint.X) > 0.0000001) ||
                                                    (Math.Abs(lastPoint.Y - currentPoint.Y) > 0.0000001))
                                                {
                                                    result.Points.Add(currentPoint);
                                                }
                                            }
                                            else
                                            {
                                                result.Points.Add(currentPoint);
                                            }
                                        }
                                        catch (System.Exception ex)
                                        {
                                            // A single failed sample is logged and skipped, so the
                                            // polygon is kept with one point fewer.
                                            SELVEREN.Common.Logging.ErrorLogger.Error("Getting a point from the CAD curve failed.");
                                            SELVEREN.Common.Logging.ErrorLogger.Error(ex.Message, ex);
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Set even when no points were collected; the caller then drops the result
                    // because its point list is empty.
                    result.AspectType = AspectEntityType.Polygon;
                    return result;

                }
                catch (System.Exception ex)
                {
                    // Returning null makes ExtractFromEntity try to explode the entity once more.
                    SELVEREN.Common.Logging.ErrorLogger.Error("Extracting the CAD Polyline failed.");
                    SELVEREN.Common.Logging.ErrorLogger.Error(ex.Message, ex);
                    //not part of this show - user didn't care or our support yet - error handling here
                    return null;
                }
            }

            DBPoint dbpoint = entity as DBPoint;
            if (dbpoint != null)
            {
                //easy one
                result.Points.Add(dbpoint.Position.Convert2d(ConversionPlane));
                result.AspectType = AspectEntityType.Point;
                return result;
            }

            //is it a face
            Face face = entity as Face;

            if (face != null)
            {
                //easy one
                for (short i = 0; i < 4; i++)
                {
                    // Always four corners. A triangular face repeats a vertex, so the polygon gets
                    // a duplicate point.
                    result.Points.Add(face.GetVertexAt(i).Convert2d(ConversionPlane));
                }

                result.AspectType = AspectEntityType.Polygon;
                return result;
            }

            //is it a solid
            Solid solid = entity as Solid;

            if (solid != null)
            {
                //easy one
                for (short i = 0; i < 4; i++)
                {
                    // The points are taken in index order as given; the stored corner order of a
                    // solid is not reordered here.
                    result.Points.Add(solid.GetPointAt(i).Convert2d(ConversionPlane));
                }

                result.AspectType = AspectEntityType.Polygon;
                return result;

            }

            //give up
            return null;
        }

        /// <summary>
        /// Alreadies the in use.
        /// </summary>
        /// <returns></returns>
        private bool alreadyInUse()
        {
            if (_curDwg != null)
            {
                // The user sees a dialog even when this is called from non-interactive code, and
                // the caller just gets false.
                MessageBox.Show("Already opened..." + _curDwg.Filename);
                return true;
            }

            return false;
        }


        /// <summary>
        /// Opens the DWG file.
        /// </summary>
        /// <param name="fileName">Name of the file.</param>
        /// <param name="mode">The mode.</param>
        /// <returns></returns>
        private bool openDwgFile(FileInfo fileName, FileShare mode)
        {
            //FIRST SECURITY CHECK:
            //The file has to exist obviously

            if (!fileName.Exists)
                return false;

            //bail out if already filled
            if (alreadyInUse())
                return false;

            //file has to exist and not be open
            if (fileName.Exists)
            {
                // The non-creating constructor is needed here, because ReadDwgFile fills a
                // database that is still empty.
                try
                {
                    //Loading the DWG correctly
                    //the following constructor should be used
                    //It tells the constructor to not create a new one
                    //and use ObjectDbx instead of the full blown object model

                    _curDwg = new Database(false, true);
                    //call the actual read function
                    _curDwg.ReadDwgFile(fileName.FullName, mode, false, string.Empty);

                    //tell .NET that it is the current one
                    HostApplicationServices.WorkingDatabase = _curDwg;

                    return true;
                }
                catch (System.Exception ex)
                {
                    // _curDwg is already assigned before ReadDwgFile runs, so after a failed read
                    // it is released and cleared here, and alreadyInUse does not report it as open.
                    if (_curDwg != null)
                    {
                        _curDwg.Dispose();
                        _curDwg = null;
                    }
                    MessageBox.Show("Error Reading Database file." + ex);
                }

                return false;
            }

            return false;
        }
        #endregion
    }

    /// <summary>
    /// This helper class will contain Geometry information plus name of the enity
    /// </summary>
    public class EntityData
    {
        /// <summary>
        /// Set from the runtime class name of the source entity, even when its geometry came from
        /// exploded pieces.
        /// </summary>
        public string EntityType;
        public AspectEntityType AspectType;
        public List<Point2d> Points;
    }
}
