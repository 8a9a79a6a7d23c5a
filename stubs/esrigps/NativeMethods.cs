// Stand-in for esrigps.dll (the GPS driver of ESRI.ArcGIS.Mobile): compiled into ESRI.ArcGIS.Mobile
// in place of its Gps.NativeMethods binding class. The driver reads NMEA sentences line by line
// from a serial port (System.IO.Ports) or from a file, on a thread of its own, and hands each one
// to the connection. A port name COMn is looked up in the environment variable ESRIGPS_COMn (a
// serial device such as /dev/ttyUSB0, or a file of NMEA sentences); without one it is the serial
// port of that name (on Windows) or /dev/ttyS(n-1) (elsewhere).
using System;
using System.Globalization;
using System.IO;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Threading;

namespace ESRI.ArcGIS.Mobile.Gps
{
    internal static class NativeMethods
    {
        internal const string c_mobileGpsDllName = "esrigps.dll";

        internal const string ERROR_INVALID_OPERATION = "An invalid operation has occurred on the specified Port";
        internal const string ERROR_VALID_PORT_NOT_FOUND = "Could not find a valid port";

        [StructLayout(LayoutKind.Sequential)]
        internal struct ComPortParameters
        {
            internal GpsBaudRate BaudRate;
            internal int Parity;
            internal int StopBitsType;
            internal int ByteSize;
        }

        internal enum GpsStatus
        {
            CriticalFailure = -4,
            ParseFailure = -3,
            NotConnected = -2,
            Timeout = -1,
            OK = 0,
        }

        internal delegate void StatusUpdate();
        internal delegate void GpsLocationUpdate(int changeType);
        internal delegate void GpsSentenceUpdate(IntPtr sentence);

        private sealed class Port
        {
            internal string Name;
            internal string Source;
            internal ComPortParameters Parameters;
        }

        private sealed class Driver
        {
            internal Port Port;
            internal StatusUpdate Status;
            internal GpsSentenceUpdate Sentence;
            internal int TimeoutInterval = 3000;
            internal volatile GpsStatus State = GpsStatus.NotConnected;
            internal volatile bool Stopping;
            internal readonly ManualResetEvent StopSignal = new ManualResetEvent(false);
            internal Thread Thread;
            internal TextReader Reader;
            internal SerialPort SerialPort;
        }

        /// <summary>
        /// Where the port's sentences come from; null when the port does not exist.
        /// </summary>
        private static string SourceOf(string name)
        {
            string configured = Environment.GetEnvironmentVariable("ESRIGPS_" + name.ToUpperInvariant());
            if (!string.IsNullOrEmpty(configured))
            {
                return File.Exists(configured) ? configured : null;
            }
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                return Array.IndexOf(SerialPort.GetPortNames(), name) >= 0 ? name : null;
            }
            int number;
            if (name.StartsWith("COM", StringComparison.OrdinalIgnoreCase) && int.TryParse(name.Substring(3), NumberStyles.None, CultureInfo.InvariantCulture, out number) && number > 0)
            {
                string device = "/dev/ttyS" + (number - 1).ToString(CultureInfo.InvariantCulture);
                return File.Exists(device) ? device : null;
            }
            return null;
        }

        private static bool IsFile(string source)
        {
            return File.Exists(source) && !source.StartsWith("/dev/", StringComparison.Ordinal);
        }

        internal static IntPtr ComPortInfo_Create(string name, ref ComPortParameters parameters)
        {
            string source = name == null ? null : SourceOf(name.TrimEnd(':'));
            if (source == null)
            {
                throw new InvalidOperationException(ERROR_INVALID_OPERATION);
            }
            return CoreHandles.New(new Port { Name = name.TrimEnd(':'), Source = source, Parameters = parameters });
        }

        /// <summary>
        /// The first port up to the number given whose first line is an NMEA sentence.
        /// </summary>
        internal static IntPtr ComPortInfo_FindGpsCOMPort(int maxPort)
        {
            for (int number = 1; number <= maxPort; number++)
            {
                string name = "COM" + number.ToString(CultureInfo.InvariantCulture);
                string source = SourceOf(name);
                if (source == null)
                {
                    continue;
                }
                ComPortParameters parameters = new ComPortParameters { BaudRate = GpsBaudRate.BaudRate4800, ByteSize = 8 };
                Port port = new Port { Name = name, Source = source, Parameters = parameters };
                try
                {
                    string line = ReadFirstLine(port);
                    if (line != null && line.StartsWith("$", StringComparison.Ordinal))
                    {
                        return CoreHandles.New(port);
                    }
                }
                catch (Exception)
                {
                    // A port that cannot be read is not the GPS.
                }
            }
            throw new InvalidOperationException(ERROR_VALID_PORT_NOT_FOUND);
        }

        private static string ReadFirstLine(Port port)
        {
            if (IsFile(port.Source))
            {
                using (StreamReader reader = new StreamReader(port.Source))
                {
                    return reader.ReadLine();
                }
            }
            using (SerialPort serialPort = OpenSerialPort(port))
            {
                serialPort.ReadTimeout = 1500;
                serialPort.ReadLine();
                return serialPort.ReadLine();
            }
        }

        private static SerialPort OpenSerialPort(Port port)
        {
            SerialPort serialPort = new SerialPort(port.Source, (int)port.Parameters.BaudRate, (Parity)port.Parameters.Parity, port.Parameters.ByteSize == 0 ? 8 : port.Parameters.ByteSize, port.Parameters.StopBitsType == 2 ? StopBits.Two : StopBits.One);
            serialPort.NewLine = "\n";
            serialPort.Open();
            return serialPort;
        }

