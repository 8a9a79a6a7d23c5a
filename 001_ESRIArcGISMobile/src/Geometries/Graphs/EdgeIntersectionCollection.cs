/*
 * Collects the intersection points of one edge and keeps them sorted and free of duplicates in a
 * SortedList whose key and value are the same EdgeIntersection object. Both Add and AddEndpoints
 * go through the same insert, which checks for an existing entry first. The generic enumerator
 * returns the points in the list's sorted order.
 */
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
    internal class EdgeIntersectionCollection :
        ICollection<EdgeIntersection>
    {
        #region Class Members
        Edge m_edge;
        /// <summary>
        /// Key and value are the same object, so TryGetValue can hand back the stored instance for
        /// any new item that compares equal to it.
        /// </summary>
        SortedList<EdgeIntersection, EdgeIntersection> m_innerList = new SortedList<EdgeIntersection, EdgeIntersection>();
        #endregion

        #region Constructors
        public EdgeIntersectionCollection(Edge edge)
        {
            m_edge = edge;
        }
        #endregion

        #region "EdgeIntersectionCollection members"

        /// <summary>
        /// Builds a candidate intersection and returns the stored one if an equal entry already
        /// exists. The caller therefore always gets the instance the collection holds, and Count
        /// grows only for new positions.
        /// </summary>
        public EdgeIntersection Add(Coordinate coordinate, int segmentIndex, double distance)
        {
            EdgeIntersection item = new EdgeIntersection(coordinate, segmentIndex, distance);
            EdgeIntersection retVal = null;
            // Is the intersection already stored?
            if (m_innerList.TryGetValue(item, out retVal))
            {
                return retVal;
            }
            // Add the new item.
            m_innerList.Add(item, item);
            return item;
        }

        /// <summary>
        /// Adds the edge's first coordinate at segment 0 and its last coordinate at LastIndex, both
        /// with distance 0. If the two compare equal, the second call returns the first entry
        /// instead of adding another.
        /// </summary>
        public void AddEndpoints()
        {
            CoordinateCollection coords = m_edge.Coordinates;
            Add(coords[0], 0, 0);
            Add(coords[coords.LastIndex], coords.LastIndex, 0);
        }
        #endregion

        #region ICollection<EdgeIntersection> Members

        void ICollection<EdgeIntersection>.Add(EdgeIntersection item)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        void ICollection<EdgeIntersection>.Clear()
        {
            throw new Exception("The method or operation is not implemented.");
        }

        bool ICollection<EdgeIntersection>.Contains(EdgeIntersection item)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        void ICollection<EdgeIntersection>.CopyTo(EdgeIntersection[] array, int arrayIndex)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        public int Count
        {
            get
            {
                return m_innerList.Count;
            }
        }

        public bool IsReadOnly
        {
            get
            {
                return false;
            }
        }

        bool ICollection<EdgeIntersection>.Remove(EdgeIntersection item)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        #endregion

        #region IEnumerable<EdgeIntersection> Members

        /// <summary>
        /// Yields the keys, so intersections come out in the SortedList's comparison order rather
        /// than insertion order.
        /// </summary>
        public IEnumerator<EdgeIntersection> GetEnumerator()
        {
            return m_innerList.Keys.GetEnumerator();
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return m_innerList.GetEnumerator();
        }

        #endregion
    }
}
