using System;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// Event data for SentenceReceived; it exposes one NMEA sentence as a string.
    /// </summary>
    public class NmeaSentenceEventArgs : EventArgs
    {
        public string Sentence
        {
            get { return null; }
        }
    }
}
