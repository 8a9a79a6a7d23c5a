/*
 * Runs a wizard that installs an application's CAB files onto a connected Windows Mobile device
 * after checking the device, a remote API helper, the EULA and the mobile license. An install
 * message starts it: the handler stores the payload, moves a legacy activation file, loads the
 * mobile license, then checks the EULA, device presence and security policy before choosing the
 * first page. GoNext then moves through the EULA, serial and activation pages, and OnPageChanged
 * starts the background work for the helper and CAB installs. _installInProgress is shared by
 * Finish and the device-removal handler under _locker, so whichever runs first sends the
 * navigation request away.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Properties;
using SELVEREN.Common;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Web;
using SELVEREN.MobileBridge;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.MobileBridge.Rapi;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// The serial number, license and contact properties it sets, along with Page, SetPage and
    /// FinishText, are not declared here; the class uses them through ActivationViewModel.
    /// </summary>
    public class MobileInstallViewModel : ActivationViewModel
    {
        private enum DemoLicenseStatus
        {
            NotUsingDemoLicense = 1,
            UsingDemoLicense = 2,
            DemoLicenseExpired = 3,
        }

        /// <summary>
        /// Pages are compared and set by these numbers, not by declaration order. The fallback in
        /// GoNext advances with Page + 1, so SpecialInstruction (6) leads to Install (7) and the
        /// starting page 0 leads to Serial (1).
        /// </summary>
        private enum InstallPage
        {
            JSRapi = 4,
            Eula = 5,
            Serial = 1,
            Activation = 2,
            SpecialInstruction = 6,
            Install = 7,
            Finish = 3
        }

        /// <summary>
        /// Bound list of CABs for the install page. StartInstall fills it with the prerequisites
        /// followed by the main CAB, and clears it again if the install faults.
        /// </summary>
        private readonly ObservableCollection<SmartDeviceCab> _cabsToInstall;

        /// <summary>
        /// Device remote API helper. It is installed on demand from the JSRapi page, used by
        /// InstallCabs, and disposed in Cleanup.
        /// </summary>
        private readonly JSRapi _jsRapi;

        /// <summary>
        /// Provider for the license stored on the device. It is kept separate from the base
        /// LicenseProvider, which GoNext reads for the desktop product level.
        /// </summary>
        private readonly LicenseProvider<AspectLicense> _mobileLicenseProvider;

        private readonly IWindowsMobileDevice _windowsMobileDevice;
        /// <summary>
        /// True only while InstallCabs is running. While it is set, Finish stays disabled on the
        /// Install page and a shutdown confirmation is requested.
        /// </summary>
        private bool _cabInstallInProgress;

        /// <summary>
        /// Payload of the most recent install message. With Action ChangeSerial, a successful
        /// license check calls Finish instead of continuing to the install.
        /// </summary>
        private MobileInstallPayload _currentPayload;

        /// <summary>
        /// Set by StartApplicationInstallFromPayload and read by StartInstall. It must be set
        /// before the Install page is entered.
        /// </summary>
        private DeployableApplication _deployableApplication;

        private bool _eulaAccepted;

        private string _eulaText;

        /// <summary>
        /// Guarded by _locker. It is set when a payload with an application is accepted, and
        /// cleared by Finish or by device removal so that only one of them navigates away.
        /// </summary>
        private bool _installInProgress;

        private string _installStatus;

        private readonly object _locker = new object();

        /// <summary>
        /// The install message is received only when it is sent with the
        /// PayloadTokens.MobileInstall token. The ConfirmShutdown request is received without a
        /// token.
        /// </summary>
        public MobileInstallViewModel(IWindowsMobileDevice windowsMobileDevice, JSRapi jsRapi, [Named("WindowsMobile")]LicenseProvider<AspectLicense> mobileLicenseProvider, [Named("Volume")]LicenseProvider<AspectLicense> desktopLicenseProvider) : base(desktopLicenseProvider)
        {
            if (windowsMobileDevice == null) { throw new ArgumentNullException("windowsMobileDevice"); }
            if (jsRapi == null) { throw new ArgumentNullException("jsRapi"); }
            if (mobileLicenseProvider == null) { throw new ArgumentNullException("mobileLicenseProvider"); }

            _windowsMobileDevice = windowsMobileDevice;
            _jsRapi = jsRapi;
            _mobileLicenseProvider = mobileLicenseProvider;

            _windowsMobileDevice.DeviceAvailabilityChanged += OnDeviceAvailabilityChanged;

            _cabsToInstall = new ObservableCollection<SmartDeviceCab>();

            Messenger.Default.Register<GenericMessage<MobileInstallPayload>>(this, PayloadTokens.MobileInstall, HandleInstallApplicationMessage);
            Messenger.Default.Register<NotificationMessageAction<bool>>(this, HandleNotificationMessageAction);

            // Page 0 matches no InstallPage value. The real first page is chosen when the install
            // message arrives.
            SetPage(0);
        }

        public ObservableCollection<SmartDeviceCab> CabsToInstall
        {
            get { return _cabsToInstall; }
        }

        /// <summary>
        /// Gates Next on the EULA page. It is reset to false each time that page is shown and after
        /// the CABs install.
        /// </summary>
        public bool EulaAccepted
        {
            get { return _eulaAccepted; }
            set
            {
                _eulaAccepted = value;
                RaisePropertyChanged("EulaAccepted");
            }
        }

        public string EulaText
        {
            get { return _eulaText; }
            set
            {
                _eulaText = value;
                RaisePropertyChanged("EulaText");
            }
        }

        public string InstallStatus
        {
            get { return _installStatus; }
            private set
            {
                _installStatus = value;
                RaisePropertyChanged("InstallStatus");
            }
        }

        /// <summary>
        /// The host cannot leave this wizard by ordinary navigation. Leaving goes through Finish or
        /// Cancel, which send the navigation request themselves.
        /// </summary>
        public override bool CanNavigateAway()
        {
            return false;
        }

        /// <summary>
        /// Unhooks the device event, detaches the device and disposes the helper. After this call
        /// the view model cannot install again.
        /// </summary>
        public override void Cleanup()
        {
            if (_windowsMobileDevice != null)
            {
                _windowsMobileDevice.DeviceAvailabilityChanged -= OnDeviceAvailabilityChanged;
                _windowsMobileDevice.Detach();
            }

            if (_jsRapi != null) { _jsRapi.Dispose(); }
            base.Cleanup();
        }

        protected override bool CanFinish()
        {
            // If we're on the custom page (Cab installation) we want to disable the finish regardless
            return Page == (int)InstallPage.Install ? !_cabInstallInProgress : Page == (int)InstallPage.Finish;
        }

        protected override bool CanGoBack()
        {
            // We don't want the user to be able to go back.
            return false;
        }

        /// <summary>
        /// On pages with no rule below, such as JSRapi and SpecialInstruction, Next is allowed.
        /// Install and Finish offer Finish instead.
        /// </summary>
        protected override bool CanGoNext()
        {
            if (Page == (int)InstallPage.Serial)
            {
                return string.IsNullOrEmpty(this["SerialNumber"]);
            }
            if (Page == (int)InstallPage.Activation)
            {
                return CanActivate();
            }

            // EULA
            if (Page == (int)InstallPage.Eula)
            {
                return EulaAccepted;
            }

            // Install or finish
            return (Page != (int)InstallPage.Finish && Page != (int)InstallPage.Install);
        }

        /// <summary>
        /// Reached from the Finish button, from Cancel, and from a successful serial change.
        /// Clearing the flag under the lock keeps a later device removal from sending a second
        /// navigation request.
        /// </summary>
        protected override void Finish()
        {
            lock (_locker)
            {
                _installInProgress = false;

                Messenger.Default.Send<NotificationMessage, MainViewModel>(new NotificationMessage(Notifications.RefreshDevice));
                Messenger.Default.Send(NavigationRequest.MobileApps, "NavigateRequest");
            }
        }

        protected override void GoBack()
        {
            // We don't want the user to be able to go back.
        }

        /// <summary>
        /// Acts as a state machine keyed on the current page. Each branch either moves to the next
        /// page or ends on the Finish page with a message in FinishText. Pages not named below
        /// advance by one numeric step.
        /// </summary>
        protected override void GoNext()
        {
            if (Page == (int)InstallPage.Eula)
            {
                // A Free product level in the desktop license skips serial and activation
                // entirely: a free license is written to the device and the wizard goes straight
                // to Install.
                var license = LicenseProvider.GetStoredLicense();
                if (license.ProductLevel == AspectProductLevel.Free)
                {
                    if (License == null) { License = new AspectLicense(); }
                    // An unlock code means an existing license is on the device. The user must
                    // confirm replacing it; choosing No ends the wizard, and choosing Yes starts a
                    // fresh license with empty fields.
                    if (!string.IsNullOrWhiteSpace(License.UnlockCode))
                    {
                        var res = MessageBox.Show(string.Format("You are about to install the free version of {0} to this mobile device which will replace any existing data.  Are you sure you want to continue?", Resources.ProductName), Resources.ProductName, MessageBoxButton.YesNo,
                            MessageBoxImage.Question);
                        if(res == MessageBoxResult.No)
                        {
                            FinishText = "Installation aborted";
                            SetPage((int)InstallPage.Finish);
                            return;
                        }
                        License = new AspectLicense();
                    }
                    // The free version gets a fixed, far-future expiration. It is saved to the
                    // device through the mobile provider before the install starts.
                    License.Expiration = new DateTime(2050, 1, 1);
                    License.SetPartNumberToFreeVersion();
                    _mobileLicenseProvider.SaveLicense(License);
                    SetPage((int)InstallPage.Install);
                    return;
                }
                // Only these two exceptions from reading the provision are caught here and logged.
                // Any other exception propagates out of GoNext.
                LicenseProvision<AspectLicense> result;
                try
                {
                    result = _mobileLicenseProvider.GetStoredLicenseProvision(true);
                }
                catch (WebServerUnavailableException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    FinishText =
                        "The Velviza Systems activation service is unavailable. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                    return;
                }
                catch (RapiInvokeException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    FinishText = "An error occurred while communicating with the mobile device.";
                    SetPage((int)InstallPage.Finish);
                    return;
                }
                try
                {
                    // Device and helper exceptions raised while this switch runs end on the Finish
                    // page with a communication error.
                    switch (result.LicenseState)
                    {
                        case LicenseState.Ok:
                            SetPage((int)InstallPage.Install);
                            break;
                        case LicenseState.Expired:
                            FinishText =
                                "The mobile license is expired. Contact Velviza Systems to renew your license and allow updating your device.";
                            SetPage((int)InstallPage.Finish);
                            break;
                        default:
                            // Any state other than Ok or Expired sends the user to the Serial
                            // page, prefilled with the stored serial when one exists.
                            SerialNumber = result.License != null ? result.License.SerialNumber : string.Empty;
                            SetPage((int)InstallPage.Serial);
                            break;
                    }
                }
                catch (MobileDeviceException)
                {
                    FinishText =
                        "An error occurred while communicating with the mobile device. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
                catch (JSRapiException)
                {
                    FinishText =
                        "An error occurred while communicating with the mobile device. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
                catch (MobileDeviceRegistryException)
                {
                    FinishText =
                        "An error occurred while communicating with the mobile device. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
            }
            else if (Page == (int)InstallPage.JSRapi)
            {
                // Also reached when StartJsRapiInstall succeeds and calls GoNext. The helper's
                // availability is checked again before the EULA page is shown.
                if (_jsRapi.IsAvailable())
                {
                    SetPage((int)InstallPage.Eula);
                }
                else
                {
                    FinishText = "The installation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
            }
            else if (Page == (int)InstallPage.Serial)
            {
                try
                {
                    // The provision for the entered serial is fetched before the demo check. The
                    // stored device license is read only to seed the contact fields later.
                    var provision = _mobileLicenseProvider.GetCloudLicenseProvision(SerialNumber, License, true);
                    var storedAspectLicense = _mobileLicenseProvider.GetStoredLicense(); // don't need to create or provision

                    // Demo license here
                    var demoSettings = new DemoSettings(Locations.DemoSettingsFile);
                    // A demo result takes priority: when the demo license is in use, the provision
                    // state below is never examined.
                    var demoStatus = demoSettings.CheckDemoLicenseAndCreateIfNone(SerialNumber, demoSettings);

                    if (demoStatus == DemoSettings.DemoLicenseStatus.UsingDemoLicense)
                    {
                        if (License == null) { License = new AspectLicense(); }
                        // This confirmation works the same way as the free-version flow: replacing
                        // an existing unlocked license needs a Yes, and No ends the wizard.
                        if (!string.IsNullOrWhiteSpace(License.UnlockCode))
                        {
                            var res = MessageBox.Show(string.Format("You are about to install the Demo version of {0} to this mobile device which will replace any existing data.  Are you sure you want to continue?", Resources.ProductName), Resources.ProductName, MessageBoxButton.YesNo,
                                MessageBoxImage.Question);
                            if (res == MessageBoxResult.No)
                            {
                                FinishText = "Installation aborted";
                                SetPage((int)InstallPage.Finish);
                                return;
                            }
                            License = new AspectLicense();
                        }
                        // The demo expires at midnight starting the day 30 days from now, because
                        // the time of day is dropped. A run at 14:25 gives 00:00 on the thirtieth
                        // day after today.
                        var now = DateTime.Now;
                        var newDt = now.AddDays(30);
                        License.Expiration = new DateTime(newDt.Year, newDt.Month, newDt.Day);
                        License.SetPartNumberToDemoVersion();
                        _mobileLicenseProvider.SaveLicense(License);
                        SetPage((int)InstallPage.Install);
                        return;
                    }

                    // InvalidSerial keeps the Serial page and raises a change notification so its
                    // validation is shown again. States not listed here leave the page unchanged.
                    switch (provision.LicenseState)
                    {
                        case LicenseState.InvalidSerial:
                            InvalidSerial = true;
                            RaisePropertyChanged("SerialNumber");
                            break;
                        case LicenseState.Ok:
                            // If this is a change serial then no further action is necessary.
                            if ((_currentPayload != null) && _currentPayload.Action == MobileInstallAction.ChangeSerial)
                            {
                                Finish();
                            }
                            else
                            {
                                // Devices that refuse unsigned CABs first see the
                                // SpecialInstruction page. Its Next goes to Install through the
                                // Page + 1 fallback.
                                if (_windowsMobileDevice.SecurityConfiguration.CanInstallUnsignedCabs)
                                {
                                    SetPage((int)InstallPage.Install);
                                }
                                else
                                {
                                    SetPage((int)InstallPage.SpecialInstruction);
                                }
                            }
                            break;
                        case LicenseState.Expired:
                            FinishText =
                                "The mobile license is expired. Contact Velviza Systems to renew your license and allow updating your device.";
                            SetPage((int)InstallPage.Finish);
                            break;
                        // Contact fields for the activation form come from the stored device
                        // license. If there is none, they come from the desktop license; with
                        // neither, the fields keep their current values.
                        case LicenseState.NotActivated:
                            // Seed the License Model with the available info
                            if ((_currentPayload != null) && _currentPayload.Action == MobileInstallAction.ChangeSerial && storedAspectLicense != null)
                            {
                                Address = storedAspectLicense.Address;
                                City = storedAspectLicense.City;
                                Company = storedAspectLicense.Company;
                                Country = storedAspectLicense.Country;

                                EmailAddress = storedAspectLicense.EmailAddress;
                                EmailAddressConfirm = storedAspectLicense.EmailAddress;

                                FirstName = storedAspectLicense.FirstName;
                                LastName = storedAspectLicense.LastName;
                                State = storedAspectLicense.State;
                                ZipCode = storedAspectLicense.ZipCode;
                            }
                            else if (storedAspectLicense != null)
                            {
                                // We are here somehow with a new license that needs a new serial.
                                Address = storedAspectLicense.Address;
                                City = storedAspectLicense.City;
                                Company = storedAspectLicense.Company;
                                Country = storedAspectLicense.Country;

                                EmailAddress = storedAspectLicense.EmailAddress;
                                EmailAddressConfirm = storedAspectLicense.EmailAddress;

                                FirstName = storedAspectLicense.FirstName;
                                LastName = storedAspectLicense.LastName;
                                State = storedAspectLicense.State;
                                ZipCode = storedAspectLicense.ZipCode;
                            }
                            else // we've got no license at all to seed this with
                            {

                                var lic = LicenseProvider.GetStoredLicense();
                                if (lic != null)
                                {
                                    Address = lic.Address;
                                    City = lic.City;
                                    Company = lic.Company;
                                    Country = lic.Country;

                                    EmailAddress = lic.EmailAddress;
                                    EmailAddressConfirm = lic.EmailAddress;

                                    FirstName = lic.FirstName;
                                    LastName = lic.LastName;
                                    State = lic.State;
                                    ZipCode = lic.ZipCode;
                                }
                            }
                            // The registration number from the provision goes with the activation
                            // form to the Activation page.
                            RegistrationNumber = provision.RegistrationNumber;
                            SetPage((int)InstallPage.Activation);
                            break;
                    }
                }
                catch (WebServerUnavailableException)
                {
                    FinishText = "The Velviza Systems activation service is unavailable. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
                catch (MobileDeviceException)
                {
                    FinishText = "An error occurred while communicating with the mobile device. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
                catch (JSRapiException)
                {
                    FinishText = "An error occurred while communicating with the mobile device. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
                catch (MobileDeviceRegistryException)
                {
                    FinishText = "An error occurred while communicating with the mobile device. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
            }
            else if (Page == (int)InstallPage.Activation)
            {
                try
                {
                    // The version sent with the activation is read from the executing assembly's
                    // file version.
                    var appVersion = JsVersion.FromFileVersion(Assembly.GetExecutingAssembly()).Version;
                    var result = _mobileLicenseProvider.ActivateLicense(License, appVersion);

                    // Ok and Unnecessary continue exactly as a successful serial check does.
                    if ((result == ActivationResult.Ok) || (result == ActivationResult.Unnecessary))
                    {
                        // If this is a change serial then no further action is necessary.
                        if ((_currentPayload != null) && _currentPayload.Action == MobileInstallAction.ChangeSerial)
                        {
                            Finish();
                        }
                        else
                        {
                            if (_windowsMobileDevice.SecurityConfiguration.CanInstallUnsignedCabs)
                            {
                                SetPage((int)InstallPage.Install);
                            }
                            else
                            {
                                SetPage((int)InstallPage.SpecialInstruction);
                            }
                        }
                    }

                    // UnregisteredVersion ends the wizard. Any other result leaves the user on the
                    // Activation page to retry.
                    if (result == ActivationResult.UnregisteredVersion)
                    {
                        FinishText = "Activation was unsuccessful. The installation is unable continue.";
                        SetPage((int)InstallPage.Finish);
                    }
                }
                catch (WebServerUnavailableException)
                {
                    FinishText = "The Velviza Systems activation service is unavailable. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
                catch (MobileDeviceException)
                {
                    FinishText = "An error occurred while communicating with the mobile device. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
                catch (JSRapiException)
                {
                    FinishText = "An error occurred while communicating with the mobile device. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
                catch (MobileDeviceRegistryException)
                {
                    FinishText = "An error occurred while communicating with the mobile device. Product activation is unable to continue.";
                    SetPage((int)InstallPage.Finish);
                }
            }
            else
            {
                // Example: on SpecialInstruction (6) this moves to Install (7).
                SetPage(Page + 1);
            }
        }

        /// <summary>
        /// Install and Finish show only the Finish button, and other pages show Cancel and Next.
        /// Back and Skip stay hidden on every page.
        /// </summary>
        protected override void OnPageChanged(int page)
        {
            if ((Page == (int)InstallPage.Install) || (Page == (int)InstallPage.Finish))
            {
                ShowCancelButton = false;
                ShowFinishButton = true;
                ShowNextButton = false;
            }
            else
            {
                ShowCancelButton = true;
                ShowFinishButton = false;
                ShowNextButton = true;
            }
            ShowSkipButton = false;
            ShowBackButton = false;

            if (Page == (int)InstallPage.JSRapi)
            {
                // Intercept and present JSRapi installation.
                if (!_jsRapi.IsAvailable() && !_jsRapi.Installing)
                {
                    ShowNextButton = false;
                    ShowCancelButton = false;

                    StartJsRapiInstall();
                }
                else if (_jsRapi.Installing)
                {
                    ShowNextButton = false;
                    ShowCancelButton = false;
                }
            }

            // Entering the Install page is what starts the CAB installation.
            if (Page == (int)InstallPage.Install)
            {
                StartInstall();
            }

            if(Page == (int)InstallPage.Eula)
            {
                EulaAccepted = false;
            }
        }

        /// <summary>
        /// Unlike the device flows in GoNext, this saves through the base LicenseProvider. It
        /// assumes License is already set.
        /// </summary>
        protected override void SkipActivation()
        {
            // the free version does not activate
            License.Expiration = new DateTime(2050, 1, 1);
            License.SetPartNumberToFreeVersion();
            LicenseProvider.SaveLicense(License);
        }

        /// <summary>
        /// Runs the helper install on a long-running task, then continues on the scheduler captured
        /// here. The capture needs a synchronization context, so this must be called from the UI
        /// thread.
        /// </summary>
        private void StartJsRapiInstall()
        {
            // Save the current synchronization context to marshal across threads.
            var scheduler = TaskScheduler.FromCurrentSynchronizationContext();

            var installSuccessful = false;
            // The continuation runs whether or not the task faulted. If Install throws,
            // installSuccessful stays false and the failure message is shown.
            Task.Factory.StartNew(() => { installSuccessful = _jsRapi.Install(); },
                TaskCreationOptions.LongRunning).ContinueWith(task =>
                    {
                        // GoNext runs while Page is still JSRapi, so it re-checks availability and
                        // then opens the EULA page.
                        if (installSuccessful)
                        {
                            // Move forward to EULA.
                            GoNext();
                        }
                        else
                        {
                            FinishText = "The JS Remote API failed to install. The application installation cannot continue.";
                            SetPage((int)InstallPage.Finish);
                        }

                        // Forces command states to be re-evaluated, since the button rules depend
                        // on state that changed while the task ran.
                        CommandManager.InvalidateRequerySuggested();
                    }, CancellationToken.None, TaskContinuationOptions.None, scheduler);
        }

        /// <summary>
        /// Cancel is allowed exactly when its button is shown, so it is disabled during the helper
        /// install and on the Install and Finish pages.
        /// </summary>
        protected override bool CanCancel()
        {
            return ShowCancelButton;
        }

        /// <summary>
        /// Clears the entered serial before Finish sends the refresh and navigation messages.
        /// </summary>
        protected override void Cancel()
        {
            SerialNumber = string.Empty;
            Finish();
        }

        /// <summary>
        /// Used for the ChangeSerial action: the wizard opens directly on an empty Serial page and
        /// skips the EULA and install checks.
        /// </summary>
        private void StartChangeSerialNumber()
        {
            SerialNumber = string.Empty;
            SetPage((int)InstallPage.Serial);
        }

        /// <summary>
        /// This is the entry point of the wizard. The legacy activation file is moved before the
        /// device license is read, and a missing license is replaced by an empty one so later steps
        /// have a License to fill.
        /// </summary>
        private void HandleInstallApplicationMessage(GenericMessage<MobileInstallPayload> message)
        {
            if (message == null)
            {
                FinishText = "The install message was null. The installation is unable to continue";
                SetPage((int)InstallPage.Finish);
                return;
            }

            var payload = message.Content;
            if (payload == null)
            {
                FinishText = "The install payload was null. The installation is unable to continue";
                SetPage((int)InstallPage.Finish);
                return;
            }

            _currentPayload = payload;
            MoveOldLicense();
            License = _mobileLicenseProvider.GetStoredLicense() ?? new AspectLicense();
            if (payload.Action == MobileInstallAction.ChangeSerial)
            {
                StartChangeSerialNumber();
                return;
            }
            StartApplicationInstallFromPayload(payload);
        }

        /// <summary>
        /// Answers a shutdown confirmation request with true while a CAB or helper install is
        /// running.
        /// </summary>
        private void HandleNotificationMessageAction(NotificationMessageAction<bool> message)
        {
            if (message.Notification == Notifications.ConfirmShutdown)
            {
                // && binds before ||, so this reads as _cabInstallInProgress || (_jsRapi != null
                // && _jsRapi.Installing).
                message.Execute(_cabInstallInProgress || _jsRapi != null && _jsRapi.Installing);
            }
        }

        /// <summary>
        /// Runs on the background task from StartInstall. The finally block resets the flag and
        /// removes the progress handlers even when InstallApplication throws, and that exception
        /// then faults the task.
        /// </summary>
        private void InstallCabs(JSRapi jsRapi, DeployableApplication application)
        {
            _cabInstallInProgress = true;
            jsRapi.InstallCabStarted += OnInstallCabStarted;
            jsRapi.CopyFileStarted += OnCopyStarted;

            try
            {
                // Installing the files should throw an exception if the installation fails.
                jsRapi.InstallApplication(application);

                // Clear the EULA
                EulaText = null;
                EulaAccepted = false;
            }
            finally
            {
                _cabInstallInProgress = false;
                jsRapi.InstallCabStarted -= OnInstallCabStarted;
                jsRapi.CopyFileStarted -= OnCopyStarted;
            }
        }

        /// <summary>
        /// The legacy file is moved only when it exists and the current activation file does not.
        /// If both exist, the current file is kept and the legacy one stays where it is.
        /// </summary>
        private void MoveOldLicense()
        {
            // Older versions stored the activation file in a different location.
            // For devices upgrading, move the activation file to the current settings folder.
         if (_windowsMobileDevice.FileSystem.File.Exists(@"\Application Data\Velviza Systems\IntuiTrace Irrigation Mapping Software\immobile.act") &&
             !_windowsMobileDevice.FileSystem.File.Exists(Locations.MobileActivationFile))
            {
                // The target settings folder is created first when it is missing, so the move has
                // a destination.
                if (!_windowsMobileDevice.FileSystem.Directory.Exists(Locations.MobileSettings))
                {
                    _windowsMobileDevice.FileSystem.Directory.CreateDirectory(Locations.MobileSettings, true);
                }
                _windowsMobileDevice.FileSystem.File.Move(
                    @"\Application Data\Velviza Systems\IntuiTrace Irrigation Mapping Software\immobile.act",
                    Locations.MobileActivationFile);
         }
        }

        /// <summary>
        /// Raised by the helper while InstallApplication copies files. It updates the status text
        /// shown on the Install page.
        /// </summary>
        private void OnCopyStarted(object sender, CopyStartedEventArgs e)
        {
            InstallStatus = string.Format("Copying {0} to the device...", e.DisplayName);
        }

        /// <summary>
        /// Device arrivals are ignored. A removal during an accepted install clears the flag and
        /// navigates back to the mobile apps view.
        /// </summary>
        private void OnDeviceAvailabilityChanged(object sender, MobileDeviceAvailabilityChangedEventArgs e)
        {
            if (e.MobileDeviceAvailable)
            {
                return;
            }

            lock (_locker)
            {
                if (_installInProgress)
                {
                    _installInProgress = false;
                    Messenger.Default.Send(NavigationRequest.MobileApps, "NavigateRequest");
                }
            }
        }

        /// <summary>
        /// Raised by the helper as each CAB begins installing. It updates the same status text as
        /// the copy handler.
        /// </summary>
        private void OnInstallCabStarted(object sender, InstallationStartedEventArgs e)
        {
            InstallStatus = string.Format("Installing {0} on the device...", e.DisplayName);
        }

        /// <summary>
        /// The payload must pass each check in turn: an application with a CAB, a readable eula.rtf
        /// beside the CAB, a present device, and an allowed remote API policy. Any failure ends on
        /// Finish with a message.
        /// </summary>
        private void StartApplicationInstallFromPayload(MobileInstallPayload payload)
        {
            if ((payload.ApplicationToDeply == null) || (payload.ApplicationToDeply.Cab == null))
            {
                FinishText = "No application was specified. The installation is unable to continue.";
                SetPage((int)InstallPage.Finish);
                return;
            }

            _deployableApplication = payload.ApplicationToDeply;

            lock (_locker)
            {
                // The flag is set before the checks below. A later early return to Finish leaves
                // it set until Finish or a device removal clears it.
                _installInProgress = true;
            }

            bool installable;
            // Path.GetDirectoryName returns null for a root path, which is treated like a missing
            // EULA.
            var cabPath = Path.GetDirectoryName(_deployableApplication.Cab.FullCabPath);
            if (cabPath != null)
            {
                var eulaPath = Path.Combine(cabPath, "eula.rtf");
                if (File.Exists(eulaPath))
                {
                    try
                    {
                        // The EULA file is opened read-only with shared read access. Any exception
                        // while reading counts as a missing EULA.
                        using (var file = new FileStream(eulaPath, FileMode.Open, FileAccess.Read, FileShare.Read))
                        {
                            using (var reader = new StreamReader(file))
                            {
                                // The raw RTF text is stored as is for the EULA page to display.
                                EulaText = reader.ReadToEnd();
                                installable = true;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        installable = false;
                    }
                }
                else
                {
                    installable = false;
                }
            }
            else
            {
                installable = false;
            }

            if (!installable)
            {
                FinishText = "The EULA could not be found. The installation is unable to continue.";
                SetPage((int)InstallPage.Finish);
                return;
            }

            if (!_windowsMobileDevice.DeviceAvailable)
            {
                FinishText = "The mobile device is not currently present or is locked down. The installation is unable to continue.";
                SetPage((int)InstallPage.Finish);
                return;
            }

            // Don't allow installation to continue on locked down devices.
            var securityConfiguration = _windowsMobileDevice.SecurityConfiguration;
            if (securityConfiguration.RapiSecurityPolicy == RapiSecurityPolicy.Disabled)
            {
                FinishText = "The mobile device's security configuration will not allow Velviza Aspect to be installed.";
                SetPage((int)InstallPage.Finish);
                return;
            }
            else if (!_jsRapi.IsAvailable())
            {
                // Attempt to install to device.
                SetPage((int)InstallPage.JSRapi);
            }
            else
            {
                SetPage((int)InstallPage.Eula);
            }
        }

        /// <summary>
        /// The cab list is built on the UI thread, then InstallCabs runs on a background task. On
        /// success, an inner task queued to the UI scheduler shows the completion message.
        /// </summary>
        private void StartInstall()
        {
            // Save the current synchronization context to marshal across threads.
            var uiScheduler = TaskScheduler.FromCurrentSynchronizationContext();

            _cabsToInstall.Clear();
            foreach (var prerequisite in _deployableApplication.Prerequisites)
            {
                _cabsToInstall.Add(prerequisite);
            }
            _cabsToInstall.Add(_deployableApplication.Cab);

            // If InstallCabs throws, the inner success task is never queued. Instead, the
            // OnlyOnFaulted continuation below shows the error on the UI scheduler.
            Task.Factory.StartNew(() =>
                {
                    InstallCabs(_jsRapi, _deployableApplication);
                    // Invoke on UI thread.
                    Task.Factory.StartNew(() =>
                        {
                            CommandManager.InvalidateRequerySuggested();
                            FinishText = "The installation completed successfully.";
                            SetPage((int)InstallPage.Finish);
                        }, CancellationToken.None, TaskCreationOptions.None, uiScheduler);
                })
                .ContinueWith(result =>
                    {
                        // result.Exception wraps the task's exceptions. With exactly one inner
                        // exception, its message is appended to the error text; otherwise a
                        // generic message is shown.
                        if (result.Exception != null && (result.Exception.InnerExceptions != null && result.Exception.InnerExceptions.Count == 1))
                        {
                            FinishText = string.Format("An error occurred while installing the application: {0}",
                                result.Exception.InnerExceptions[0].Message);
                        }
                        else
                        {
                            FinishText = "An error occurred while installing the application.";
                        }

                        // Show the next page here so that this continuation can finish cleanly after throwing the exception into the caller.
                        SetPage((int)InstallPage.Finish);

                        // The list is cleared only on failure; after a successful install it keeps
                        // the installed CABs.
                        _cabsToInstall.Clear();
                        CommandManager.InvalidateRequerySuggested();
                    }, CancellationToken.None, TaskContinuationOptions.OnlyOnFaulted, uiScheduler);
        }
    }
}
