using System;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// Carries one NMEA sentence as the receiver sent it.
    /// </summary>
    public class NmeaSentenceEventArgs : EventArgs
    {
        public NmeaSentenceEventArgs(string sentence)
        {
            Sentence = sentence;
        }

        public string Sentence { get; private set; }
    }
}
