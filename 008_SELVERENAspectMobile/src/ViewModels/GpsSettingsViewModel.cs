/*
 * Edits the serial GPS connection settings for a form bound to this view model. The constructor
 * closes any open connection, loads baud rate and port from Preferences, and lists the machine's
 * serial ports sorted by name. The find and test commands both go through IsPortValid, which opens
 * the shared connection on a given port name, adopts the port it actually used, and closes it
 * again in a finally block. SaveSettings writes the chosen values into the preferences, serializes
 * them as XML to the preferences path and applies them to the connection; CancelForm puts the
 * preference port back on the connection, since testing changes it.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using ESRI.ArcGIS.Mobile.Gps;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.MvvmLight.CF;
using SELVEREN.MvvmLight.CF.Extra;
using SELVEREN.MvvmLight.CF.Extra.Binding;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    public class GpsSettingsViewModel : BindingFormViewModel
    {
        /// <summary>
        /// Shared connection: closed on construction, reopened and closed by each test, and given
        /// the final settings on save.
        /// </summary>
        private readonly SerialPortGpsConnection _connection;
        private readonly Preferences _preferences;
        private readonly IUserPrompter _prompter;
        private string _baudRate;
        private ICommand _findPortCommand;
        private string _port;
        private ICommand _saveSettingsCommand;
        private ICommand _showFieldGuideCommand;
        private ICommand _testPortCommand;

        public GpsSettingsViewModel(Preferences preferences, SerialPortGpsConnection connection, IUserPrompter prompter)
        {
            if (preferences == null)
            {
                throw new ArgumentNullException("preferences");
            }
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            if (prompter == null)
            {
                throw new ArgumentNullException("prompter");
            }

            _preferences = preferences;
            _connection = connection;
            _prompter = prompter;

            // Close connection
            if (connection.IsOpen)
                connection.Close();

            // Baud rate
            BaudRate = GetBaudRateString(preferences.GpsConnectionSettings.BaudRate);

            // Select Port
            Ports = SerialPort.GetPortNames().ToList().OrderBy(p => p).ToList();
            // When the saved port is not present and at least one port exists, the preference
            // object itself is overwritten with the first sorted name; with ports COM3 and COM1
            // and a saved COM7, it becomes COM1. With no ports the saved name is kept even though
            // it is absent from the list. This change to the preferences is made in memory even if
            // the form is later cancelled.
            if (!Ports.Contains(preferences.GpsConnectionSettings.PortName))
            {
                if (Ports.Count > 0)
                {
                    // None are selected. So just select the first one.
                    preferences.GpsConnectionSettings.PortName = Ports[0];
                }
            }
            // Read after the fallback above, so Port shows either the saved port or the
            // substituted first port.
            Port = preferences.GpsConnectionSettings.PortName;

            // Baud Rates
            BaudRates = new List<string>
                {
                    "4800",
                    "9600",
                    "14400",
                    "19200",
                    "38400",
                    "56000",
                    "57600",
                    "115200"
                };
        }

        #region Binding Properties

        public string BaudRate
        {
            get
            {
                return _baudRate;
            }
            set
            {
                _baudRate = value;
                // Raising the change notification lets controls bound to BaudRate refresh when the
                // value is set from code.
                RaisePropertyChanged("BaudRate");
            }
        }

        /// <summary>
        /// Holds exactly the eight strings that GetBaudRate recognises.
        /// </summary>
        public IList<string> BaudRates { get; private set; }

        public ICommand FindPortCommand
        {
            // The command is created on first access and cached, so every binding receives the
            // same instance.
            get { return _findPortCommand ?? (_findPortCommand = new RelayCommand(FindPort)); }
        }

        public string Port
        {
            get
            {
                return _port;
            }
            set
            {
                _port = value;
                RaisePropertyChanged("Port");
            }
        }

        public IList<string> Ports { get; private set; }

        public ICommand SaveSettingsCommand { get { return _saveSettingsCommand ?? (_saveSettingsCommand = new RelayCommand(SaveSettings)); } }

        public ICommand ShowFieldGuideCommand
        {
            get { return _showFieldGuideCommand ?? (_showFieldGuideCommand = new RelayCommand(Runner.OpenFieldGuide)); }
        }

        /// <summary>
        /// The test command is enabled only while CanTestPort finds a non-empty Port.
        /// </summary>
        public ICommand TestPortCommand { get { return _testPortCommand ?? (_testPortCommand = new RelayCommand(TestPort, CanTestPort)); } }

        #endregion

        /// <summary>
        /// Only the port name needs restoring, because the connection's baud rate is changed only
        /// in SaveSettings.
        /// </summary>
        public override void CancelForm()
        {
            // Restore the port before exiting without saving.
            _connection.PortName = _preferences.GpsConnectionSettings.PortName;
            base.CancelForm();
        }

        private static GpsBaudRate GetBaudRate(string baudRateNumber)
        {
            // Any string not listed, including null or an empty string, falls through to
            // BaudRate4800.
            switch (baudRateNumber)
            {
                case "4800":
                    return GpsBaudRate.BaudRate4800;
                case "9600":
                    return GpsBaudRate.BaudRate9600;
                case "14400":
                    return GpsBaudRate.BaudRate14400;
                case "19200":
                    return GpsBaudRate.BaudRate19200;
                case "38400":
                    return GpsBaudRate.BaudRate38400;
                case "56000":
                    return GpsBaudRate.BaudRate56000;
                case "57600":
                    return GpsBaudRate.BaudRate57600;
                case "115200":
                    return GpsBaudRate.BaudRate115200;
            }
            return GpsBaudRate.BaudRate4800;
        }

        private static string GetBaudRateString(GpsBaudRate baudRate)
        {
            // Maps the stored enum back to the text shown in the form; any enum value not listed
            // yields "4800".
            switch (baudRate)
            {
                case GpsBaudRate.BaudRate1200:
                    return "1200";
                case GpsBaudRate.BaudRate2400:
                    return "2400";
                case GpsBaudRate.BaudRate4800:
                    return "4800";
                case GpsBaudRate.BaudRate9600:
                    return "9600";
                case GpsBaudRate.BaudRate14400:
                    return "14400";
                case GpsBaudRate.BaudRate19200:
                    return "19200";
                case GpsBaudRate.BaudRate38400:
                    return "38400";
                case GpsBaudRate.BaudRate56000:
                    return "56000";
                case GpsBaudRate.BaudRate57600:
                    return "57600";
                case GpsBaudRate.BaudRate115200:
                    return "115200";
            }
            return "4800";
        }

        private bool CanTestPort()
        {
            return !string.IsNullOrEmpty(Port);
        }

        private void FindPort()
        {
            // "AUTO" is passed as the port name; when the connection opens, Port takes the
            // connection's UsedPortName, which the success prompt then reports.
            if (IsPortValid("AUTO"))
            {
                _prompter.ShowOkPrompt(string.Format("A GPS connection was found on {0}.", Port), "Port Found");
            }
            else
            {
                _prompter.ShowOkPrompt("A GPS connection was not found.", "Port Not Found");
            }
        }

        private bool IsPortValid(string portName)
        {
            // The wait cursor is shown for the whole attempt and released when the using block
            // disposes it.
            using (var waitCursor = GetWaitCursor())
            {
                waitCursor.Enable();
                // Any open session is closed before the port name is changed and the connection
                // reopened.
                if (_connection.IsOpen)
                {
                    _connection.Close();
                }

                _connection.PortName = portName;
                try
                {
                    _connection.Open();
                    // An Open that returns without throwing but leaves the connection closed still
                    // counts as a failure.
                    if (_connection.IsOpen)
                    {
                        Port = _connection.UsedPortName;
                        return true;
                    }
                    return false;
                }
                catch (Exception e)
                {
                    // Exceptions are logged at Info level and turned into false, so callers only
                    // show the not-found or unsuccessful prompt.
                    ErrorLogger.Info("Auto finding of a GPS port failed.", e);
                    return false;
                }
                finally
                {
                    // Runs on success, failure and exception alike, so the connection is always
                    // left closed after a check, while Port keeps any name found.
                    if (_connection.IsOpen)
                    {
                        _connection.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Preferences are updated and written to disk before the connection is touched; the
        /// connection is closed and then given the saved baud rate and port, and is left closed
        /// when the form closes.
        /// </summary>
        private void SaveSettings()
        {
            var serializer = new XmlSerializer<Preferences>();

            _preferences.GpsConnectionSettings.BaudRate = GetBaudRate(BaudRate);
            _preferences.GpsConnectionSettings.PortName = Port;
            _preferences.Serialize(serializer, Locations.PreferencesPath);

            if (_connection.IsOpen)
            {
                _connection.Close();
            }

            _connection.BaudRate = _preferences.GpsConnectionSettings.BaudRate;
            _connection.PortName = _preferences.GpsConnectionSettings.PortName;

            CloseForm();
        }

        private void TestPort()
        {
            // Checks the currently selected Port; on success Port may be replaced by the
            // connection's UsedPortName.
            if (IsPortValid(Port))
            {
                _prompter.ShowOkPrompt("The connection was succesful", "Connection Successful");
            }
            else
            {
                _prompter.ShowOkPrompt("The connection was unsuccessful.", "Connection Unsuccessful");
            }
        }
    }
}
