/*
 * Converts a list of ArcGIS client graphics to the given target spatial reference.
 */
using System.Collections.Generic;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;

namespace SELVEREN.Aspect.Projection
{
    public interface IGraphicProjector
    {
        void ProjectGraphics(IList<Graphic> graphics, SpatialReference targetSpatialReference);
    }
}
