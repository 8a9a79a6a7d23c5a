using System;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
    /// <summary>
    /// A Label indicates the topological relationship of a component of a topology graph to a given geometry, for two geometries.
    /// <p>
    /// This relationship is determined by a number of TopologyLocations:
    /// <ul>
    /// <li>
    /// <b>ON</b>: on the component
    /// <li>
    /// <b>LEFT</b>: left side of the component
    /// <li>
    /// <b>RIGHT</b>: right side of the component
    /// </ul>
    /// These TopologyLocations apply to components
    /// which are of dimension 2 or less.
    /// For components of dimension 1 or 0 (i.e. Linear or Area components)
    /// the only useful location is ON,
    /// and in fact the Line location value is given as the ON location.
    /// </summary>
    internal class Label
    {
        /// <summary>
        /// Always exactly two entries, one for geometry index 0 and one for index 1.
        /// </summary>
        protected TopologyLocations[] m_topologyLocations;

        public Label(Label lbl)
        {
            // Builds a new array and new TopologyLocations objects instead of sharing the source
            // label's array.
            m_topologyLocations = new TopologyLocations[2];
            m_topologyLocations[0] = new TopologyLocations(lbl.LabelElements[0]);
            m_topologyLocations[1] = new TopologyLocations(lbl.LabelElements[1]);
        }

        /// <summary>
        /// index must be 0 or 1, or the array access throws. The other geometry stays Null.
        /// </summary>
        public Label(int index, TopologyLocation on)
        {
            m_topologyLocations = new TopologyLocations[2];
            m_topologyLocations[0] = new TopologyLocations(TopologyLocation.Null);
            m_topologyLocations[1] = new TopologyLocations(TopologyLocation.Null);
            m_topologyLocations[index].SetLocation(on);
        }

        public Label(int index, TopologyLocation on, TopologyLocation left, TopologyLocation right)
        {
            m_topologyLocations = new TopologyLocations[2];
            m_topologyLocations[0] = new TopologyLocations(TopologyLocation.Null, TopologyLocation.Null, TopologyLocation.Null);
            m_topologyLocations[1] = new TopologyLocations(TopologyLocation.Null, TopologyLocation.Null, TopologyLocation.Null);
            m_topologyLocations[index].SetLocations(on, left, right);
        }

        /// <summary>
        /// Both geometries get the same location.
        /// </summary>
        public Label(TopologyLocation on)
        {
            m_topologyLocations = new TopologyLocations[2];
            m_topologyLocations[0] = new TopologyLocations(on);
            m_topologyLocations[1] = new TopologyLocations(on);
        }

        public Label(TopologyLocation on, TopologyLocation left, TopologyLocation right)
        {
            m_topologyLocations = new TopologyLocations[2];
            m_topologyLocations[0] = new TopologyLocations(on, left, right);
            m_topologyLocations[1] = new TopologyLocations(on, left, right);
        }


        public TopologyLocations[] LabelElements
        {
            // Returns the internal array itself, so changes made through it alter this label.
            get { return m_topologyLocations; }
        }

        /// <summary>
        /// Flips this label.
        /// </summary>
        public void Flip() 
        {
            // Reverses the entries of both geometries together.
            m_topologyLocations[0].Reverse();
            m_topologyLocations[1].Reverse();
        }

        public void SetAllLocationsIfNull(int index, TopologyLocation location)
        {
            m_topologyLocations[index].SetAllLocationsIfNull(location);
        }

        public void SetLocation(int index, TopologyLocation location) 
        {
            // Shorthand that sets only the On position.
            m_topologyLocations[index].SetLocation(GeometryPosition.On, location);
        }

        public void SetLocation(int index, GeometryPosition position, TopologyLocation location) 
        {
            m_topologyLocations[index].SetLocation(position, location);
        }

        public void SetAllLocations(int index, TopologyLocation location) 
        {
            m_topologyLocations[index].SetAllLocations(location);
        }

        public TopologyLocation GetLocation(int index, GeometryPosition position) 
        {
            // The GeometryPosition value is used directly as the index into the locations.
            return m_topologyLocations[index][(int)position];
        }

        public TopologyLocation GetLocation(int index) 
        {
            return m_topologyLocations[index].On;
        }

        public bool IsNull(int geometryIndex) 
        {
            return m_topologyLocations[geometryIndex].IsNull();
        }

        /// <summary>
        /// Counts geometries whose entry is not entirely Null, so the result is 0, 1 or 2.
        /// </summary>
        public int GetGeometryCount()
        {
            int count = 0;
            if (!m_topologyLocations[0].IsNull()) count++;
            if (!m_topologyLocations[1].IsNull()) count++;
            return count;
        }

        /// <summary>
        /// Determines if this label represents an area
        /// </summary>
        public bool IsArea()
        {
            // True if either geometry's entry is an area.
            return m_topologyLocations[0].IsArea || m_topologyLocations[1].IsArea;
        }


        public bool IsArea(int index)
        {
            return m_topologyLocations[index].IsArea;
        }

        public bool IsLine(int index)
        {
            return m_topologyLocations[index].IsLine;
        }

        public bool IsAnyNull(int index) { return m_topologyLocations[index].IsAnyNull; }

        public override string ToString()
        {
            return string.Format("0:{0} 1:{1}", m_topologyLocations[0].ToString(), m_topologyLocations[1].ToString());
        }
    }
}
