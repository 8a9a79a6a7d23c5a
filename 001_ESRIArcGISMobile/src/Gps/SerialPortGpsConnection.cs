/*
 * Wraps a native serial-port GPS driver as an NMEA connection. While closed, the baud rate, port
 * name, logging file and timeout live in fields that can be written to and read back from XML.
 * OnOpen gets a native port handle, either by auto-discovery or by creating a port from the stored
 * settings. It then creates and starts a native driver wired to three delegates passed as function
 * pointers, and when a logging file is set it appends every received sentence to that file.
 * OnClose stops the driver, frees the port handle through the NativePortHandle setter and closes
 * the log writer.
 */
using System;
using System.Text;
using System.ComponentModel;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Runtime.InteropServices;
using System.Security;
using System.Globalization;
using System.IO;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// Represents a Serial Port GPS Connection.
    /// </summary>
    [XmlRoot("SerialPortGpsConnection")]
    [DesignerCategory("code")]
    public class SerialPortGpsConnection : NmeaGpsConnection, IXmlSerializable
    {
        #region Constants

        /// <summary>
        /// Data bits per byte, copied into the native port parameters by OpenPort.
        /// </summary>
        const int BYTE_SIZE = 8;

        /// <summary>
        /// Passed unchanged as the Parity field of the native port parameters in OpenPort.
        /// </summary>
        const int PARITY_TYPE = 0;

        /// <summary>
        /// Passed unchanged as the StopBitsType field of the native port parameters in OpenPort.
        /// </summary>
        const int STOP_BITS_TYPE = 0;

        /// <summary>
        /// Message of the ArgumentOutOfRangeException that the PortName setter throws for a
        /// negative bare port number.
        /// </summary>
        const string ERROR_INVALID_PORT = "COM port is invalid";

        #endregion

        #region Fields

        /// <summary>
        /// Owned native port handle; only ever assigned through NativePortHandle, whose setter
        /// releases the previous handle first.
        /// </summary>
        private IntPtr _nativePortHandle;

        /// <summary>
        /// Baud rate used by OpenPort; the BaudRate getter returns it only while no native driver
        /// exists.
        /// </summary>
        private GpsBaudRate _baudeRate = GpsBaudRate.BaudRate4800;
        /// <summary>
        /// Port name as normalized by the PortName setter; OnOpen auto-discovers the port when this
        /// matches the resource default name, ignoring case.
        /// </summary>
        private string _portName = Convert.ToString("AUTO", CultureInfo.InvariantCulture);
        /// <summary>
        /// Logging path; ReadXml writes this field directly, so loading from XML raises no
        /// LoggingFile change notification.
        /// </summary>
        private string _loggingFile;
        /// <summary>
        /// Exists only between a successful OnOpen with a logging file and the next OnClose.
        /// </summary>
        private StreamWriter _loggingWriter;
        /// <summary>
        /// Cached driver timeout: pushed to the driver in OnOpen and refreshed from it by the
        /// getter while open.
        /// </summary>
        private int _timeoutInterval = 3000;
        #endregion

        #region Initialize

        /// <summary>
        /// Initializes a new instance of the <see cref="T:SerialPortGpsConnection"/> class.
        /// </summary>
        public SerialPortGpsConnection()
        {

        }

        /// <summary>
        /// Creates a new instance of <see cref="T:SerialPortGpsConnection"/> class,
        /// and adds it to the specified list.
        /// </summary>
        /// <param name="container">The specified container to add to.</param>
        public SerialPortGpsConnection(IContainer container)
            : this()
        {
            // Checked before Add so a null container fails with a clear argument error instead of
            // a NullReferenceException.
            if (container == null) throw new ArgumentNullException("container");
            container.Add(this);
        }

        #endregion

        #region IXmlSerializable

        /// <summary>
        /// This method is reserved and should not be used.
        /// </summary>
        /// <returns></returns>
        /// <remarks><para>When implementing the <see cref="T:IXmlSerializable"/> interface, you should return 
        /// null (Nothing in Visual Basic) from this method, and instead, if specifying a custom schema is required, 
        /// apply the <see cref="T:XmlSchemaProviderAttribute"/> to the class.</para></remarks>
        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Reads the XML.
        /// </summary>
        /// <param name="reader">The reader.</param>
        public void ReadXml(System.Xml.XmlReader reader)
        {
            // Expects the reader on the start tag of the element that wraps the settings; its name
            // marks where the loop below stops.
            if (reader == null) throw new ArgumentNullException("reader");
            if (reader.IsEmptyElement)
            {
                // A self-closing element has no children, so every setting keeps its current
                // value.
                return;
            }

            string gpsConnectionName = reader.Name;

            // Steps into the children; if the stream ends here there is nothing to read.
            if (!reader.Read())
            {
                return;
            }

            // Every branch below consumes a whole element or node (ReadElementContentAsString,
            // Skip or Read), so each pass moves forward.
            while (true)
            {
                // End tags with other names are stepped over; the loop ends only at the wrapper's
                // own end tag or at the end of the stream.
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
                {
                    if (reader.Name == gpsConnectionName)
                    {
                        break;
                    }
                    if (!reader.Read()) break;
                    continue;
                }
                if (reader.Name == "BaudRate")
                {
                    string baudRate = reader.ReadElementContentAsString();
                    // Parse ignores case, so "baudrate4800" gives BaudRate4800; an unknown name
                    // throws ArgumentException, and the setter throws if the connection is open.
                    BaudRate = (GpsBaudRate)Enum.Parse(typeof(GpsBaudRate), baudRate, true);
                }
                else if (reader.Name == "PortName")
                {
                    // Goes through the PortName setter, so "com 3:" is stored as "COM3" and an
                    // invalid value throws here.
                    PortName = reader.ReadElementContentAsString();
                }
                else if (reader.Name == "LoggingFile")
                {
                    // A LoggingFile element written as empty comes back as an empty string, which
                    // OnOpen treats the same as no logging.
                    _loggingFile = reader.ReadElementContentAsString();
                }
                else
                {
                    reader.Skip();
                }
            }
            // Consumes the wrapper's end tag so the caller's reader continues after this element.
            if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
                reader.Read();
        }

        /// <summary>
        /// Writes the XML.
        /// </summary>
        /// <param name="writer">The writer.</param>
        public void WriteXml(System.Xml.XmlWriter writer)
        {
            // Writes only the child elements; the caller writes the wrapper element that ReadXml
            // expects.
            if (writer == null) throw new ArgumentNullException("writer");
            // Writes the enum name, such as "BaudRate4800", which ReadXml parses back.
            writer.WriteElementString("BaudRate", BaudRate.ToString());
            writer.WriteElementString("PortName", PortName.ToString());
            writer.WriteElementString("LoggingFile", _loggingFile);
        }

        #endregion Serialization

        #region Public API

        /// <summary>
        /// Gets or sets the baud rate for communication with GPS receiver.
        /// </summary>
        /// <value>The baud rate.</value>
        [DefaultValue(GpsBaudRate.BaudRate4800)]
        public GpsBaudRate BaudRate
        {
            get
            {
                // With no driver the stored value is returned; once a driver exists, the port
                // parameters are queried from the native port handle.
                if (this.NativeDriverHandle == IntPtr.Zero)
                {
                    return _baudeRate;
                }
                var paras = new NativeMethods.ComPortParameters();
                NativeMethods.ComPortInfo_GetParams(this.NativePortHandle, ref paras);
                return paras.BaudRate;
            }
            set
            {
                // Settings are applied only when the port is created, so changing them while open
                // is rejected.
                if (this.IsOpen) throw new InvalidOperationException(Resources.InvalidOperationException_CantChangePropertiesWhenOpened);

                _baudeRate = value;
                OnPropertyChanged("BaudRate");
            }
        }

        /// <summary> 
        /// Gets or sets the COM port name, for example "COM0". The current
        /// implementation supports values from "COM0" to "COM9" inclusive.
        /// </summary>
        [DefaultValue("AUTO")]
        public string PortName
        {
            get
            {
                // A device path (a serial port of a Unix machine, e.g. /dev/ttyS0) keeps its case.
                return _portName.StartsWith("/") ? _portName : Convert.ToString(_portName.ToUpper(), CultureInfo.InvariantCulture);
            }
            set
            {
                // Rejected while open because OnOpen has already used the stored name.
                if (this.IsOpen) throw new InvalidOperationException(Resources.InvalidOperationException_CantChangePropertiesWhenOpened);

                // Null or empty resets to automatic discovery.
                if (string.IsNullOrEmpty(value))
                {
                    value = "AUTO"; // auto == default value
                }

                // Device paths are stored verbatim and skip the COM-name parsing below.
                if (value.StartsWith("/"))
                {
                    _portName = value;
                    OnPropertyChanged("PortName");
                    return;
                }

                // Upper-cased with spaces removed, so "com 4:" becomes "COM4:" here and "COM4"
                // after the colon step.
                string trimmedPortName = Convert.ToString(value.ToUpper(), CultureInfo.InvariantCulture);
                trimmedPortName = trimmedPortName.Replace(" ", "");

                if (trimmedPortName == "AUTO")
                {
                    _portName = trimmedPortName;
                    OnPropertyChanged("PortName");
                }
                else
                {
                    // Only a trailing colon triggers this, but Replace then removes every colon in
                    // the name.
                    if (trimmedPortName.EndsWith(":"))
                    {
                        trimmedPortName = trimmedPortName.Replace(":", "");
                    }
                    // "COM7" passes because "7" parses to 7; an empty or non-numeric suffix such
                    // as "COMX" makes Convert.ToInt32 throw FormatException.
                    if (trimmedPortName.StartsWith("COM") &&
                        (Convert.ToInt32(trimmedPortName.Substring(3), CultureInfo.InvariantCulture)) >= 0)
                    {
                        _portName = trimmedPortName;
                        OnPropertyChanged("PortName");
                    }
                    else
                    {
                        // A bare number is accepted, so "5" is stored as "COM5"; any other text,
                        // such as "GPS", throws FormatException here.
                        int tempPortNumber = Convert.ToInt32(trimmedPortName, CultureInfo.InvariantCulture);
                        if (tempPortNumber >= 0)
                        {
                            _portName = "COM" + Convert.ToString(tempPortNumber, CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            // A negative bare number such as "-2" ends here.
                            throw new ArgumentOutOfRangeException("value", ERROR_INVALID_PORT);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets the name of the port in use, or PortName when no port is open.
        /// </summary>
        public string UsedPortName
        {
            get
            {
                // While a port is open, the name comes from the native port, which after
                // auto-discovery can differ from PortName.
                if (this.NativePortHandle != IntPtr.Zero)
                {
                    string curName = NativeMethods.ComPortInfo_GetName(this.NativePortHandle);
                    string tempPortName = curName;
                    // Normalized like the PortName setter ("com 3:" gives "COM3"); a device path
                    // or a null name is returned as is.
                    if (tempPortName != null && !tempPortName.StartsWith("/"))
                    {
                        tempPortName = tempPortName.Replace(" ", "");
                        if (tempPortName.EndsWith(":"))
                        {
                            tempPortName = tempPortName.Replace(":", "");
                        }
                        return Convert.ToString(tempPortName.ToUpper(), CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        return tempPortName;
                    }
                }
                else
                {
                    return PortName;
                }
            }
        }

        /// <summary>
        /// Gets or sets the path to a file to which the incoming NMEA messages will be logged.
        /// </summary>
        public string LoggingFile
        {
            get
            {
                return _loggingFile;
            }
            set
            {
                // Assigning the same path raises no change notification.
                if (_loggingFile == value) return;
                _loggingFile = value;
                OnPropertyChanged("LoggingFile");
            }
        }

        /// <summary>
        /// Gets or sets the value which specifies the time interval that is waited 
        /// until a GPS location is provided by the GPS.  
        /// </summary>
        [DefaultValue(3000)]
        public int TimeoutInterval
        {
            get
            {
                // While open, the driver's value is read and also cached in the field.
                if (IsOpen)
                {
                    _timeoutInterval = NativeMethods.GpsDriver_GetTimeoutInterval(this.NativeDriverHandle);
                }
                return _timeoutInterval;
            }
            set
            {
                // Unlike the other settings, the timeout may change while open; it is pushed
                // straight to the running driver.
                if (IsOpen)
                {
                    NativeMethods.GpsDriver_SetTimeoutInterval(this.NativeDriverHandle, value);
                }
                _timeoutInterval = value;
                OnPropertyChanged("TimeoutInterval");
            }
        }

        #endregion

        #region Protected Operations

        /// <summary>
        /// Called when the connection is about to be opened.
        /// </summary>
        protected override void OnOpen()
        {
            try
            {
                // Compared ignoring case, so "auto" and "AUTO" both select discovery.
                if (string.Compare(_portName, Resources.SerialPortGpsConnection_PortNameDefault, true) == 0)
                {
                    AutoDiscoverPortName();
                }
                else
                {
                    OpenPort();
                }

                // Both branches above leave the chosen port in NativePortHandle, and the driver is
                // built on that port.
                IntPtr driverHandle = NativeMethods.GpsDriver_CreateFromComPort(this.NativePortHandle,
                    Marshal.GetFunctionPointerForDelegate(_statusHandler),
                    Marshal.GetFunctionPointerForDelegate(_locationHandler),
                    Marshal.GetFunctionPointerForDelegate(_sentenseHandler));

                this.NativeDriverHandle = driverHandle;

                // The cached timeout is applied before Start, so it already holds for the driver's
                // first fix.
                NativeMethods.GpsDriver_SetTimeoutInterval(this.NativeDriverHandle, _timeoutInterval);

                NativeMethods.GpsDriver_Start(this.NativeDriverHandle);

                if (!string.IsNullOrEmpty(_loggingFile))
                {
                    // Opens with append set to false, so each open overwrites the previous log,
                    // written as ASCII.
                    _loggingWriter = new StreamWriter(_loggingFile, false, Encoding.ASCII);
                    // Automatic flushing is off; the sentence handler flushes after each line
                    // instead.
                    _loggingWriter.AutoFlush = false;

                    // The handler is attached only when logging is on; OnClose detaches it
                    // whenever a driver handle exists.
                    SentenceReceived += NativeSerialPortGpsConnection_SentenceReceived;
                }
            }
            catch (FileNotFoundException e)
            {
                // Close releases any handles already created, then the error is rethrown as an
                // IOException that names the port.
                this.Close();
                throw new IOException("The port " + PortName + " does not exist", e);
            }
            catch (Exception)
            {
                // Any other failure also releases the partial setup, then rethrows the original
                // exception.
                this.Close();
                throw;
            }

            // Runs only after the driver and the optional logger are set up.
            base.OnOpen();
        }

        /// <summary>
        /// Called when the connection is about to be closed.
        /// </summary>
        protected override void OnClose()
        {
            // Only a created driver has a subscription to remove and a driver to stop.
            if (this.NativeDriverHandle != IntPtr.Zero)
            {
                SentenceReceived -= NativeSerialPortGpsConnection_SentenceReceived;

                NativeMethods.GpsDriver_Stop(this.NativeDriverHandle);
            }

            // Assigning zero through the setter releases the native port.
            this.NativePortHandle = IntPtr.Zero;
            this.NativeDriverHandle = IntPtr.Zero;

            if (_loggingWriter != null)
            {
                // Closing the writer flushes and closes the log file.
                _loggingWriter.Close();
            }
            _loggingWriter = null;

            base.OnClose();
        }

        #endregion

        #region Handles Native Resources

        /// <summary>
        /// Assigning a handle releases the one held before, so setting IntPtr.Zero is how the port
        /// is freed.
        /// </summary>
        private IntPtr NativePortHandle
        {
            get
            {
                return _nativePortHandle;
            }
            set
            {
                if (_nativePortHandle != IntPtr.Zero)
                {
                    NativeMethods.ComPortInfo_Release(_nativePortHandle);
                }
                _nativePortHandle = value;
            }
        }
        #endregion Handles Native Resources

        #region Sentences

        /// <summary>
        /// Writes one line per sentence and flushes it, so the log stays complete even though
        /// AutoFlush is off.
        /// </summary>
        private void NativeSerialPortGpsConnection_SentenceReceived(object sender, NmeaSentenceEventArgs e)
        {
            if (_loggingWriter != null)
            {
                _loggingWriter.WriteLine(e.Sentence);
                _loggingWriter.Flush();
            }
        }

        #endregion

        #region Implementation
        private void AutoDiscoverPortName()
        {
            // The result replaces and releases any port held before.
            var portHandle = NativeMethods.ComPortInfo_FindGpsCOMPort(32);
            this.NativePortHandle = portHandle;
        }

        /// <summary>
        /// Builds the port from the stored baud rate and the fixed framing constants, using the
        /// normalized port name.
        /// </summary>
        private void OpenPort()
        {
            var portParameters = new NativeMethods.ComPortParameters();
            portParameters.BaudRate = _baudeRate;
            portParameters.ByteSize = BYTE_SIZE;
            portParameters.Parity = PARITY_TYPE;
            portParameters.StopBitsType = STOP_BITS_TYPE;

            IntPtr portHandle = NativeMethods.ComPortInfo_Create(_portName, ref portParameters);
            this.NativePortHandle = portHandle;
        }
        #endregion

    }

}
