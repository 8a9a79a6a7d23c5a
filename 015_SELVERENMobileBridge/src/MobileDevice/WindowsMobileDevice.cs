/*
 * Shares one connection to the first connected Windows Mobile device among all instances. All
 * device state is static, guarded by Locker and reference-counted by _deviceCount. The first
 * instance creates the RemoteDeviceManager and loads the device. Every instance subscribes to
 * connect and disconnect events, which reload or drop the shared state and then raise
 * DeviceAvailabilityChanged. Device calls go through RunTask using a shared TaskBroker, which
 * AttachDevice creates before the base constructor runs. Accessors throw InvalidOperationException
 * while no device is available. Disposing the last instance tears everything down, and a later
 * instance rebuilds it.
 */
using System;
using System.Collections.Generic;
using System.Devices;
using System.Linq;
using System.Runtime.InteropServices;

using SELVEREN.Common.Storage;
using SELVEREN.Common.Tasks;
using SELVEREN.MobileBridge.Rapi;

namespace SELVEREN.MobileBridge.MobileDevice
{
    public sealed class WindowsMobileDevice : WindowsMobileTasker<MobileDeviceException>, IWindowsMobileDevice
    {
        /// <summary>
        /// Guards every static field. C# locks are re-entrant, so accessors can read
        /// DeviceAvailable, and the constructor can call LoadDevice, while already holding it.
        /// </summary>
        private static readonly object Locker = new object();
        private static bool _deviceAvailable;
        /// <summary>
        /// Counts undisposed instances: the first constructor initializes the shared state, and the
        /// Dispose that brings the count to 0 tears it down.
        /// </summary>
        private static int _deviceCount;
        private static WindowsMobileRapiInvoker _invoker;
        private static IMobileDeviceRegistry _registry;
        private static RemoteDevice _remoteDevice;
        private static RemoteDeviceManager _remoteDeviceManager;
        private static TaskBroker _taskBroker;
        /// <summary>
        /// Created when the type loads, disposed and nulled by the last Dispose, and recreated by
        /// AttachDevice for the next instance.
        /// </summary>
        private static DedicatedTaskScheduler _taskScheduler = new DedicatedTaskScheduler();
        private static IMobileDeviceTransport _transport;
        private static FileSystem _fileSystem;
        /// <summary>
        /// Per-instance, so each instance decrements _deviceCount at most once.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// AttachDevice runs before the base constructor, so the broker exists before the body
        /// calls RunTask.
        /// </summary>
        public WindowsMobileDevice()
            : base(AttachDevice())
        {
            lock (Locker)
            {
                if (_deviceCount == 0)
                {
                    // If the device libraries fail to load or COM fails, the exception is
                    // swallowed. _remoteDeviceManager then stays null and the device stays
                    // unavailable.
                    try
                    {
                        RunTask(() => _remoteDeviceManager = new RemoteDeviceManager());

                        LoadDevice();
                    }
                    catch (TypeInitializationException)
                    {
                    }
                    catch (TypeLoadException)
                    {
                    }
                    catch (COMException)
                    {
                    }
                }

                // Incremented even when initialization failed, so the matching Dispose still
                // balances the count.
                _deviceCount++;
            }

            // Each instance adds its own handlers, so one connection change makes every live
            // instance call LoadDevice or RemoveDevice. The guards inside those methods make the
            // repeats do nothing.
            if (_remoteDeviceManager != null)
            {
                _remoteDeviceManager.DeviceConnected += OnRemoteDeviceConnected;
                _remoteDeviceManager.DeviceDisconnected += OnRemoteDeviceDisconnected;
            }
        }

        public bool DeviceAvailable
        {
            get
            {
                lock (Locker)
                {
                    return _deviceAvailable;
                }
            }
        }

        public FileSystem FileSystem
        {
            get
            {
                lock (Locker)
                {
                    if (!DeviceAvailable)
                    {
                        throw new InvalidOperationException("The device is not available.");
                    }

                    return _fileSystem;
                }
            }
        }