        internal static string ComPortInfo_GetName(IntPtr portHandle)
        {
            return CoreHandles.Of<Port>(portHandle).Name;
        }

        internal static bool ComPortInfo_GetParams(IntPtr portHandle, ref ComPortParameters parameters)
        {
            parameters = CoreHandles.Of<Port>(portHandle).Parameters;
            return true;
        }

        internal static void ComPortInfo_Release(IntPtr portHandle)
        {
            CoreHandles.Release(portHandle);
        }

        internal static IntPtr GpsDriver_CreateFromComPort(IntPtr portHandle, IntPtr statusHandler, IntPtr updateHandler, IntPtr gpsSentenceHandler)
        {
            return CoreHandles.New(new Driver
            {
                Port = CoreHandles.Of<Port>(portHandle),
                Status = statusHandler == IntPtr.Zero ? null : (StatusUpdate)Marshal.GetDelegateForFunctionPointer(statusHandler, typeof(StatusUpdate)),
                Sentence = gpsSentenceHandler == IntPtr.Zero ? null : (GpsSentenceUpdate)Marshal.GetDelegateForFunctionPointer(gpsSentenceHandler, typeof(GpsSentenceUpdate))
            });
        }

        private static Driver DriverOf(IntPtr driverHandle)
        {
            return CoreHandles.Of<Driver>(driverHandle);
        }

        internal static GpsStatus GpsDriver_GetStatus(IntPtr driverHandle)
        {
            Driver driver = CoreHandles.Get<Driver>(driverHandle);
            return driver == null ? GpsStatus.NotConnected : driver.State;
        }

        internal static int GpsDriver_GetTimeoutInterval(IntPtr driverHandle)
        {
            return DriverOf(driverHandle).TimeoutInterval;
        }

        internal static void GpsDriver_SetTimeoutInterval(IntPtr driverHandle, int nInterval)
        {
            DriverOf(driverHandle).TimeoutInterval = nInterval;
        }

        /// <summary>
        /// Opens the source and starts reading it; a source that cannot be opened fails here.
        /// </summary>
        internal static void GpsDriver_Start(IntPtr driverHandle)
        {
            Driver driver = DriverOf(driverHandle);
            if (driver.Thread != null)
            {
                return;
            }
            if (IsFile(driver.Port.Source))
            {
                driver.Reader = new StreamReader(driver.Port.Source);
            }
            else
            {
                driver.SerialPort = OpenSerialPort(driver.Port);
            }
            driver.Stopping = false;
            driver.StopSignal.Reset();
            driver.State = GpsStatus.OK;
            driver.Thread = new Thread(() => Read(driver)) { IsBackground = true, Name = "GPS driver " + driver.Port.Name };
            driver.Thread.Start();
        }

        /// <summary>
        /// Hands each line read to the connection; a wait longer than the timeout interval, a
        /// file at its end or a read failure is reported as the driver's status.
        /// </summary>
        private static void Read(Driver driver)
        {
            while (!driver.Stopping)
            {
                string line;
                try
                {
                    if (driver.SerialPort != null)
                    {
                        driver.SerialPort.ReadTimeout = driver.TimeoutInterval > 0 ? driver.TimeoutInterval : SerialPort.InfiniteTimeout;
                        line = driver.SerialPort.ReadLine();
                    }
                    else
                    {
                        line = driver.Reader.ReadLine();
                        if (line == null)
                        {
                            SetStatus(driver, GpsStatus.Timeout);
                            driver.StopSignal.WaitOne(Math.Max(50, driver.TimeoutInterval));
                            continue;
                        }
                    }
                }
                catch (TimeoutException)
                {
                    SetStatus(driver, GpsStatus.Timeout);
                    continue;
                }
                catch (Exception)
                {
                    if (!driver.Stopping)
                    {
                        SetStatus(driver, GpsStatus.CriticalFailure);
                    }
                    return;
                }
                line = line.Trim();
                if (line.Length == 0 || driver.Stopping)
                {
                    continue;
                }
                SetStatus(driver, GpsStatus.OK);
                if (driver.Sentence != null)
                {
                    IntPtr sentence = Marshal.StringToHGlobalAnsi(line);
                    try
                    {
                        driver.Sentence(sentence);
                    }
                    finally
                    {
                        Marshal.FreeHGlobal(sentence);
                    }
                }
            }
        }

        private static void SetStatus(Driver driver, GpsStatus status)
        {
            bool changed = driver.State != status;
            driver.State = status;
            if ((changed || status != GpsStatus.OK) && driver.Status != null && !driver.Stopping)
            {
                driver.Status();
            }
        }

        internal static void GpsDriver_Stop(IntPtr driverHandle)
        {
            Driver driver = DriverOf(driverHandle);
            driver.Stopping = true;
            driver.StopSignal.Set();
            if (driver.SerialPort != null)
            {
                driver.SerialPort.Close();
            }
            if (driver.Thread != null && driver.Thread != Thread.CurrentThread)
            {
                driver.Thread.Join(Math.Max(1000, driver.TimeoutInterval + 500));
            }
            if (driver.Reader != null)
            {
                driver.Reader.Dispose();
            }
            driver.Thread = null;
            driver.Reader = null;
            driver.SerialPort = null;
            driver.State = GpsStatus.NotConnected;
        }

        internal static IntPtr GpsDriver_Release(IntPtr driverHandle)
        {
            Driver driver = CoreHandles.Get<Driver>(driverHandle);
            if (driver != null && driver.Thread != null)
            {
                GpsDriver_Stop(driverHandle);
            }
            CoreHandles.Release(driverHandle);
            return IntPtr.Zero;
        }
    }
}
