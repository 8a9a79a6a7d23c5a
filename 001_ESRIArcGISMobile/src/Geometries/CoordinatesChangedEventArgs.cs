using System;

namespace ESRI.ArcGIS.Mobile.Geometries
{
    /// <summary>
    /// This is the base class used for event arguments for the CoordinatesChanged of any Geometry type.
    /// It contains information about the type of change to a coordinate, the index, and the number of affected vertices
    /// </summary>
    public class CoordinatesChangedEventArgs : EventArgs
    {
        #region constructor
        /// <summary>
        /// Constructs a CoordinatesChangedEventArgs instance based upon the passed in CoordinatesChangedType, index in the vertex array that is affected and the number of affected vertices
        /// </summary>
        /// <param name="changedType"></param>
        /// <param name="index"></param>
        /// <param name="count"></param>
        public CoordinatesChangedEventArgs(CoordinatesChangedType changedType, int index, int count)
        {
            // The constructor stores the values as given and checks none of them, so a negative
            // index or count reaches handlers unchanged. VertexIndex and VerticesCount carry
            // meaning only for a partial change; for a whole-geometry change, handlers should not
            // rely on them.
            this.CoordinatesChangedType = changedType;
            VertexIndex = index;
            VerticesCount = count;
        }
        #endregion

        #region public properties

        /// <summary>
        /// The CoordinateChangedType.  If it is changedType.allChanged, this indicates that all of the coordinates in the Geometry have changed.
        /// If it is changeType.partChanged, this indicates that a subset of the coordinates in the Geometry have changed.
        /// </summary>

        public CoordinatesChangedType CoordinatesChangedType { get; private set; }
        /// <summary>
        /// If changedType.partChanged, this indicates the 0-based index of the first coordinate in the Geometry that is affected
        /// </summary>
        public int VertexIndex { get; private set; }

        /// <summary>
        /// If changedType.partChanged, this indicates the number of coordinates in the Geometry that are affected.
        /// </summary>
        
        public int VerticesCount { get; private set; }
        #endregion

    }
}
