/*
 * Reprojects CAD entity points from one coordinate system to another, using WGS84 as the
 * intermediate system for each point. It yields one geometry per entity, keeping its kind, and
 * raises a progress event after each entity.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace SELVEREN.Aspect.CAD
{
	public class EntityConverter
	{
		public const string WebMercatorPrjString =
			"PROJCS[\"WGS_1984_Web_Mercator_Auxiliary_Sphere\",GEOGCS[\"GCS_WGS_1984\"," +
				"DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]]," +
				"PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]," +
				"PROJECTION[\"Mercator_Auxiliary_Sphere\"],PARAMETER[\"False_Easting\",0.0]," +
				"PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",0.0]," +
				"PARAMETER[\"Standard_Parallel_1\",0.0],PARAMETER[\"Auxiliary_Sphere_Type\",0.0]," +
				"UNIT[\"Meter\",1.0]]";

		public event EventHandler<CadProgressChangedEventArgs> ProgressChanged;

		public IList<EntityGeometry> ConvertEntityToGeometry(string currentProjection,
			string newProjection, ref IList<EntityData> entities)
		{
			if (string.IsNullOrEmpty(currentProjection)) return null;
			if (string.IsNullOrEmpty(newProjection)) return null;
			if (entities == null) return null;

			// Strips any surrounding parentheses, then a leading '1' and comma, so
			// "(1,PROJCS[...])" becomes "PROJCS[...]"; newProjection is passed on untrimmed.
			currentProjection = currentProjection.Trim(new[] { '(', ')' }).TrimStart('1').TrimStart(',');
			var geometries = new List<EntityGeometry>();

			// Both references are disposed once every entity has been converted.
			using (var currentRef = SpatialReference.Create(currentProjection))
			{
				using (var newRef = SpatialReference.Create(newProjection))
				{
					var progress = 0;
					foreach (var entity in entities)
					{
						var geoEntity = new EntityGeometry(entity.AspectType);
						var geometryCoordinates = new List<Coordinate>();
						for (int i = 0; i < entity.Points.Count; i++)
						{
							var coordinate = new Coordinate(entity.Points[i].X, entity.Points[i].Y);
							// Each point goes to WGS84 first and then into the target system, so
							// no direct transform between the two systems is needed.
							var wgsGeo = currentRef.ToWgs84(coordinate);
							var geo = newRef.FromWgs84(wgsGeo);
							geometryCoordinates.Add(geo);
						}
						geoEntity.AspectType = entity.AspectType;
						geoEntity.GeometryCoordinates = geometryCoordinates;
						geometries.Add(geoEntity);

						// Progress counts entities, not points, and ends at entities.Count;
						// IsComplete stays false here, even on the last entity.
						if (ProgressChanged != null)
						{
							var progressArg = new CadProgressChangedEventArgs
							{
								CurrentValue = ++progress,
								IsComplete = false,
								MaximumValue = entities.Count,
								Text = "Converting Layer to Aspect format..."
							};
							ProgressChanged(this, progressArg);
						}
					}
				}
			}
			return geometries;
		}
	}

	public enum AspectEntityType
	{
		Point,
		Polyline,
		Polygon
	}
}
