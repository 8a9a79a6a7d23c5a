namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// <P>
    /// Represents a type of GeometricRelationship.
    /// </P>
    /// </summary>
    public enum GeometricRelationshipType 
    {
        /// <summary>
        /// A Relationship of this type can be everything (except Disjoint)
        /// </summary>
        Any = 0, 
        /// <summary>
        /// <para>
        /// The openline of the segment is in the InteriorOfSource or OnBoundaryOfSource TopologyLocation 
        /// and the openline of the destination in the InteriorOfDestination OnBoundaryOfDestination 
        /// TopologyLocation at the same time.
        /// </para>
        /// <para>
        /// The openline of the segment is in the OnBoundaryOfSource or InteriorOfSource TopologyLocation
        /// and the closeline of the destination is in the OnBoundaryOfDestination TopologyLocation 
        /// at the same time.
        /// </para>
        /// </summary>
        Intersect = 1,
        /// <summary>
        /// <para>
        /// The closeline of the segment is in the OnBoundaryOfSource TopologyLocation and 
        /// the closeline  of the destination is in the OnBoundaryOfDestination TopologyLocation  
        /// at the same time.
        /// </para>
        /// </summary>
        Touch = 4,
        /// <summary>
        /// <para>
        /// The object A and B overlap when object A and B have some, but not all interior points in common, 
        /// if the dimensions of object A and B are equal.
        /// </para>
        ///<para>
        /// If the dimensions of object A is 1 and dimensions of object B is 0, the GeometricRelationship 
        /// is Overlap if an intersection of object A produces an object with the same dimension as object B.
        /// </para>
        ///<para>
        /// If the dimensions of object A is 2 and dimensions of object B is 1, the GeometricRelationship 
        /// is Overlap the openline of an intersection of object A produces an object with the same 
        /// dimensions as A.
        /// </para>
        /// </summary>
        Overlap = 5,
        /// <summary>
        /// The interior of the segment intersects the exterior of the destination and 
        /// an interior point of the segment lies in the interior of the destination.
        /// </summary>
        Cross = 6,
        /// <summary>
        /// <para>
        /// The interior of the segment intersects the interior of the destination 
        /// but not the exterior of the destination. In other words, the interior of the 
        /// segment intersects onlyt the interior of the destination.
        /// </para>
        /// <para>
        /// If the dimensions of object A is 2 and dimensions of object B is 0, the GeometricRelationship 
        /// is Within if an intersection of object A produces an object with the same dimension as object B.
        /// </para>
        /// <para>
        /// If the dimensions of object A is 2 and dimensions of object B is 1, the GeometricRelationship 
        /// is Within if an intersection of object A produces an object with the same dimension as object B.
        /// </para>
        /// </summary>
        Within = 7,
        /// <summary>
        /// Is the ivnerse or converse of the relationship Within.
        /// </summary>
        Contain = 8,
        /// <summary>
        /// <para>
        /// Closeline of the segment intersect a boundary of destination.
        /// </para>
        ///<para>
        /// Or either none of the interior points of the segment is contained in the destination 
        /// or vice versa.
        /// </para>
        /// </summary>
        Disjoint = 10
    }
}
