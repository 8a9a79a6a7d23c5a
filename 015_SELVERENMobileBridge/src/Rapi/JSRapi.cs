/*
 * Installs a native library on a connected Windows Mobile device from a cab, then calls its
 * exported functions through the device's RAPI invoker to read a device id and install application
 * cabs. The constructor reads an XML deployable description and finds the cab beside it.
 * IsAvailable looks up the library's path and version in the device registry and caches the path
 * in DeviceDLLPath. GetDeviceId and InstallCabs pass that path to every invoke call, so
 * IsAvailable or Install must have succeeded first. Install is serialized by a lock, and
 * InstallCabs reports each copy and install step through four events.
 */
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Storage;
using SELVEREN.MobileBridge.MobileDevice;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using System.Xml;

namespace SELVEREN.MobileBridge.Rapi
{
    /// <summary>
    /// Encapsulates RAPI function calls to the device that require the JSRapi.dll.
    /// </summary>
    public sealed class JSRapi : IDisposable
    {
        /// <summary>
        /// The name of the reigstration key exposed by JSRapi.dll.
        /// </summary>
        private const string RemoteApiKeyName = @"\Software\SytaDor\RemoteAPI";

        /// <summary>
        /// The name of the registry value that specifies the path to the install directory.
        /// </summary>
        private const string InstallDirValueName = @"InstallDir";

        /// <summary>
        /// The name of the registry value that specifies the version of the remote api dll.
        /// </summary>
        private const string VersionValueName = @"Version";

        /// <summary>
        /// Signed cabs always get this switch, and unsigned cabs get it unless the device shows the
        /// unsigned prompt; the trailing space keeps it apart from the quoted cab path that
        /// follows.
        /// </summary>
        private const string WceLoadSilentOptions = @"/silent ";
        private const string WceLoadPath = @"\Windows\wceload.exe";
        
        /// <summary>
        /// The directory in temporary directory to copy assemblies to before passing to the DLL.
        /// </summary>
        private const string CabCopyPath = @"JSCabs";
        /// <summary>
        /// The name of the JSRapi DLL.
        /// </summary>
        private const string JsRapiDllName = "JSRapi.dll";

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        private struct CreateProcessData
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public readonly string ApplicationName;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public readonly string CommandLine;
        }

