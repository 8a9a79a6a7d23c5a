// Stand-in for System.Devices.RemoteDeviceManager of the RAPI device access library. No device is
// reached over ActiveSync: one simulated handheld, kept in a local folder (see RemoteDevice), is
// plugged in and out with ConnectSimulatedDevice and DisconnectSimulatedDevice, which raise
// DeviceConnected and DeviceDisconnected on every manager. When the setting SIMULATED_HANDHELD (an
// environment variable naming such a folder) is set, that handheld is connected from the start.
using System.Collections.Generic;

namespace System.Devices
{
    public sealed class RemoteDeviceManager : IDisposable
    {
        private static readonly object Sync = new object();
        private static readonly List<RemoteDeviceManager> Managers = new List<RemoteDeviceManager>();
        private static DeviceConnection _connection = DeviceConnection.FromSetting();

        public RemoteDeviceManager()
        {
            Devices = new RemoteDeviceCollection();
            lock (Sync)
                Managers.Add(this);
        }

        public event EventHandler DeviceConnected;

        public event EventHandler DeviceDisconnected;

        public RemoteDeviceCollection Devices { get; private set; }

        internal static DeviceConnection Connection
        {
            get { lock (Sync) return _connection; }
        }

        /// <summary>Plugs in the simulated handheld whose storage is the given folder.</summary>
        public static void ConnectSimulatedDevice(string deviceFolder)
        {
            if (string.IsNullOrEmpty(deviceFolder))
                throw new ArgumentNullException("deviceFolder");
            DisconnectSimulatedDevice();
            lock (Sync)
                _connection = new DeviceConnection(deviceFolder);
            Raise(m => m.DeviceConnected);
        }

        /// <summary>Unplugs the simulated handheld; every call on its RemoteDevice objects then fails.</summary>
        public static void DisconnectSimulatedDevice()
        {
            DeviceConnection connection;
            lock (Sync)
            {
                connection = _connection;
                _connection = null;
            }
            if (connection == null)
                return;
            connection.Connected = false;
            Raise(m => m.DeviceDisconnected);
        }

        public void Dispose()
        {
            lock (Sync)
                Managers.Remove(this);
        }

        private static void Raise(Func<RemoteDeviceManager, EventHandler> handlerOf)
        {
            RemoteDeviceManager[] managers;
            lock (Sync)
                managers = Managers.ToArray();
            foreach (var manager in managers)
            {
                var handler = handlerOf(manager);
                if (handler != null)
                    handler(manager, EventArgs.Empty);
            }
        }
    }

    public sealed class RemoteDeviceCollection
    {
        internal RemoteDeviceCollection() { }

        /// <summary>A new RemoteDevice over the connected handheld, or null when none is connected.</summary>
        public RemoteDevice FirstConnectedDevice
        {
            get
            {
                var connection = RemoteDeviceManager.Connection;
                return connection == null ? null : new RemoteDevice(connection);
            }
        }
    }
}
