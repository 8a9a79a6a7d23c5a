using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using Xunit;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// A GPS fed with NMEA sentences as a receiver sends them: the values read from them, the
    /// quality filter and the averaging tool that builds a vertex from good positions.
    /// </summary>
    public class GpsTests
    {
        /// <summary>A receiver whose sentences the test writes.</summary>
        private sealed class NmeaReceiver : NmeaGpsConnection
        {
            public readonly List<Exception> Errors = new List<Exception>();

            public NmeaReceiver()
            {
                GpsError += (sender, e) => Errors.Add(e.Exception);
            }

            public void Send(string sentence)
            {
                RaiseSentenceReceived(sentence);
            }
        }

        /// <summary>The sentence framed with $ and its checksum.</summary>
        private static string Nmea(string body)
        {
            int checksum = 0;
            foreach (char c in body)
            {
                checksum ^= c;
            }
            return "$" + body + "*" + checksum.ToString("X2", CultureInfo.InvariantCulture);
        }

        /// <summary>A GGA fix at longitude/latitude written as ddmm.mmmm.</summary>
        private static string Gga(string latitude, string longitude, int quality)
        {
            return Nmea(string.Format(CultureInfo.InvariantCulture, "GPGGA,123519,{0},N,{1},E,{2},08,0.9,545.4,M,46.9,M,,", latitude, longitude, quality));
        }

        private static string Gsa(double pdop)
        {
            return Nmea(string.Format(CultureInfo.InvariantCulture, "GPGSA,A,3,04,05,,09,12,,,24,,,,,{0:0.0},1.3,2.1", pdop));
        }

        [Fact]
        public void SentencesSetPositionFixQualityAndSatellites()
        {
            using (NmeaReceiver gps = new NmeaReceiver())
            {
                List<GpsChangeType> changes = new List<GpsChangeType>();
                List<string> received = new List<string>();
                gps.GpsChanged += (sender, e) => changes.Add(gps.GpsChangeType);
                gps.SentenceReceived += (sender, e) => received.Add(e.Sentence);
                gps.Open();

                gps.Send(Nmea("GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,230316,003.1,W"));
                Assert.Equal(48.1173, gps.Latitude, 9);
                Assert.Equal(11.516666667, gps.Longitude, 8);
                Assert.Equal(84.4, gps.Course, 9);
                Assert.Equal(22.4 * 1.852, gps.Speed, 9);
                Assert.Equal(new DateTime(2016, 3, 23, 12, 35, 19, DateTimeKind.Utc), gps.DateTime);

                gps.Send(Gga("4807.038", "01131.000", 2));
                Assert.Equal(GpsFixStatus.DGpsFix, gps.FixStatus);
                Assert.Equal(8, gps.FixSatelliteCount);
                Assert.Equal(545.4, gps.Altitude, 9);
                Assert.Equal(46.9, gps.GeoidHeight, 9);
                Assert.Equal(0.9, gps.HorizontalDilutionOfPrecision, 9);

                gps.Send(Gsa(2.5));
                Assert.Equal(2.5, gps.PositionDilutionOfPrecision, 9);
                Assert.Equal(2.1, gps.VerticalDilutionOfPrecision, 9);

                // Satellites in view come in a series and replace the list at its last sentence.
                gps.Send(Nmea("GPGSV,2,1,05,01,40,083,46,02,17,308,41,12,07,344,39,14,22,228,45"));
                Assert.Empty(gps.Satellites ?? new List<Satellite>());
                gps.Send(Nmea("GPGSV,2,2,05,24,65,120,50"));
                Assert.Equal(new[] { 1, 2, 12, 14, 24 }, gps.Satellites.Select(s => s.Id).ToArray());

                Assert.Equal(5, received.Count);
                Assert.Equal(GpsChangeType.Position | GpsChangeType.CourseOrSpeed, changes[0]);
                Assert.True((changes[1] & GpsChangeType.FixStatus) == GpsChangeType.FixStatus);
                Assert.Equal(GpsChangeType.Quality, changes[2]);
                Assert.Equal(GpsChangeType.Satellites, changes[3]);
                Assert.Empty(gps.Errors);

                gps.Close();
                Assert.False(gps.IsOpen);
                Assert.True(double.IsNaN(gps.Latitude));
            }
        }

        [Fact]
        public void BadSentencesRaiseAnErrorAndChangeNothing()
        {
            using (NmeaReceiver gps = new NmeaReceiver())
            {
                int changes = 0;
                gps.GpsChanged += (sender, e) => changes++;
                gps.Open();
                gps.Send(Gga("4807.038", "01131.000", 1));
                changes = 0;

                // A wrong checksum, minutes of 60 or more, a GGA sentence cut short, no $ at all.
                gps.Send(Gga("5007.038", "01131.000", 1).Substring(0, 60) + "*00");
                gps.Send(Gga("4867.038", "01131.000", 1));
                gps.Send(Nmea("GPGGA,123519,4807.038,N"));
                gps.Send("GPGGA,123519,4807.038,N,01131.000,E,1,08,0.9,545.4,M,46.9,M,,");

                Assert.Equal(4, gps.Errors.Count);
                Assert.All(gps.Errors, e => Assert.IsType<InvalidOperationException>(e));
                Assert.Equal(0, changes);
                Assert.Equal(48.1173, gps.Latitude, 9);
                Assert.Equal(GpsFixStatus.GpsFix, gps.FixStatus);
            }
        }

        [Fact]
        public void AveragingToolAveragesOnlyPositionsThatPassTheFilter()
        {
            using (SpatialReference utm = SpatialReference.Create(32632))
            using (NmeaReceiver gps = new NmeaReceiver())
            {
                GpsQualityFilter filter = new GpsQualityFilter { MaximumPdop = 4.0, FixStatus = GpsFixStatus.DGpsFix };
                Polyline line = new Polyline();
                using (GpsAveragingTool tool = new GpsAveragingTool(filter, gps, line, utm))
                {
                    int good = 0;
                    tool.GoodPositionAcquired += (sender, e) => good++;
                    tool.Start();
                    Assert.True(gps.IsOpen);
                    Assert.True(tool.IsConstructing);

                    // A plain GPS fix is below the DGPS the filter asks for.
                    gps.Send(Gsa(2.0));
                    gps.Send(Gga("5000.000", "00900.000", 1));
                    Assert.False(tool.IsGpsQualityAcceptable);
                    Assert.Equal(0, tool.GoodPositionsAcquired);
                    Assert.True(line.IsEmpty);

                    // Two differential fixes: 50°N 9°E and 50°0.6'N 9°1.2'E.
                    gps.Send(Gga("5000.000", "00900.000", 2));
                    Assert.True(tool.IsGpsQualityAcceptable);
                    gps.Send(Gga("5000.600", "00901.200", 2));
                    Assert.Equal(2, tool.GoodPositionsAcquired);

                    // A PDOP above the maximum turns the next position away.
                    gps.Send(Gsa(5.0));
                    gps.Send(Gga("5010.000", "00910.000", 2));
                    Assert.False(tool.IsGpsQualityAcceptable);
                    Assert.Equal(2, tool.GoodPositionsAcquired);
                    Assert.Equal(2, good);

                    tool.AcceptCurrentVertex();
                    Assert.False(tool.IsConstructing);
                    Assert.Equal(1, line.CurrentPart.Count);
                    Coordinate expected = utm.FromWgs84(9.01, 50.005);
                    Assert.Equal(expected.X, line.CurrentPart[0].X, 3);
                    Assert.Equal(expected.Y, line.CurrentPart[0].Y, 3);

                    // The next good position starts a second vertex.
                    tool.Start();
                    gps.Send(Gsa(1.5));
                    Assert.Equal(2, line.CurrentPart.Count);
                    Coordinate second = utm.FromWgs84(9.0 + 10.0 / 60, 50.0 + 10.0 / 60);
                    Assert.Equal(second.X, line.CurrentPart[1].X, 3);
                    Assert.Equal(second.Y, line.CurrentPart[1].Y, 3);
                }
            }
        }

        [Fact]
        public void SerialPortConnectionReadsTheSentencesOfItsPort()
        {
            string log = Path.GetTempFileName();
            File.WriteAllLines(log, new[] { Gsa(1.8), Gga("4807.038", "01131.000", 1) });
            Environment.SetEnvironmentVariable("ESRIGPS_COM7", log);
            try
            {
                using (SerialPortGpsConnection gps = new SerialPortGpsConnection { PortName = "COM7", BaudRate = GpsBaudRate.BaudRate9600 })
                using (ManualResetEvent positioned = new ManualResetEvent(false))
                {
                    gps.GpsChanged += (sender, e) =>
                    {
                        if (!double.IsNaN(gps.Latitude))
                        {
                            positioned.Set();
                        }
                    };
                    gps.Open();
                    Assert.True(positioned.WaitOne(5000));
                    Assert.Equal("COM7", gps.UsedPortName);
                    Assert.Equal(GpsBaudRate.BaudRate9600, gps.BaudRate);
                    Assert.Equal(48.1173, gps.Latitude, 4);
                    Assert.Equal(11.5167, gps.Longitude, 4);
                    Assert.Equal(1.8, gps.PositionDilutionOfPrecision, 6);
                    gps.Close();
                    Assert.False(gps.IsOpen);
                }

                // A port whose device does not exist cannot be opened.
                Environment.SetEnvironmentVariable("ESRIGPS_COM8", log + ".missing");
                using (SerialPortGpsConnection gps = new SerialPortGpsConnection { PortName = "COM8" })
                {
                    Assert.Throws<InvalidOperationException>(() => gps.Open());
                    Assert.False(gps.IsOpen);
                }
            }
            finally
            {
                Environment.SetEnvironmentVariable("ESRIGPS_COM7", null);
                Environment.SetEnvironmentVariable("ESRIGPS_COM8", null);
                File.Delete(log);
            }
        }
    }
}