        public string Name
        {
            get
            {
                lock (Locker)
                {
                    if (!DeviceAvailable)
                    {
                        throw new InvalidOperationException("The device is not available.");
                    }

                    // The name is queried on the device each time rather than cached.
                    return RunTask(() => _remoteDevice.Name);
                }
            }
        }

        public IRapiInvoker RapiInvoker
        {
            get
            {
                lock (Locker)
                {
                    if (!DeviceAvailable)
                    {
                        throw new InvalidOperationException("The device is not available.");
                    }

                    return _invoker;
                }
            }
        }

        public IMobileDeviceRegistry Registry
        {
            get
            {
                lock (Locker)
                {
                    if (!DeviceAvailable)
                    {
                        throw new InvalidOperationException("The device is not available.");
                    }

                    return _registry;
                }
            }
        }

        public WindowsMobileSecurityConfiguration SecurityConfiguration
        {
            get
            {
                lock (Locker)
                {
                    if (!DeviceAvailable)
                    {
                        throw new InvalidOperationException("The device is not available.");
                    }

                    // Builds a new wrapper over the shared registry on each read.
                    return new WindowsMobileSecurityConfiguration(_registry);
                }
            }
        }

        public IMobileDeviceTransport Transport
        {
            get
            {
                lock (Locker)
                {
                    if (!DeviceAvailable)
                    {
                        throw new InvalidOperationException("The device is not available.");
                    }

                    return _transport;
                }
            }
        }

        /// <summary>Raised when the device is available or unavailable.</summary>
        public event EventHandler<MobileDeviceAvailabilityChangedEventArgs> DeviceAvailabilityChanged;

        /// <summary>Detaches this <see cref="WindowsMobileDevice"></see></summary>
        public void Detach()
        {
            Dispose();
        }

        /// <summary>Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.</summary>
        public void Dispose()
        {
            // Only the first call on an instance decrements the count; later calls to Dispose or
            // Detach on the same instance do nothing.
            lock (Locker)
            {
                if (_disposed)
                {
                    return;
                }

                _disposed = true;

                // Removes only this instance's handlers; other instances keep receiving events.
                if (_remoteDeviceManager != null)
                {
                    _remoteDeviceManager.DeviceConnected -= OnRemoteDeviceConnected;
                    _remoteDeviceManager.DeviceDisconnected -= OnRemoteDeviceDisconnected;
                }

                _deviceCount--;

                // Only the last instance reaches this teardown. With two instances, the first
                // Dispose only moves the count from 2 to 1.
                if (_deviceCount == 0)
                {
                    if (_remoteDevice != null)
                    {
                        RunTask(() =>
                                {
                                    _remoteDevice.Dispose();
                                    return;
                                });
                        _remoteDevice = null;
                    }

                    // The manager's disposal runs through RunTask, so it is skipped when no broker
                    // is left to run it.
                    if (_remoteDeviceManager != null && _taskBroker != null)
                    {
                        RunTask(() =>
                                {
                                    _remoteDeviceManager.Dispose();
                                    return;
                                });
                        _remoteDeviceManager = null;
                    }

                    if (_taskScheduler != null)
                    {
                        _taskScheduler.Dispose();
                    }

                    // After these are cleared, the next constructor's AttachDevice builds a new
                    // scheduler and broker, and the count of 0 makes it recreate the manager.
                    _taskScheduler = null;
                    _taskBroker = null;
                    _fileSystem = null;
                    _transport = null;
                    _registry = null;
                    _invoker = null;
                    _deviceAvailable = false;
                }
            }
        }

