using System;

namespace ESRI.ArcGIS.Mobile.Geometries
{
    /// <summary>
    /// Tells what changed in a geometry: the kind of change, the part and vertex it happened at and
    /// how many vertices it concerns.
    /// </summary>
    public class GeometryChangedEventArgs : EventArgs
    {
        public GeometryChangedEventArgs(GeometryChangedType changedType, int newPartIndex, int oldPartIndex, int newVertexIndex, int oldVertexIndex, int verticesCount)
        {
            GeometryChangedType = changedType;
            NewPartIndex = newPartIndex;
            OldPartIndex = oldPartIndex;
            NewVertexIndex = newVertexIndex;
            OldVertexIndex = oldVertexIndex;
            VerticesCount = verticesCount;
        }

        public GeometryChangedType GeometryChangedType { get; private set; }
        public int NewPartIndex { get; private set; }
        public int OldPartIndex { get; private set; }
        public int NewVertexIndex { get; private set; }
        public int OldVertexIndex { get; private set; }
        public int VerticesCount { get; private set; }
    }
}