        /// <summary>
        /// ConvertToByteArray marshals this into the InstallCab argument as one fixed 260-character
        /// buffer, so every call sends a block of the same size and a longer option string is cut
        /// to fit.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        private struct InstallCabData
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string CabOptionsAndName;
        }

        /// <summary>
        /// Decoded from the 8-byte InstallCab reply: bytes 0 to 3 give ReturnValue and bytes 4 to 7
        /// give WindowsErrorCode; only a ReturnValue of zero is later counted as success.
        /// </summary>
        private struct InstallResult
        {
            public int ReturnValue;
            public int WindowsErrorCode;
        }

        /// <summary>
        /// Local path to the cab named in the deployable description, resolved once in the
        /// constructor and copied to the device by Install.
        /// </summary>
        private readonly string CabPath;
        private readonly FileSystem FileSystem;
        /// <summary>
        /// Its Version is what IsAvailable compares against the device registry, and its
        /// Cab.CabFileName names the cab both locally and in the device temp folder.
        /// </summary>
        private readonly DeployableApplication JsRapiDeployableInfo;
        private readonly ILogger Logger;
        private readonly IWindowsMobileDevice WindowsMobileDevice;

        /// <summary>
        /// Held for the whole of Install, so two callers cannot stage and launch the cab at the
        /// same time.
        /// </summary>
        private readonly object _locker = new object();

        /// <summary>
        /// Overwritten by every IsAvailable call and left empty when the library is not found;
        /// GetDeviceId and InstallCabs pass it to RapiInvoker without checking it.
        /// </summary>
        private string DeviceDLLPath;

        /// <summary>
        /// Set at the start of Install's copy-and-launch attempt; the finally block clears it on
        /// every exit from the try, including uncaught exceptions.
        /// </summary>
        private bool installing;

        /// <summary>
        /// Initializes a new instance of the <see cref="JSRapi"/> class.
        /// </summary>
        /// <param name="windowsMobileDevice">An instance of <see cref="IWindowsMobileDevice"/> that represents the Windows Mobile device the component will interact with.</param>
        /// <param name="fileSystem"></param>
        /// <param name="jsRapiDeployablePath"></param>
        /// <param name="logger"></param>
        public JSRapi(IWindowsMobileDevice windowsMobileDevice, FileSystem fileSystem, string jsRapiDeployablePath, ILogger logger)
        {
            if (windowsMobileDevice == null)
                throw new ArgumentNullException("windowsMobileDevice");
            if (fileSystem == null)
                throw new ArgumentNullException("fileSystem");
            if (logger == null)
                throw new ArgumentNullException("logger");
            if (string.IsNullOrEmpty(jsRapiDeployablePath))
                throw new ArgumentNullException("jsRapiDeployablePath");
            // This path points to the XML description rather than the cab; the cab is located
            // relative to it further down.
            if (!fileSystem.File.Exists(jsRapiDeployablePath))
                throw new ArgumentException("The version file for the JSRapi cab does not exist at the specified path.", "jsRapiDeployablePath");

            // Any failure while reading or deserializing the description, malformed XML included,
            // surfaces as InvalidOperationException, with the cause kept as the inner exception.
            try
            {
                var fileContent = fileSystem.File.ReadAllText(jsRapiDeployablePath);
                var reader = new StringReader(fileContent);
                var xmlReader = XmlReader.Create(reader);
                var ser = new XmlSerializer<DeployableApplication>();
                JsRapiDeployableInfo = ser.Deserialize(xmlReader);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("An error occurred while deserializing the version file for the JSRapi cab.", ex);
            }
            if (!fileSystem.File.Exists(jsRapiDeployablePath))
                throw new ArgumentException("The JSRapi cab was not found at the specified path.", "jsRapiDeployablePath");
            var cabDirectory = fileSystem.Path.GetDirectoryName(jsRapiDeployablePath);
            var cabPath = fileSystem.Path.Combine(cabDirectory, JsRapiDeployableInfo.Cab.CabFileName);
            if (!fileSystem.File.Exists(cabPath))
                throw new FileNotFoundException("The JSRapi cab file was not where it was expected.", cabPath);
            
            WindowsMobileDevice = windowsMobileDevice;
            FileSystem = fileSystem;
            Logger = logger;
            CabPath = cabPath;
        }

        /// <summary>
        /// Raised by InstallCabs for each cab. Each raise takes the next ProgressStep number, so
        /// subscribers see steps numbered consecutively across all four events.
        /// </summary>
        public event EventHandler<CopyCompleteEventArgs> CopyFileCompleted;

        public event EventHandler<CopyStartedEventArgs> CopyFileStarted;

        public event EventHandler<InstallationCompleteEventArgs> InstallCabCompleted;

        public event EventHandler<InstallationStartedEventArgs> InstallCabStarted;

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Used to obtain a serial number from the RAPI function call GetUniqueId.
        /// </summary>
        /// <param name="salt"></param>
        /// <returns></returns>
        public string GetDeviceId(string salt)
        {
            // A parameterless UnicodeEncoding produces UTF-16 little-endian, two bytes per
            // character, so the byte length is twice the character count.
            Func<string, byte[]> toByteArray = value =>
                                               {
                                                   var encoding = new UnicodeEncoding();
                                                   var bytes = encoding.GetBytes(value);
                                                   return bytes;
                                               };
            // The reply bytes come back unchanged and are formatted as hex below.
            Func<byte[], byte[]> fromByteArray = value => value;

            const int minKeyLength = 4;
            // Eight bytes means at least four characters. For example, the salt abcd gives 8 bytes
            // and passes, while abc gives 6 and is rejected.
            if (toByteArray(salt).Length < minKeyLength * 2)
            {
                var message = string.Format("Unable to use application salt. The application salt string must be at least {0} characters in length", minKeyLength);
                throw new ArgumentException(message, salt);
            }

            var sb = new StringBuilder();
            try
            {
                // Calls the library's GetUniqueId export with the salt bytes; DeviceDLLPath must
                // already have been filled by IsAvailable.
                var regCode = WindowsMobileDevice.RapiInvoker.Invoke(DeviceDLLPath, "GetUniqueId", salt, toByteArray, fromByteArray);
                sb.Append(BitConverter.ToString(regCode));
            }
            catch (System.Devices.RapiException ex)
            {
                // Both kinds of device failure are rewrapped, so callers only need to handle
                // JSRapiException.
                throw new JSRapiException(ex.Message, ex);
            }
            catch(MobileDeviceException ex)
            {
                throw new JSRapiException(ex.Message, ex);
            }
            // BitConverter.ToString writes two hex digits per byte with dashes between them, as in
            // 0A-1B-2C; removing the dashes leaves 0A1B2C.
            sb = sb.Replace("-", string.Empty);
            if(sb.Length < 12)
            {
                throw new JSRapiException(string.Format("Unable to obtain registration code with length of {0} characters", 12));
            }
            // The id is built from hex characters 13 to 24, which are bytes 7 to 12 of the reply.
            // For example, the buffer AAAABBBBCCCCDDDDEEEEFFFF yields the tag DDDDEEEEFFFF.
            var buffer = sb.ToString().Substring(0, 24);
            var tag = buffer.Substring(buffer.Length - 12, 12);
            // Inserting at 4 and then at 9 (the first dash shifts later positions by one) turns
            // DDDDEEEEFFFF into DDDD-EEEE-FFFF, a 14-character result.
            tag = tag.Insert(4, "-");
            tag = tag.Insert(9, "-");
            return tag;
        }

        /// <summary>
        /// Used to install the JSRapi cab on the mobile device.
        /// </summary>
        /// <returns></returns>
        public bool Install()
        {
            // The whole check, copy, launch and wait runs under _locker. A second caller therefore
            // waits and, if the first succeeded, gets true from IsAvailable at once.
            lock (_locker)
            {
                // An absent device yields false rather than an exception, and a library already
                // installed at the expected version skips the copy entirely.
                if (!WindowsMobileDevice.DeviceAvailable)
                    return false;
                if (IsAvailable())
                    return true;
                try
                {
                    installing = true;
                    // The cab is staged in a JSCabs folder under the device temp path. The folder
                    // is created if missing, and an earlier copy of the cab is overwritten.
                    var tempDirPath = WindowsMobileDevice.FileSystem.Path.Combine(WindowsMobileDevice.GetTempPath(), CabCopyPath);
                    if (!WindowsMobileDevice.FileSystem.Directory.Exists(tempDirPath))
                    {
                        WindowsMobileDevice.FileSystem.Directory.CreateDirectory(tempDirPath);
                    }
                    var cabTempPath = WindowsMobileDevice.FileSystem.Path.Combine(tempDirPath, JsRapiDeployableInfo.Cab.CabFileName);
                    WindowsMobileDevice.Transport.CopyFileToMobileDevice(CabPath, cabTempPath, true);
                    // wceload runs the cab on the device with the silent switch; the loop below
                    // polls for the outcome rather than waiting on the process.
                    WindowsMobileDevice.StartProcess(WceLoadPath, string.Format(@"{0} ""{1}""", WceLoadSilentOptions, cabTempPath));

                    // Both values are milliseconds: sleeping 200 per pass with a limit of 30000
                    // allows at most 150 polls, about 30 seconds.
                    int timeout = 0, sleepTime = 200;
                    bool windowSeen = false;
                    while (timeout < 30000 && !IsAvailable())
                    {
                        // The loop ends early once a window of class MSWCELOAD has appeared and
                        // then closed. If that window never appears, only the library becoming
                        // available or the timeout ends the wait.
                        var windowShowing = WindowsMobileDevice.IsWindowShowing("MSWCELOAD", WindowQueryType.Class);
                        if (windowSeen && !windowShowing)
                            break;
                        windowSeen |= windowShowing;
                        timeout += sleepTime;
                        System.Threading.Thread.Sleep(sleepTime);
                    }
                    // This final check both decides the result and refreshes DeviceDLLPath for
                    // later invoke calls.
                    return IsAvailable();
                }
                catch (MobileDeviceException ex)
                {
                    // Device, I/O and RAPI failures are logged and reported as false; any other
                    // exception type propagates after the finally block runs.
                    Logger.Error(ex.Message, ex);
                    return false;
                }
                catch (MobileDeviceIOException ex)
                {
                    Logger.Error(ex.Message, ex);
                    return false;
                }
                catch (System.Devices.RapiException ex)
                {
                    Logger.Error(ex.Message, ex);
                    return false;
                }
                catch (RapiInvokeException ex)
                {
                    Logger.Error(ex.Message, ex);
                    return false;
                }
                finally
                {
                    installing = false;
                }
            }
        }

        /// <summary>
        /// Installs the cab of the specified application together with its prerequisite cabs.
        /// </summary>
        /// <param name="application"></param>
        public void InstallApplication(DeployableApplication application)
        {
            if (application == null)
                throw new ArgumentNullException("application");
            if (application.Cab == null)
                throw new ArgumentException("The applications cab property is null.");
            // Prerequisites are listed first, so they are copied and installed before the
            // application cab; an exception from any cab stops the cabs after it.
            var cabs = new List<SmartDeviceCab>();
            cabs.AddRange(application.Prerequisites);
            cabs.Add(application.Cab);
            InstallCabs(cabs);
        }

        /// <summary>
        /// Returns true if the jsrapi.dll is available.
        /// </summary>
        /// <returns></returns>
        public bool IsAvailable()
        {
            // This has a side effect: DeviceDLLPath is replaced on every call, including with an
            // empty string when the library is not found.
            DeviceDLLPath = GetDllPath();
            // The library counts as available only when its file was found and the registry
            // version exactly equals the deployable Version. A failed version read returns 0.0,
            // which fails the check unless the deployable version is itself 0.0.
            return !string.IsNullOrWhiteSpace(DeviceDLLPath) && GetDllVersion() == new Version(JsRapiDeployableInfo.Version);
        }

        /// <summary>
        /// Gets a value indicating whether the JSRapi component is in the process of
        /// installing the JSRapi cab on the mobile device.
        /// </summary>
        /// <value><c>true</c> if installing; otherwise, <c>false</c>.</value>
        public bool Installing
        {
            get { return installing; }
        }

        /// <summary>
        /// Copies a marshallable struct into unmanaged memory and back out as bytes, so the result
        /// has the native layout set by its StructLayout and MarshalAs attributes.
        /// </summary>
        private static byte[] ConvertToByteArray(object obj)
        {
            var size = Marshal.SizeOf(obj);
            var ptr = Marshal.AllocHGlobal(size);
            // fDeleteOld is false because the block was just allocated and holds no earlier
            // structure whose fields would need freeing.
            Marshal.StructureToPtr(obj, ptr, false);
            var array = new byte[size];
            Marshal.Copy(ptr, array, 0, size);
            Marshal.FreeHGlobal(ptr);
            return array;
        }

        private void Dispose(bool disposing)
        {
        }

        /// <summary>
        /// Returns a full device path only when every step holds: the RemoteAPI key exists,
        /// InstallDir is not blank, and the combined file exists with the System attribute. Any
        /// failed step yields an empty string.
        /// </summary>
        private string GetDllPath()
        {
            try
            {
                using (var key = WindowsMobileDevice.Registry.LocalMachine.OpenSubKey(RemoteApiKeyName))
                {
                    if (key == null) return string.Empty;
                    var dllLocation = (string)key.GetValue(InstallDirValueName, string.Empty);
                    if (string.IsNullOrWhiteSpace(dllLocation)) return string.Empty;
                    // NUL characters and spaces at either end of the registry value are removed
                    // before the path is combined.
                    dllLocation = dllLocation.Trim(new[] { '\0', ' ' });
                    var fullDllPath = WindowsMobileDevice.FileSystem.Path.Combine(dllLocation, JsRapiDllName);
                    if (!WindowsMobileDevice.FileSystem.File.Exists(fullDllPath)) return string.Empty;
                    var attributes = WindowsMobileDevice.FileSystem.File.GetAttributes(fullDllPath);
                    // A file that is present but lacks the System attribute is treated as not
                    // installed.
                    if (!attributes.HasFlag(FileAttributes.System)) return string.Empty;
                    return fullDllPath;
                }
            }
            catch (MobileDeviceRegistryException ex)
            {
                // A registry failure is logged only as a warning here, and other device failures
                // as errors; every case reports the library as absent.
                Logger.Warn(ex.Message, ex);
                return string.Empty;
            }
            catch (MobileDeviceException ex)
            {
                Logger.Error(ex.Message, ex);
                return string.Empty;
            }
            catch(MobileDeviceIOException ex)
            {
                Logger.Error(ex.Message, ex);
                return string.Empty;
            }
            catch (System.Devices.RapiException ex)
            {
                Logger.Error(ex.Message, ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// A missing key, a blank value, an unparseable string or a device failure all give new
        /// Version(), which is 0.0.
        /// </summary>
        private Version GetDllVersion()
        {
            try
            {
                using (var key = WindowsMobileDevice.Registry.LocalMachine.OpenSubKey(RemoteApiKeyName))
                {
                    if (key == null) return new Version();
                    var value = (string)key.GetValue(VersionValueName, string.Empty);
                    if (string.IsNullOrWhiteSpace(value)) return new Version();
                    Version versionNumber;
                    // TryParse needs two to four numeric components, so a lone number such as 3
                    // also falls back to 0.0.
                    var result = Version.TryParse(value, out versionNumber);
                    return result ? versionNumber : new Version();
                }
            }
            catch (MobileDeviceRegistryException ex)
            {
                Logger.Error(ex.Message, ex);
                return new Version();
            }
            catch (MobileDeviceException ex)
            {
                Logger.Error(ex.Message, ex);
                return new Version();
            }
            catch (System.Devices.RapiException ex)
            {
                Logger.Error(ex.Message, ex);
                return new Version();
            }
        }

        private void InstallCabs(IEnumerable<SmartDeviceCab> cabs)
        {
            // Each cab's option string is marshalled into the fixed-size InstallCabData block
            // before it is sent.
            Func<InstallCabData, byte[]> toByteArray = value => ConvertToByteArray(value);
            Func<byte[], InstallResult> fromByteArray = value =>
                                                        {
                                                            // Any reply that is not exactly 8 bytes yields a
                                                            // nonzero ReturnValue, which is recorded below as an error.
                                                            if (value == null || value.Length != 8)
                                                            {
                                                                return new InstallResult() { ReturnValue = -1 };
                                                            }
                                                            // ReturnValue is read as unsigned and cast back to
                                                            // int, which keeps the same bit pattern.
                                                            var retVal = (int)BitConverter.ToUInt32(value, 0);
                                                            var windowsErrorCode = BitConverter.ToInt32(value, 4);
                                                            return new InstallResult() { WindowsErrorCode = windowsErrorCode, ReturnValue = retVal };
                                                        };

            // Read once for the whole batch; its ShowUnsignedPrompt value decides how every
            // unsigned cab is launched.
            var config = WindowsMobileDevice.SecurityConfiguration;
            // Counts steps across all cabs but advances only when an event has a subscriber. With
            // all four events subscribed, the first cab uses steps 1 to 4 and the second uses 5 to
            // 8.
            short progress = 1;

            var tempDirPath = WindowsMobileDevice.FileSystem.Path.Combine(WindowsMobileDevice.GetTempPath(), CabCopyPath);
            if (!WindowsMobileDevice.FileSystem.Directory.Exists(tempDirPath))
            {
                WindowsMobileDevice.FileSystem.Directory.CreateDirectory(tempDirPath);
            }
            foreach (var cab in cabs)
            {
                // Staged under its own file name in the shared JSCabs folder, replacing any
                // earlier copy.
                var cabTempPath = Path.Combine(tempDirPath, cab.CabFileName);
                try
                {
                    if (CopyFileStarted != null)
                    {
                        cab.CabInstallState = SmartCabInstallState.Installing;
                        CopyFileStarted(this,
                                        new CopyStartedEventArgs()
                                        {
                                            DisplayName = cab.DisplayName,
                                            ProgressStep = progress++
                                        });
                    }
                    WindowsMobileDevice.Transport.CopyFileToMobileDevice(cab.FullCabPath, cabTempPath, true);
                }
                catch (Exception ex)
                {
                    // A failed copy marks the cab as Error and stops the whole batch; cabs later
                    // in the list keep their previous state.
                    cab.CabInstallState = SmartCabInstallState.Error;
                    throw new JSRapiException(ex.Message, ex);
                }
                if (CopyFileCompleted != null)
                {
                    CopyFileCompleted(this,
                                      new CopyCompleteEventArgs()
                                      {
                                          DisplayName = cab.DisplayName,
                                          ProgressStep = progress++
                                      });
                }
                InstallCabData cabData = new InstallCabData();
                // Signed cabs are always installed silently. An unsigned cab is passed without the
                // silent switch only when the device shows the unsigned prompt, and PromptUser
                // below tells subscribers about that case.
                if (cab.IsSigned)
                {
                    cabData.CabOptionsAndName = string.Format(@"{0}""{1}""", WceLoadSilentOptions, cabTempPath);
                }
                else
                {
                    cabData.CabOptionsAndName = config.ShowUnsignedPrompt ?
                        string.Format(@"""{0}""", cabTempPath) :
                        string.Format(@"{0}""{1}""", WceLoadSilentOptions, cabTempPath);
                }
                if (InstallCabStarted != null)
                {
                    InstallCabStarted(this,
                                      new InstallationStartedEventArgs()
                                      {
                                          DisplayName = cab.DisplayName,
                                          ProgressStep = progress++,
                                          PromptUser = !cab.IsSigned && config.ShowUnsignedPrompt
                                      });
                }
                try
                {
                    // Runs the InstallCab export with the marshalled options. A nonzero
                    // ReturnValue marks only this cab as Error and the loop goes on, whereas an
                    // exception stops the batch.
                    var result = WindowsMobileDevice.RapiInvoker.Invoke(DeviceDLLPath, "InstallCab", cabData, toByteArray, fromByteArray);
                    cab.CabInstallState = result.ReturnValue != 0 ? SmartCabInstallState.Error : SmartCabInstallState.Successful;
                    if (InstallCabCompleted != null)
                    {
                        InstallCabCompleted(this,
                                            new InstallationCompleteEventArgs()
                                            {
                                                DisplayName = cab.DisplayName,
                                                ProgressStep = progress++
                                            });
                    }
                }
                catch (Exception ex)
                {
                    // Any invoke or handler exception marks this cab as Error before it is
                    // rewrapped as JSRapiException.
                    cab.CabInstallState = SmartCabInstallState.Error;
                    throw new JSRapiException(ex.Message, ex);
                }
            }
        }
    }
}
