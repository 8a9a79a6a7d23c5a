using System.Collections.Generic;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Client.Tasks;

namespace SELVEREN.Aspect.Projection
{
    /// <summary>
    /// Reprojects graphics in place by sending them to the public ArcGIS Online geometry service.
    /// </summary>
    public class ArcGISOnlineGraphicProjector: IGraphicProjector
    {
        // This is the task url for the GeometryService hosted by ArcGIS Online
        // You must use GeometryService to transform spatial reference for any geometry data
        // that is not in spatial reference 102100 (Web Mercator)
        private const string TaskUrl = "http://tasks.arcgisonline.com/ArcGIS/rest/services/Geometry/GeometryServer";

        // WARNING: If you need to project a high volume of graphics, do not use the ArcGIS Online
        // Geometry Service REST API which is a public service with limited capacity. Instead, DOWNLOAD
        // the Geometry Server and HOST a service on your organization's servers for your own use.
        //
        // http://sampleserver1.arcgisonline.com/ArcGIS/rest/info/Useful_Servers#GeometryServer

        public void ProjectGraphics(IList<Graphic> graphics, SpatialReference targetSpatialReference)
        {
            var geometryService = new GeometryService(TaskUrl);
            // Send the graphics to be projected into the target spatial reference
            IList<Graphic> projectedGraphics = geometryService.Project(graphics, targetSpatialReference);
            // Results are matched to inputs by position, so the service must return them in input
            // order; if it returns fewer, the remaining graphics keep their old geometry.
            for (int i = 0; i < projectedGraphics.Count; i++)
            {
                graphics[i].Geometry = projectedGraphics[i].Geometry;
            }
        }
    }
}
