/*
 * Event arguments for the GpsError event; the Exception getter returns null.
 */
using System;

namespace ESRI.ArcGIS.Mobile.Gps
{
	public class GpsErrorEventArgs : EventArgs
	{
		public Exception Exception
		{
			get {
                return null;
			}
		}
	}
}
