using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Common.Data;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.CAD
{
    /// <summary>
    /// Imports cad data into a project/projectstorage object.
    /// </summary>
    public class EntityImporter
    {
        #region Events
        /// <summary>
        /// Occurs when [progress changed].
        /// </summary>
        public event EventHandler<CadProgressChangedEventArgs> ProgressChanged;
        
 
        #endregion
        
        #region Properties
        
        /// <summary>
        /// Gets or sets a value indicating whether [did add cad point layer].
        /// </summary>
        /// <value><c>true</c> if [did add cad point layer]; otherwise, <c>false</c>.</value>
        public bool DidAddCadPointLayer { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether [did add cad polygon layer].
        /// </summary>
        /// <value><c>true</c> if [did add cad polygon layer]; otherwise, <c>false</c>.</value>
        public bool DidAddCadPolygonLayer { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether [did add cad polyline layer].
        /// </summary>
        /// <value><c>true</c> if [did add cad polyline layer]; otherwise, <c>false</c>.</value>
        public bool DidAddCadPolylineLayer { get; set; }
        /// <summary>
        /// Gets or sets the type of the current entity.
        /// </summary>
        /// <value>The type of the current entity.</value>
        public AspectEntityType CurrentEntityType { get; set; }
        #endregion

        #region Public Methods

        /// <summary>
        /// Imports the entities to database.
        /// </summary>
        /// <param name="project">The project.</param>
        /// <param name="userNamedlayer">The user namedlayer.</param>
        /// <param name="entities">The entities.</param>
        /// <returns></returns>
        public bool ImportEntitiesToDatabase(IDataContainer<ProjectStorage> project, string userNamedlayer,
                                             ref IList<EntityGeometry> entities)
        {
            //Test loading
            IProjectStorage projStorage = project.Storage;

            //See if there are any entities
            if (entities == null || entities.Count == 0)
            {
                // A null or empty list returns before the existing layer is removed, so storage
                // stays unchanged.
                return false;
            }

            //Current entity
            int currentEntity = 0;

            //Get the current DWG part to start with.
            SpatialFeatureType dwgPartType = projStorage.GetFeatureLayer(new LayerKey(userNamedlayer, Guid.Empty));

            //A mixed list is rejected before anything in storage is changed.
            foreach (EntityGeometry entityData in entities)
            {
                if (entityData.AspectType != entities[0].AspectType)
                {
                    return false;
                }
            }

            //If there is already a part here, remove it.
            if (dwgPartType != null)
            {
                // An existing layer with this name is replaced, not added to.
                projStorage.Remove(dwgPartType);
            }

            //Set the current entity type
            CurrentEntityType = entities[0].AspectType;

            //Go through the entities and add them
            foreach (EntityGeometry entityData in entities)
            {
                // Looked up again on each pass, because AddPart creates and adds the layer on the
                // first entity. Later entities then find that layer instead of creating another
                // one.
                dwgPartType = projStorage.GetFeatureLayer(new LayerKey(userNamedlayer, Guid.Empty));
                //Check to see if any of the features are different somehow. If they are then return false.
                if (CurrentEntityType != entityData.AspectType)
                {
                    // A mixed list is already rejected above, before storage is changed.
                    return false;
                }
                switch (entityData.AspectType)
                {
                    case AspectEntityType.Point:
                        // The flag holds only the result for the last entity of this type, not for
                        // all of them.
                        DidAddCadPointLayer = AddPartPoint(userNamedlayer, entityData, ref projStorage, dwgPartType);
                        break;
                    case AspectEntityType.Polyline:
                        DidAddCadPolylineLayer = AddPartPolyline(userNamedlayer, entityData, ref projStorage, dwgPartType);
                        break;
                    case AspectEntityType.Polygon:
                        DidAddCadPolygonLayer = AddPartPolygon(userNamedlayer, entityData, ref projStorage, dwgPartType);
                        break;
                }

                //raise an event
                if (ProgressChanged != null)
                {
                    // CurrentValue counts up from 1 to entities.Count, so the last event of the
                    // loop reports the full count.
                    CadProgressChangedEventArgs args = new CadProgressChangedEventArgs
                                                           {
                                                               CurrentValue = ++currentEntity,
                                                               IsComplete = false,
                                                               MaximumValue = entities.Count,
                                                               Text = "Importing Layer to Aspect..."
                                                           };
                    ProgressChanged(this, args);
                }
            }

            //raise an event or task completed
            if (ProgressChanged != null)
            {
                // IsComplete stays false even in this final event. Listeners see the end only
                // through the text or CurrentValue equal to MaximumValue.
                CadProgressChangedEventArgs args = new CadProgressChangedEventArgs
                {
                    CurrentValue = entities.Count,
                    IsComplete = false,
                    MaximumValue = entities.Count,
                    Text = "Done..."
                };
                ProgressChanged(this, args);
            }
            // True is returned once every entity has been processed.
            return true;
        }

        #endregion

        #region private methods

        /// <summary>
        /// Adds the part point.
        /// </summary>
        /// <param name="userNamedlayer">The user namedlayer.</param>
        /// <param name="entityData">The entity data.</param>
        /// <param name="projStorage">The proj storage.</param>
        /// <param name="dwgPartType">Type of the dwg part.</param>
        /// <returns></returns>
        private bool AddPartPoint(string userNamedlayer, EntityGeometry entityData, ref IProjectStorage projStorage,
                                  SpatialFeatureType dwgPartType)
        {
            try
            {
                return
                    AddPart(userNamedlayer, entityData, ref projStorage, dwgPartType,
                            GeometryType.Point);
            }
            catch (Exception e)
            {
                ErrorLogger.Error("Error adding cad point to project storage.");
                ErrorLogger.Error(e.Message);
                // Each wrapper logs the failure and returns false, so one bad entity does not stop
                // the import loop.
                return false;
            }
        }

        /// <summary>
        /// Adds the part polygon.
        /// </summary>
        /// <param name="userNamedlayer">The user namedlayer.</param>
        /// <param name="entityData">The entity data.</param>
        /// <param name="projStorage">The proj storage.</param>
        /// <param name="dwgPartType">Type of the dwg part.</param>
        /// <returns></returns>
        private bool AddPartPolygon(string userNamedlayer, EntityGeometry entityData, ref IProjectStorage projStorage,
                                    SpatialFeatureType dwgPartType)
        {
            try
            {
                return
                    AddPart(userNamedlayer, entityData, ref projStorage, dwgPartType,
                            GeometryType.Polygon);
            }
            catch (Exception e)
            {
                ErrorLogger.Error("Error adding cad Polygon to project storage.");
                ErrorLogger.Error(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Adds the part polyline.
        /// </summary>
        /// <param name="userNamedlayer">The user namedlayer.</param>
        /// <param name="entityData">The entity data.</param>
        /// <param name="projStorage">The proj storage.</param>
        /// <param name="dwgPartType">Type of the dwg part.</param>
        /// <returns></returns>
        private bool AddPartPolyline(string userNamedlayer, EntityGeometry entityData, ref IProjectStorage projStorage,
                                     SpatialFeatureType dwgPartType)
        {
            try
            {
                return
                    AddPart(userNamedlayer, entityData, ref projStorage, dwgPartType,
                            GeometryType.Polyline);
            }catch(Exception e)
            {
                ErrorLogger.Error("Error adding cad Polyline to project storage.");
                ErrorLogger.Error(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Adds the part.
        /// </summary>
        /// <param name="userNamedlayer">The user namedlayer.</param>
        /// <param name="entityData">The entity data.</param>
        /// <param name="projStorage">The proj storage.</param>
        /// <param name="dwgPartType">Type of the dwg part.</param>
        /// <param name="geometryType">Type of the geometry.</param>
        /// <returns></returns>
        private bool AddPart(string userNamedlayer, EntityGeometry entityData, ref IProjectStorage projStorage,
                                    SpatialFeatureType dwgPartType, GeometryType geometryType )
        {
            //Create it if it does not exists
            if (dwgPartType == null)
            {
                // The layer's geometry type comes from the first entity. ImportEntitiesToDatabase
                // rejects any entity of another type, so the layer keeps one type.
                dwgPartType = new SpatialFeatureType(userNamedlayer,
                                                     geometryType,
                                                     Guid.Empty);
                // The layer is added before any geometry check, so it stays in storage even when
                // every feature turns out invalid.
                projStorage.Add(dwgPartType);
            }
            
            //Add it to the project storage
            switch (geometryType)
            {
                case GeometryType.Point:
                    {
                        //Create the point and add it to the project
                        Point p = new Point(entityData.GeometryCoordinates[0]);
                        // Only the first coordinate is used, and an empty coordinate list throws.
                        // The wrapper then catches that.
                        SpatialFeature sfp = new SpatialFeature(dwgPartType, Key.Empty, p);

                        // Invalid or empty geometry is logged and skipped, and true is still
                        // returned.
                        if (!p.IsEmpty && p.IsValid)
                        {
                            projStorage.Add(sfp);
                        }
                        else
                        {
                            ErrorLogger.ErrorFormatted("Invalid point geometry in CAD import file: {0}", p.ToString());
                        }
                        break;
                    }
                case GeometryType.Polyline:
                    {
                        //Create the polyline and add it to the project
                        CoordinateCollection polyCoordinates = new CoordinateCollection(entityData.GeometryCoordinates);
                        Polyline polyline = new Polyline(polyCoordinates);
                        if(!polyline.IsEmpty && polyline.IsValid)
                        {
                            SpatialFeature sfPolyline = new SpatialFeature(dwgPartType, Key.Empty, polyline);
                            projStorage.Add(sfPolyline);
                        }else
                        {
                            ErrorLogger.ErrorFormatted("Invalid line geometry in CAD import file: {0}", polyline.ToString());
                        }
                        break;
                    }
                case GeometryType.Polygon:
                {
                    //Create the polygon and add it to the project
                    CoordinateCollection polyCoordinates = new CoordinateCollection(entityData.GeometryCoordinates);
                    Polygon polyline = new Polygon(polyCoordinates);
                    if (!polyline.IsEmpty && polyline.IsValid)
                    {
                        SpatialFeature sfPolyline = new SpatialFeature(dwgPartType, Key.Empty, polyline);
                        projStorage.Add(sfPolyline);
                    }
                    else
                    {
                        ErrorLogger.ErrorFormatted("Invalid polygon geometry in CAD import file: {0}", polyline.ToString());
                    }
                    break;
                }
            }
            
            // True means only that no exception was thrown; a skipped invalid feature returns true
            // as well.
            return true;
        }

        #endregion
    }
}
