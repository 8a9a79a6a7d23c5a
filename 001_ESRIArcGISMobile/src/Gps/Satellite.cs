namespace ESRI.ArcGIS.Mobile.Gps
{
  /// <summary>
  /// Represents information obtained about a satellite.
  /// </summary>
  public class Satellite
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="Satellite"/> class.
    /// </summary>
    public Satellite()
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="Satellite"/> class.
    /// </summary>
    /// <param name="other">The other.</param>
    public Satellite(Satellite other)
    {
      // A null source leaves every value at its default instead of throwing.
      if (other == null)
      {
        return;
      }

      Id = other.Id;
      Elevation = other.Elevation;
      Azimuth = other.Azimuth;
      SignalStrength = other.SignalStrength;
      Constellation = other.Constellation;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="Satellite"/> class.
    /// </summary>
    /// <param name="id">The id.</param>
    /// <param name="elevation">The elevation.</param>
    /// <param name="azimuth">The azimuth.</param>
    /// <param name="signalStrength">The signal strength.</param>
    public Satellite(int id, int elevation, int azimuth, int signalStrength)
    {
      Id = id;
      Elevation = elevation;
      Azimuth = azimuth;
      SignalStrength = signalStrength;
    }

    /// <summary>
    /// Gets or sets the unique ID of the satellite
    /// </summary>
    public int Id { get; set; }

    /// <summary>
    /// Gets or sets the elevation of the satellite from the current location in degrees.
    /// </summary>
    public int Elevation { get; set; }

    /// <summary>
    /// Gets or sets the compass bearing to the satellite from the current location in degrees.
    /// </summary>
    public int Azimuth { get; set; }

    /// <summary>
    /// Gets or sets the strength of the signal the satellite is broadcasting in decibels per Hertz (dB/Hz).
    /// </summary>
    public int SignalStrength { get; set; }

     /// <summary>
    /// Clears the fields of this instance.
    /// </summary>
    public void Clear()
    {
      // Constellation is not reset here and keeps its value.
      Id = 0;
      Elevation = 0;
      Azimuth = 0;
      SignalStrength = 0;
    }

    /// <summary>
    /// Gets or sets the constellation the satellite is a part of.
    /// </summary>
    /// <value>The constellation the satellite is a part of.</value>
    public Constellation Constellation { get; set; }
  }
}
