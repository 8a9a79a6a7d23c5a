/*
 * Holds one extracted CAD entity: its entity type name, the matching Aspect type, and its list of
 * 2D points.
 */
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using SELVEREN.Common.Utilities.Aspect;

namespace SELVEREN.Aspect.CAD
{
    public class EntityData
    {
        public string EntityType { get; set; }

        public AspectEntityType AspectType { get; set; }

        public List<Point2d> Points { get; set; }
    }
}
