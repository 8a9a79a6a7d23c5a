using ESRI.ArcGIS.Mobile.Gps;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.Resources;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Windows.Forms;
using System.Runtime.CompilerServices;

namespace ESRI.ArcGIS.Mobile.Client.Gps
{
	/// <summary>
	/// Manages the GPS connection for the application
	/// </summary>
	public class GpsConnectionManager
	{
		/// <summary>
		/// A convenience status page that lists satellite count, accuracy, position, connection state, etc
		/// </summary>
		public virtual IPage GpsStatusPage
		{
			// Always null, so check it before passing to Transition.
			get{return null;}
		}
		/// <summary>
		/// A convenience settings page that allows the user to pick the COM port, baud rate, etc.
		/// </summary>
		public virtual IPage GpsConnectionSettingsPage
		{
			// Always null.
			get{return null;}
		}

		public GpsDisplay GpsDisplay
		{
			set
			{
			}
		}

		/// <summary>
		/// Releases nothing.
		/// </summary>
		public void Dispose()
		{
		}

		/// <summary>
		/// Saves the settings of the GPS connection
		/// </summary>
        public virtual void SaveConnectionSettings()
        {
        }

		/// <summary>
		/// The quality status of the current GPS connection - Good, Bad, etc
		/// </summary>
		public string GpsQualityStatusText
		{
            get
            {
                // Always an empty string.
                return "";
            }
		}

		public virtual GpsConnection Connection 
		{ 
			get
			{
				// Always null, so callers must handle having no connection.
				return null;
            }
        }
	}
}
