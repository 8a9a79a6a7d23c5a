/*
 * Holds one geographic transformation with an integer direction; the internal constructor starts
 * them as null and 0.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeGTlistExtendedGTs
	{
		internal PeGeogtran m_geogtran;
		internal int m_direction;

		internal PeGTlistExtendedGTs()
		{
			m_geogtran = null;
			m_direction = 0;
		}
		public PeGeogtran getGeogtran() {return m_geogtran;}
		public int getDirection() {return m_direction;}
	}
}
