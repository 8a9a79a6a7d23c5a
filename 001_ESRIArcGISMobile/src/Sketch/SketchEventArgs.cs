using System;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Sketch
{
    /// <summary>
    /// <P>Provides data for the Sketch event of the <see cref="T:ESRI.ArcGIS.Mobile.Sketch.Sketch"></see> class.</P>
    /// </summary>
    public class SketchEventArgs : EventArgs
    {
        private Geometry m_geometry;

        /// <summary>
        /// <P>Initializes a new instance of the SketchEventArgs class with a specified geometry.</P>
        /// </summary>
        /// <param name="geometry">The <see cref="T:ESRI.ArcGIS.Mobile.Geometries.Geometry"></see> associated with the event.</param>
        public SketchEventArgs(Geometry geometry)
        {
            // The geometry is stored as given, without a null check, so handlers may receive null.
            m_geometry = geometry;
        }

        /// <summary>
        /// <P>Gets the geometry associated with the event.</P>
        /// </summary>
        public Geometry Geometry
        {
            get { return m_geometry; }
        }
    }
}
