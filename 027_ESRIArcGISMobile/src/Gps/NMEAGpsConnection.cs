/*
 * Turns text sentences delivered by a native GPS driver into the readings held by GpsConnection.
 * The driver calls back through three delegates kept as fields. The sentence callback marshals the
 * text and passes it to RaiseSentenceReceived, which shows it to SentenceReceived listeners first
 * and then parses it. Parsing checks the frame and checksum and dispatches on the three-letter
 * sentence type. Each parser returns flags for the groups it changed; these are combined and
 * published through GpsChangeType and GpsChanged. Satellites in view build up over several
 * sentences in a pending list, which Open and Close both clear.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// A GPS connection fed with NMEA 0183 sentences. Each sentence received is parsed here (GGA,
    /// RMC, GSA, GSV and VTG; others are passed on unparsed) and updates the position, quality
    /// and satellite values; a sentence with a wrong checksum or malformed fields raises GpsError
    /// and changes nothing.
    /// </summary>
    public abstract partial class NmeaGpsConnection : GpsConnection
    {
        /// <summary>
        /// Owned by this object: the setter releases a replaced handle, and Dispose sets zero to
        /// release the last one.
        /// </summary>
        private IntPtr _nativeDriverHandle;
        /// <summary>
        /// Collects the satellites of a GSV series until its last sentence arrives; it persists
        /// between sentences.
        /// </summary>
        private List<Satellite> _pendingSatellites = new List<Satellite>();

        // Kept as fields because the native driver holds function pointers made from them.
        internal readonly NativeMethods.StatusUpdate _statusHandler;
        internal readonly NativeMethods.GpsLocationUpdate _locationHandler;
        internal readonly NativeMethods.GpsSentenceUpdate _sentenseHandler;

        protected NmeaGpsConnection()
        {
            _statusHandler = OnNativeStatus;
            _locationHandler = OnNativeLocation;
            _sentenseHandler = OnNativeSentence;
        }

        public event EventHandler<NmeaSentenceEventArgs> SentenceReceived;

        protected override void Dispose(bool disposing)
        {
            // The base Dispose runs first and, when disposing, closes the connection. The driver
            // handle is released afterwards on both the dispose and finalizer paths.
            base.Dispose(disposing);
            NativeDriverHandle = IntPtr.Zero;
        }

        /// <summary>
        /// Passes the sentence to the SentenceReceived listeners, then parses it.
        /// </summary>
        protected void RaiseSentenceReceived(string sentence)
        {
            EventHandler<NmeaSentenceEventArgs> handler = SentenceReceived;
            if (handler != null)
            {
                // Listeners get the raw text before any validation, so they also see sentences
                // that later fail to parse.
                handler(this, new NmeaSentenceEventArgs(sentence));
            }

            GpsChangeType change;
            try
            {
                // Every parse failure raised inside the parsers is an InvalidOperationException.
                // Any other exception type escapes to whoever supplied the sentence.
                change = ParseSentence(sentence);
            }
            catch (InvalidOperationException ex)
            {
                // A malformed sentence becomes a GpsError event and no GpsChanged is raised for
                // it.
                RaiseGpsError(ex);
                return;
            }

            // GpsChangeType is assigned only when something changed, so after an unchanged
            // sentence it still holds the previous flags.
            if (change != GpsChangeType.NoChange)
            {
                GpsChangeType = change;
                RaiseGpsChanged(EventArgs.Empty);
            }
        }

        protected override void OnOpen()
        {
            // Drops any GSV series left incomplete by an earlier session, so its satellites are
            // not merged into the next list.
            _pendingSatellites.Clear();
        }

        protected override void OnClose()
        {
            _pendingSatellites.Clear();
        }

        /// <summary>
        /// The native GPS driver; setting another value releases the one held before.
        /// </summary>
        protected IntPtr NativeDriverHandle
        {
            get { return _nativeDriverHandle; }
            set
            {
                // Only a different, non-zero old handle is released. Assigning the current handle
                // again keeps it, and assigning zero releases it.
                if (_nativeDriverHandle != IntPtr.Zero && _nativeDriverHandle != value)
                {
                    NativeMethods.GpsDriver_Release(_nativeDriverHandle);
                }
                _nativeDriverHandle = value;
            }
        }

        #region Native driver callbacks

        private void OnNativeStatus()
        {
            // Callbacks that arrive after the handle was cleared are ignored.
            if (_nativeDriverHandle == IntPtr.Zero)
            {
                return;
            }
            NativeMethods.GpsStatus status = NativeMethods.GpsDriver_GetStatus(_nativeDriverHandle);
            // Any status other than OK is reported as a GpsError whose message is the status name.
            if (status != NativeMethods.GpsStatus.OK)
            {
                RaiseGpsError(new InvalidOperationException(status.ToString()));
            }
        }

        /// <summary>
        /// The driver reports the sentences it reads; they are parsed here, so its own location
        /// report adds nothing.
        /// </summary>
        private void OnNativeLocation(int changeType)
        {
        }

        private void OnNativeSentence(IntPtr sentence)
        {
            // A null pointer from the driver is skipped, not turned into an error.
            if (sentence == IntPtr.Zero)
            {
                return;
            }
            // Copies the driver's null-terminated ANSI text into a managed string before the
            // pointer goes out of scope.
            RaiseSentenceReceived(Marshal.PtrToStringAnsi(sentence));
        }

        #endregion

        #region Parsing

        /// <summary>
        /// Parses one sentence and returns what it changed.
        /// </summary>
        /// <exception cref="InvalidOperationException">The sentence is malformed or its checksum is wrong.</exception>
        private GpsChangeType ParseSentence(string sentence)
        {
            string[] fields = SplitSentence(sentence);
            // SplitSentence guarantees a five-character address. For GPGSV, the talker is GP and
            // the sentence type is GSV.
            string talker = fields[0].Substring(0, 2);
            switch (fields[0].Substring(2))
            {
                case "GGA":
                    return ParseGga(fields);
                case "RMC":
                    return ParseRmc(fields);
                case "GSA":
                    return ParseGsa(fields);
                case "GSV":
                    return ParseGsv(fields, talker);
                case "VTG":
                    return ParseVtg(fields);
                // Unknown types change nothing, but listeners have already received them.
                default:
                    return GpsChangeType.NoChange;
            }
        }

        /// <summary>
        /// Checks the frame and the checksum and returns the comma-separated fields, the first
        /// being the address (talker and sentence type, e.g. GPGGA).
        /// </summary>
        private static string[] SplitSentence(string sentence)
        {
            if (sentence == null)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEASentence);
            }
            // Trimming removes the trailing CR LF and any surrounding spaces before the length and
            // '$' checks.
            sentence = sentence.Trim();
            // Six is the smallest length holding '$' and a five-character address.
            if (sentence.Length < 6 || sentence[0] != '$')
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEASentence);
            }

            string body = sentence.Substring(1);
            int star = body.IndexOf('*');
            // The checksum is optional: a sentence without '*' is accepted unchecked.
            if (star >= 0)
            {
                string given = body.Substring(star + 1);
                body = body.Substring(0, star);
                int checksum = 0;
                foreach (char c in body)
                {
                    // XOR of every character between '$' and '*'. For a body of "AB", 0x41 ^ 0x42
                    // = 0x03, so "*03" is expected.
                    checksum ^= c;
                }
                int expected;
                // The checksum text must be exactly two hex digits, in either case, and equal the
                // computed value.
                if (given.Length != 2 || !int.TryParse(given, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out expected) || expected != checksum)
                {
                    throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEASentence);
                }
            }

            string[] fields = body.Split(',');
            // Split always returns at least one element, so fields[0] exists; an address that is
            // not five characters long is rejected.
            if (fields[0].Length != 5)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEASentence);
            }
            return fields;
        }

        private GpsChangeType ParseGga(string[] f)
        {
            // Index 14 is the last GGA field read, so fifteen fields are required.
            if (f.Length < 15)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEAGGASentence);
            }
            GpsChangeType change = GpsChangeType.NoChange;

            // An unreadable quality counts as 0. Numbers outside the GpsFixStatus range map to
            // Invalid; values inside it map by their number.
            int quality = ParseInt(f[6], 0);
            GpsFixStatus fixStatus = quality >= 0 && quality <= (int)GpsFixStatus.SimulationMode ? (GpsFixStatus)quality : GpsFixStatus.Invalid;
            // Compared before assigning so the FixStatus flag marks only a real change.
            if (fixStatus != FixStatus)
            {
                FixStatus = fixStatus;
                change |= GpsChangeType.FixStatus;
            }

            // The position is updated only when both latitude and longitude are present; otherwise
            // the previous position stays.
            if (f[2].Length > 0 && f[4].Length > 0)
            {
                change |= SetPosition(ParseAngle(f[2], f[3], 'S'), ParseAngle(f[4], f[5], 'W'));
            }

            int satellites = ParseInt(f[7], 0);
            if (satellites != FixSatelliteCount)
            {
                FixSatelliteCount = satellites;
                change |= GpsChangeType.Satellites;
            }

            // A blank HDOP parses as NaN. SameValue treats NaN as equal to NaN, so repeated blanks
            // raise no Quality flag.
            double hdop = ParseDouble(f[8]);
            if (!SameValue(hdop, HorizontalDilutionOfPrecision))
            {
                HorizontalDilutionOfPrecision = hdop;
                change |= GpsChangeType.Quality;
            }

            double altitude = ParseDouble(f[9]);
            double geoid = ParseDouble(f[11]);
            // Altitude and geoid height are assigned together and share one Altitude flag.
            if (!SameValue(altitude, Altitude) || !SameValue(geoid, GeoidHeight))
            {
                Altitude = altitude;
                GeoidHeight = geoid;
                change |= GpsChangeType.Altitude;
            }

            // GGA carries only a time of day, so it replaces the time part of the stored date and
            // only once a date is known. For example, "123519" sets 12:35:19 on that date.
            if (f[1].Length >= 6 && DateTime != DateTime.MinValue)
            {
                DateTime = DateTime.Date + ParseTime(f[1]);
            }
            return change;
        }

        private GpsChangeType ParseRmc(string[] f)
        {
            // The date is at index 9, so ten fields are needed.
            if (f.Length < 10)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEASentence);
            }
            GpsChangeType change = GpsChangeType.NoChange;

            // Date and time are taken even from a V sentence, since the receiver's clock is valid
            // without a fix.
            if (f[1].Length >= 6 && f[9].Length == 6)
            {
                DateTime = ParseDate(f[9]) + ParseTime(f[1]);
            }

            // Status V means the receiver has no valid fix, whatever the position fields hold.
            if (f[2] == "V")
            {
                if (FixStatus != GpsFixStatus.Invalid)
                {
                    FixStatus = GpsFixStatus.Invalid;
                    change |= GpsChangeType.FixStatus;
                }
                // Returning here leaves the position, course and speed at their previous values.
                return change;
            }

            // An A status does not restore a valid fix status; only GGA sets one.
            if (f[3].Length > 0 && f[5].Length > 0)
            {
                change |= SetPosition(ParseAngle(f[3], f[4], 'S'), ParseAngle(f[5], f[6], 'W'));
            }
            // Speed arrives in knots and is stored in km/h, so 22.4 knots becomes 41.4848. A blank
            // speed gives NaN, and NaN × 1.852 stays NaN.
            change |= SetCourseAndSpeed(ParseDouble(f[8]), ParseDouble(f[7]) * KilometersPerKnot);
            return change;
        }

        private GpsChangeType ParseGsa(string[] f)
        {
            // PDOP, HDOP and VDOP are at indexes 15 to 17, so eighteen fields are needed.
            if (f.Length < 18)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEASentence);
            }
            GpsChangeType change = GpsChangeType.NoChange;
            double pdop = ParseDouble(f[15]);
            double hdop = ParseDouble(f[16]);
            double vdop = ParseDouble(f[17]);
            // If any of the three differs, all three are assigned and one Quality flag is set.
            // HDOP is shared with GGA, so whichever sentence comes last wins.
            if (!SameValue(pdop, PositionDilutionOfPrecision) || !SameValue(hdop, HorizontalDilutionOfPrecision) || !SameValue(vdop, VerticalDilutionOfPrecision))
            {
                PositionDilutionOfPrecision = pdop;
                HorizontalDilutionOfPrecision = hdop;
                VerticalDilutionOfPrecision = vdop;
                change |= GpsChangeType.Quality;
            }

            // Fix type 1 is "no fix"; 2 and 3 (2D, 3D) leave the fix status the GGA sentence gave.
            if (f[2] == "1" && FixStatus != GpsFixStatus.Invalid)
            {
                FixStatus = GpsFixStatus.Invalid;
                change |= GpsChangeType.FixStatus;
            }
            return change;
        }

        /// <summary>
        /// The satellites in view come in a series of GSV sentences; the list is replaced once the
        /// last sentence of the series has been read.
        /// </summary>
        private GpsChangeType ParseGsv(string[] f, string talker)
        {
            if (f.Length < 4)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEAGSVSentence);
            }
            // -1 as the default makes a blank or unreadable count fail the check below.
            int total = ParseInt(f[1], -1);
            int number = ParseInt(f[2], -1);
            if (total < 1 || number < 1 || number > total)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEAGSVSentence);
            }
            // The first sentence of a series starts the list over, which discards a series that
            // was cut off earlier.
            if (number == 1)
            {
                _pendingSatellites.Clear();
            }

            // Only the GL talker maps to GLONASS; every other talker is treated as GPS.
            Constellation constellation = talker == "GL" ? Constellation.GLONASS : Constellation.GPS;
            // Satellites come in groups of four: id, elevation, azimuth and signal strength,
            // starting at index 4. Fields running to index 19 hold four groups, at 4, 8, 12 and
            // 16.
            for (int i = 4; i < f.Length; i += 4)
            {
                if (f[i].Length == 0)
                {
                    continue;
                }
                // Field returns an empty string for a group cut short at the end of the sentence,
                // and ParseInt turns that into 0.
                Satellite satellite = new Satellite(ParseInt(f[i], 0), ParseInt(Field(f, i + 1), 0), ParseInt(Field(f, i + 2), 0), ParseInt(Field(f, i + 3), 0));
                satellite.Constellation = constellation;
                _pendingSatellites.Add(satellite);
            }

            // Sentences before the last one report no change, so listeners never see a half-built
            // list.
            if (number < total)
            {
                return GpsChangeType.NoChange;
            }
            // A copy is published so the pending list can be reused. The Satellites flag is
            // returned even if the new list holds the same satellites.
            Satellites = new List<Satellite>(_pendingSatellites);
            _pendingSatellites.Clear();
            return GpsChangeType.Satellites;
        }

        private GpsChangeType ParseVtg(string[] f)
        {
            if (f.Length < 9)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEASentence);
            }
            double magnetic = ParseDouble(f[3]);
            // A blank magnetic course keeps the previous one. Updating it sets no change flag of
            // its own.
            if (!double.IsNaN(magnetic))
            {
                CourseMagnetic = magnetic;
            }
            // VTG already gives speed in km/h at index 7, so, unlike RMC, no knot conversion is
            // done.
            return SetCourseAndSpeed(ParseDouble(f[1]), ParseDouble(f[7]));
        }

        /// <summary>
        /// One knot is exactly 1.852 kilometres per hour.
        /// </summary>
        private const double KilometersPerKnot = 1.852;

        private GpsChangeType SetPosition(double latitude, double longitude)
        {
            // Latitude and longitude are compared and replaced as a pair, so a change in either
            // one reports Position.
            if (SameValue(latitude, Latitude) && SameValue(longitude, Longitude))
            {
                return GpsChangeType.NoChange;
            }
            Latitude = latitude;
            Longitude = longitude;
            return GpsChangeType.Position;
        }

        private GpsChangeType SetCourseAndSpeed(double course, double speed)
        {
            if (SameValue(course, Course) && SameValue(speed, Speed))
            {
                return GpsChangeType.NoChange;
            }
            Course = course;
            Speed = speed;
            return GpsChangeType.CourseOrSpeed;
        }

        private static bool SameValue(double a, double b)
        {
            // The explicit NaN test is needed because == never holds for NaN.
            return a == b || (double.IsNaN(a) && double.IsNaN(b));
        }

        private static string Field(string[] f, int index)
        {
            // Absent trailing fields read as empty instead of throwing an index error.
            return index < f.Length ? f[index] : string.Empty;
        }

        /// <summary>
        /// An angle written as (d)ddmm.mmmm with its hemisphere letter, e.g. 4807.038 N is
        /// 48.1173 degrees.
        /// </summary>
        private static double ParseAngle(string value, string hemisphere, char negative)
        {
            double raw;
            // Rejects unreadable or negative numbers and any hemisphere field that is not exactly
            // one character.
            if (!double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out raw) || raw < 0
                || hemisphere.Length != 1)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEAAngleValue);
            }
            // The part above the last two integer digits is degrees. For example, 12311.12 W gives
            // 123 degrees and 11.12 minutes, so 123 + 11.12 / 60 = 123.1853, then negative for W.
            double degrees = Math.Floor(raw / 100);
            double minutes = raw - degrees * 100;
            // Minutes of 60 or more, as in 4860.0, cannot be a valid angle.
            if (minutes >= 60)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEAAngleValue);
            }
            double angle = degrees + minutes / 60;
            // Only the given negative letter flips the sign; any other letter counts as positive.
            return hemisphere[0] == negative ? -angle : angle;
        }

        /// <summary>
        /// hhmmss(.ss)
        /// </summary>
        private static TimeSpan ParseTime(string value)
        {
            int hours, minutes;
            double seconds;
            // NumberStyles.None rejects signs and spaces in hours and minutes. Seconds may carry a
            // fraction, and values below 61 allow for a leap second.
            if (value.Length < 6
                || !int.TryParse(value.Substring(0, 2), NumberStyles.None, CultureInfo.InvariantCulture, out hours)
                || !int.TryParse(value.Substring(2, 2), NumberStyles.None, CultureInfo.InvariantCulture, out minutes)
                || !double.TryParse(value.Substring(4), NumberStyles.Float, CultureInfo.InvariantCulture, out seconds)
                || hours > 23 || minutes > 59 || seconds >= 61)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEADateValue);
            }
            // For example, "123519.50" gives 12:35:19.5.
            return new TimeSpan(0, hours, minutes, 0).Add(TimeSpan.FromSeconds(seconds));
        }

        /// <summary>
        /// ddmmyy; two-digit years are taken as 2000 to 2099.
        /// </summary>
        private static DateTime ParseDate(string value)
        {
            DateTime date;
            if (!DateTime.TryParseExact(value, "ddMMyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNMEADateValue);
            }
            // Whatever century TryParseExact chose for the two-digit year, only its last two
            // digits are kept and 2000 is added, so yy 94 becomes 2094. The result is marked UTC.
            return DateTime.SpecifyKind(new DateTime(2000 + date.Year % 100, date.Month, date.Day), DateTimeKind.Utc);
        }

        private static double ParseDouble(string value)
        {
            double result;
            // Blank or unreadable text becomes NaN, the unset marker of the readings.
            return double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out result) ? result : double.NaN;
        }

        private static int ParseInt(string value, int defaultValue)
        {
            int result;
            // The caller chooses the fallback: 0 for counts and ids, -1 where a blank value must
            // fail validation.
            return int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
        }

        #endregion
    }
}
