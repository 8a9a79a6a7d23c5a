/*
 * One satellite in view, described by id, elevation, azimuth and signal strength.
 * NmeaGpsConnection builds one with the four-value constructor from each GSV group.
 */
namespace ESRI.ArcGIS.Mobile.Gps
{
	public class Satellite
	{
		public Satellite()
		{
			// The parameterless constructor starts from the Clear state.
			this.Clear();
		}

		public Satellite(Satellite copyFrom)
		{
		}

		public Satellite(int id, int elevation, int azimuth, int signalStrength)
		{
			this.Id = id;
			this.Elevation = elevation;
			this.Azimuth = azimuth;
			this.SignalStrength = signalStrength;
		}

		public int Id
		{
            set {  }
		}

		public int Elevation
		{
            set {  }
		}

		public int Azimuth
		{
            set {  }
		}

		public int SignalStrength
		{
            set {  }
		}

		public void Clear()
		{
			;
		}
	}
}
