using System.Xml;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Gps
{
	/// <summary>
	/// GPS streaming configuration settings.
	/// </summary>
	public class GpsStreamingSettings
	{
		/// <summary>
		/// Create a new instance of the <see cref="GpsStreamingSettings"/> class.
		/// </summary>
		public GpsStreamingSettings(){}

		/// <summary>
		/// Streaming mode of the GPS Connection.
		/// </summary>
		public GpsStreamingMode Mode
		{
			set {  }
		}

		/// <summary>
		/// Streaming time interval of the GPS Connection.
		/// </summary>
		public int TimeInterval
		{
			set {  }
		}

		/// <summary>
		/// Streaming distance interval of the GPS Connection.
		/// </summary>
		public int DistanceInterval
		{
			set {  }
		}

		/// <summary>
		/// Streaming distance unit of the GPS Connection.
		/// </summary>
		public Unit DistanceUnit
		{
			set {  }
		}

		/// <summary>
		/// Occurs when a property value changes.
		/// </summary>
		public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged
		{
			add {  }
			remove {  }
		}

		/// <summary>
		/// Occurs when the GPS Connection is required to be updated.
		/// </summary>
		/// <param name="propertyName">The name of the changed property</param>
		protected void OnPropertyChanged(string propertyName) {  }

		/// <summary>
		/// Generates a GpsStreamingSettings object from its XML representation.
		/// </summary>
		/// <param name="reader">The System.Xml.XmlReader stream from which the object is deserialized.</param>
		public void ReadXml(XmlReader reader)
		{
			;
		}

		/// <summary>
		/// Converts a GpsStreamingSettings into its XML representation.
		/// </summary>
		/// <param name="writer">The System.Xml.XmlWriter stream to which the object is serialized.</param>
		public void WriteXml(XmlWriter writer)
		{
			;
		}
	}
}
