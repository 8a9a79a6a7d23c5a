/*
 * Presents the state of the connected mobile device to the main window: a status text, whether a
 * device is present, and an icon with its display width. UpdateDevice runs at construction, on
 * each DeviceAvailabilityChanged event and on a RefreshDevice notification message. When a device
 * is present, it builds the status from a comparison of the deployable and the installed
 * application versions, and then tries to load the device's own icon. Without a device, it resets
 * the status and the icon. Cleanup detaches the device before base cleanup.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.MobileBridge;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.Aspect.Properties;
using SELVEREN.Aspect.Desktop.Messages;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class MainViewModel : ViewModelBase
    {
        /// <summary>
        /// Path on the mobile device's file system, not on the desktop.
        /// </summary>
        private const string DEVICE_ICON_PATH = @"\Windows\sync.ico";
        private const double DEFAULT_IDCON_WIDTH = 256;

        private readonly DeployableApplicationFinder _deployableApplicationFinder;
        private readonly InstalledApplicationFinder _installedApplicationFinder;
        private readonly IMobileDevice _mobileDevice;
        private string _deviceStatus;
        private bool _mobileDevicePresent;
        private ImageSource _mobileDeviceIcon;
        private readonly BitmapImage _defaultConnectedIcon;
        private double _mobileDeviceIconWidth;
        private readonly BitmapImage _defaultDisconnectedIcon;

        public MainViewModel(IMobileDevice mobileDevice,
            DeployableApplicationFinder deployableApplicationFinder,
            InstalledApplicationFinder installedApplicationFinder)
        {
            if (mobileDevice == null)
                throw new ArgumentNullException("mobileDevice");

            if (deployableApplicationFinder == null)
                throw new ArgumentNullException("deployableApplicationFinder");

            if (installedApplicationFinder == null)
                throw new ArgumentNullException("installedApplicationFinder");

            _mobileDevice = mobileDevice;
            _deployableApplicationFinder = deployableApplicationFinder;
            _installedApplicationFinder = installedApplicationFinder;

            // Subscribes before the first UpdateDevice call, which sets the initial state from the
            // current availability.
            _mobileDevice.DeviceAvailabilityChanged += OnMobileDeviceAvailabilityChanged;
            UpdateDevice(_mobileDevice.DeviceAvailable);

            Messenger.Default.Register<NotificationMessage>(this, HandleNotificationMessage);
            // Relative pack URIs into the application's resources; the MobileDeviceIcon getter
            // falls back to these images.
            _defaultConnectedIcon = new BitmapImage(new Uri(@"/Images\MainMenu\Connected.png", UriKind.Relative));
            _defaultDisconnectedIcon = new BitmapImage(new Uri(@"/Images\MainMenu\Disconnected.png", UriKind.Relative));
        }

        public string DeviceStatus
        {
            get { return _deviceStatus; }
            set
            {
                _deviceStatus = value;
                RaisePropertyChanged("DeviceStatus");
            }
        }

        public ImageSource MobileDeviceIcon
        {
            get
            {
                // An icon loaded from the device takes priority; otherwise the built-in connected
                // or disconnected image is chosen from MobileDevicePresent.
                if (MobileDevicePresent)
                {
                    return _mobileDeviceIcon ?? _defaultConnectedIcon;
                }

                return _mobileDeviceIcon ?? _defaultDisconnectedIcon;
            }
            set
            {
                _mobileDeviceIcon = value;
                RaisePropertyChanged("MobileDeviceIcon");
                RaisePropertyChanged("MobileDeviceIconWidth");
            }
        }

        public double MobileDeviceIconWidth
        {
            get
            {
                // The stored width applies only to a device icon; the built-in images are always
                // reported as 256 wide.
                if (_mobileDeviceIcon != null)
                {
                    return _mobileDeviceIconWidth;
                }
                else
                {
                    return DEFAULT_IDCON_WIDTH;
                }
            }
            set
            {
                _mobileDeviceIconWidth = value;
            }
        }

        public bool MobileDevicePresent
        {
            get { return _mobileDevicePresent; }
            set
            {
                _mobileDevicePresent = value;
                RaisePropertyChanged("MobileDevicePresent");
            }
        }

        public string WindowTitle
        {
            get { return Resources.ProductFullName; }
        }

        public override void Cleanup()
        {
            if (_mobileDevice != null)
            {
                _mobileDevice.Detach();
            }

            base.Cleanup();
        }

        /// <summary>
        /// Builds a multi-line status text. The first line names the device; a second line is added
        /// when a newer deployable version exists or when no matching app is installed.
        /// </summary>
        private void CheckInstalledVersion()
        {
            try
            {
                string status = string.Format("Connected to {0}.", _mobileDevice.Name);

                // Check for an upgrade
                _deployableApplicationFinder.FindDeployableApplications();
                // Copies the finder's results into a list so that Find can return the first
                // application named either Aspect or the product name, or null.
                var deployableApp =
                        new List<DeployableApplication>(_deployableApplicationFinder.DeployableApplications).Find(
                            x => x.Name == "Aspect" || x.Name == Resources.ProductName);

                if (deployableApp != null)
                {
                    _installedApplicationFinder.FindInstalledApplications();
                    var installState =
                        new HandheldInstallState(_installedApplicationFinder.InstalledApplications);

                    // Example: with a deployable app named Aspect and an installed Aspect reported
                    // as older, the status becomes "Connected to X." followed by the update
                    // notice.
                    if (installState.IsAppInstalled(deployableApp.Name))
                    {
                        if (installState.IsInstalledAppOlder(deployableApp.Name, deployableApp.Version))
                            status += "\r\nA mobile software update is available!";
                    }
                    else
                    {
                        status += "\r\nAspect Mobile is not installed on the device.";
                    }
                }
                else
                {
                    status += "\r\nAspect Mobile is not installed on the device.";
                }

                DeviceStatus = status;
            }
            catch (MobileDeviceException ex)
            {
                // Device communication errors leave an empty status instead of a partial one;
                // other exception types are not caught here.
                SELVEREN.Common.Logging.ErrorLogger.Error(ex.Message, ex);
                DeviceStatus = string.Empty;
            }
        }

        private void HandleNotificationMessage(NotificationMessage message)
        {
            if (message.Notification == Notifications.RefreshDevice)
            {
                UpdateDevice(_mobileDevice.DeviceAvailable);
            }
        }

        private void OnMobileDeviceAvailabilityChanged(object sender, MobileDeviceAvailabilityChangedEventArgs e)
        {
            UpdateDevice(e.MobileDeviceAvailable);
        }

        /// <summary>
        /// MobileDevicePresent is set first so that the MobileDeviceIcon getter picks the right
        /// fallback image when the icon is cleared or replaced.
        /// </summary>
        private void UpdateDevice(bool deviceAvailable)
        {
            MobileDevicePresent = deviceAvailable;
            if (deviceAvailable)
            {
                CheckInstalledVersion();
                FindDeviceIcon();
            }
            else
            {
                DeviceStatus = "No Device Connected";
                MobileDeviceIcon = null;
            }
        }

        /// <summary>
        /// Any failure while copying or decoding the icon is logged and leaves the default image
        /// showing.
        /// </summary>
        private void FindDeviceIcon()
        {
            try
            {
                if (_mobileDevice.FileSystem.File.Exists(DEVICE_ICON_PATH))
                {
                    // Load the icon from the device and convert it to an ImageSource
                    string uniquePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                    // The icon is copied to a randomly named file in the desktop temp folder
                    // because BitmapDecoder reads from a local URI.
                    _mobileDevice.Transport.CopyFileFromMobileDevice(DEVICE_ICON_PATH, uniquePath);
                    var decoder = BitmapDecoder.Create(new Uri(uniquePath), BitmapCreateOptions.DelayCreation, BitmapCacheOption.Default);
                    // Picks the widest frame of the icon; a frame whose Width throws
                    // FileFormatException is ranked as width 0 instead of aborting the sort.
                    BitmapFrame frame =
                        decoder.Frames.OrderByDescending(f =>
                        {
                            try
                            {
                                return f.Width;
                            }
                            catch (FileFormatException)
                            {
                                return 0;
                            }
                        }).FirstOrDefault();

                    // FirstOrDefault only returns null when the decoder has no frames; this branch
                    // then takes First of the ascending order.
                    if (frame == null)
                    {
                        frame = decoder.Frames.OrderBy(f =>
                        {
                            try
                            {
                                return f.Width;
                            }
                            catch (FileFormatException)
                            {
                                return 0;
                            }
                        }).First();
                    }

                    // Only icons wider than 128 are used. Example: frames of 48 and 256 select the
                    // 256 frame; an icon whose widest frame is 128 falls back to the default
                    // image.
                    if (frame != null && frame.Width > 128)
                    {
                        // The width is stored before the icon is assigned, so the
                        // MobileDeviceIconWidth notification raised by the icon setter reports the
                        // new width.
                        MobileDeviceIconWidth = frame.Width;
                        frame.Freeze();
                        // The frame is frozen so it can be handed to the application dispatcher,
                        // which assigns the icon asynchronously on its own thread.
                        Application.Current.Dispatcher.BeginInvoke(
                            new Func<ImageSource>(
                                () => MobileDeviceIcon = frame));
                    }
                    else
                    {
                        MobileDeviceIcon = null;
                    }
                }
            }
            catch (Exception ex)
            {
                SELVEREN.Common.Logging.ErrorLogger.Error(ex.Message, ex);
                MobileDeviceIcon = null;
            }
        }
    }
}