        public string GetFolderPath(WindowsMobileFolder folder)
        {
            lock (Locker)
            {
                if (!DeviceAvailable)
                {
                    throw new InvalidOperationException("The device is not available.");
                }

                // Each WindowsMobileFolder value maps to the SpecialFolder of the same name; any
                // other value gives an empty string instead of throwing.
                switch (folder)
                {
                    case WindowsMobileFolder.ApplicationData:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.ApplicationData));
                    case WindowsMobileFolder.Desktop:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.Desktop));
                    case WindowsMobileFolder.Favorites:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.Favorites));
                    case WindowsMobileFolder.Fonts:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.Fonts));
                    case WindowsMobileFolder.MyDocuments:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.MyDocuments));
                    case WindowsMobileFolder.MyPictures:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.MyPictures));
                    case WindowsMobileFolder.ProgramFiles:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.ProgramFiles));
                    case WindowsMobileFolder.StartMenu:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.StartMenu));
                    case WindowsMobileFolder.Startup:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.Startup));
                    case WindowsMobileFolder.Windows:
                        return RunTask(() => _remoteDevice.GetFolderPath(SpecialFolder.Windows));
                    default:
                        return String.Empty;
                }
            }
        }

        public string GetTempPath()
        {
            lock (Locker)
            {
                if (!DeviceAvailable)
                {
                    throw new InvalidOperationException("The device is not available.");
                }

                return RunTask(() => _remoteDevice.GetTempPath());
            }
        }

        /// <summary>
        /// Determines whether a window is showing with the indicated text.
        /// </summary>
        /// <param name="query">The query.</param>
        /// <param name="queryType">Type of the query.</param>
        /// <returns><c>true</c> if a window with the indicated text is present; otherwise <c>false</c>.</returns>
        public bool IsWindowShowing(string query, WindowQueryType queryType)
        {
            // Whitespace-only text is rejected as well, and it is reported as
            // ArgumentNullException.
            if (String.IsNullOrWhiteSpace(query))
            {
                throw new ArgumentNullException("query");
            }

            switch (queryType)
            {
                case WindowQueryType.Title:
                    return DoesWindowWithTextExist(query);

                case WindowQueryType.Class:
                    return DoesWindowWithClassExist(query);

                default:
                    throw new ArgumentOutOfRangeException("queryType");
            }
        }

        public void StartProcess(string applicationName, string commandLine)
        {
            // Starts the process with no creation flags.
            StartProcess(applicationName, commandLine, ProcessCreationFlags.None);
        }

        public void StartProcess(string applicationName, string commandLine, ProcessCreationFlags processCreationFlags)
        {
            // Runs CreateProcess through the task broker and returns nothing.
            RunTask(() =>
                    {
                        _remoteDevice.CreateProcess(applicationName, commandLine, processCreationFlags);
                        return;
                    });
        }

        /// <summary>
        /// Creates the scheduler and broker only when they are missing, so every instance shares
        /// one broker.
        /// </summary>
        private static TaskBroker AttachDevice()
        {
            lock (Locker)
            {
                if (_taskScheduler == null)
                {
                    _taskScheduler = new DedicatedTaskScheduler();
                }

                if (_taskBroker == null)
                {
                    _taskBroker = new TaskBroker(_taskScheduler);
                }
            }

            return _taskBroker;
        }

        private bool DoesWindowWithClassExist(string className)
        {
            IEnumerable<IntPtr> handles = GetWindowHandles();

            // Fetches each handle's class name through its own RunTask call and compares it
            // without regard to case. Any stops at the first match, so the remaining handles are
            // not queried.
            return handles.Select(handle => RunTask(() => _remoteDevice.GetWindowClassName(handle))).Any(handleClassName => String.Compare(className, handleClassName, StringComparison.OrdinalIgnoreCase) == 0);
        }

        private bool DoesWindowWithTextExist(string textName)
        {
            return false;
        }

        /// <summary>
        /// Gets the first child of the desktop, jumps to the last of its siblings, then follows
        /// Previous until a zero handle. The list therefore holds the siblings from last to first.
        /// </summary>
        private IEnumerable<IntPtr> GetWindowHandles()
        {
            List<IntPtr> handles = new List<IntPtr>();
            IntPtr topHandle = RunTask(() => _remoteDevice.GetWindow(IntPtr.Zero, GetWindowCommand.Child));
            IntPtr firstWindowHandle = RunTask(() => _remoteDevice.GetWindow(topHandle, GetWindowCommand.Last));
            for (IntPtr ptr = firstWindowHandle; ptr != IntPtr.Zero; ptr = RunTask(() => _remoteDevice.GetWindow(ptr, GetWindowCommand.Previous)))
            {
                handles.Add(ptr);
            }

            return handles;
        }

        /// <summary>
        /// Does nothing while a device is already loaded. Otherwise it disposes any stale
        /// RemoteDevice, ignoring its errors, and takes the first connected device. On success it
        /// builds the file system, transport, registry and RAPI invoker, all over that device and
        /// the shared broker. If no device is found, those are cleared and the device is marked
        /// unavailable.
        /// </summary>
        private void LoadDevice()
        {
            lock (Locker)
            {
                if (_deviceAvailable)
                {
                    return;
                }

                if (_remoteDevice != null)
                {
                    try
                    {
                        RunTask(() =>
                                {
                                    _remoteDevice.Dispose();
                                    return;
                                });
                    }
                    catch (MobileDeviceException)
                    {
                    }

                    _remoteDevice = null;
                }

                try
                {
                    // A MobileDeviceException leaves _remoteDevice null, which selects the else
                    // branch below.
                    RunTask(() => _remoteDevice = _remoteDeviceManager.Devices.FirstConnectedDevice);
                }
                catch (MobileDeviceException)
                {
                }

                if (_remoteDevice != null)
                {
                    WindowsMobileFileSystem wmFile = new WindowsMobileFileSystem(_remoteDevice, _taskBroker);
                    WindowsMobileDirectorySystem wmDirectory = new WindowsMobileDirectorySystem(_remoteDevice, _taskBroker);
                    WindowsMobilePathSystem wmPath = new WindowsMobilePathSystem(_remoteDevice, _taskBroker);

                    _fileSystem = new FileSystem(wmFile, wmDirectory, wmPath);
                    _transport = new WindowsMobileDeviceTransport(_remoteDevice, _taskBroker);
                    _registry = new WindowsMobileRegistry(_remoteDevice, _taskBroker);
                    _invoker = new WindowsMobileRapiInvoker(_remoteDevice, _taskBroker);
                    _deviceAvailable = true;
                }
                else
                {
                    _fileSystem = null;
                    _transport = null;
                    _registry = null;
                    _invoker = null;
                    _deviceAvailable = false;
                }
            }
        }

        private void OnRemoteDeviceConnected(object sender, EventArgs e)
        {
            // LoadDevice releases Locker before the event is raised, so handlers run without
            // holding the lock.
            LoadDevice();

            RaiseDeviceAvailabilityChanged(true);
        }

        private void OnRemoteDeviceDisconnected(object sender, EventArgs e)
        {
            // Repeated calls from other instances' handlers return early, because the first call
            // clears _deviceAvailable.
            RemoveDevice();

            RaiseDeviceAvailabilityChanged(false);
        }

        private void RaiseDeviceAvailabilityChanged(bool deviceAvailable)
        {
            if (DeviceAvailabilityChanged != null)
            {
                DeviceAvailabilityChanged(this, new MobileDeviceAvailabilityChangedEventArgs(deviceAvailable));
            }
        }

        /// <summary>
        /// Disposes the device and ignores MobileDeviceException and COMException, since the device
        /// may already be gone. It then clears the services built over it.
        /// </summary>
        private void RemoveDevice()
        {
            lock (Locker)
            {
                if (!_deviceAvailable)
                {
                    return;
                }

                if (_remoteDevice != null)
                {
                    try
                    {
                        RunTask(() =>
                                {
                                    _remoteDevice.Dispose();
                                    return;
                                });
                    }
                    catch (MobileDeviceException)
                    {
                    }
                    catch (COMException)
                    {
                    }

                    _remoteDevice = null;
                }

                _fileSystem = null;
                _transport = null;
                _registry = null;
                _invoker = null;
                _deviceAvailable = false;
            }
        }
    }
}
