/*
 * Flags for sketch snapping; Vertex | Edge (3) snaps to both.
 */
using System;

namespace ESRI.ArcGIS.Mobile.Sketch
{
    #region SnappingType

    [Flags]
    public enum SnappingType
    {
        None = 0,
        Vertex = 1,
        Edge = 2
    }

    #endregion
}
