/*
 * Drives a three-page license activation wizard: serial number entry, then customer details with a
 * registration number, then a finish page that shows a result message. Going Next from the serial
 * page calls ProcessSerialNumber, which asks the license provider for a cloud provision and the
 * demo settings for a demo status. From those it marks the serial invalid, starts a demo license,
 * finishes, or moves to the activation page. The activate command then asks the provider to
 * activate the License object that every bound property reads and writes through. An override
 * message can reload the stored license and pick the return destination, and the wizard exits by
 * sending a NavigateRequest message to that destination.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using System;
    using System.ComponentModel;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;
    using System.Reflection;
    using System.Text.RegularExpressions;
    using System.Windows.Input;
    using GalaSoft.MvvmLight.Command;
    using GalaSoft.MvvmLight.Messaging;
    using SELVEREN.Aspect.Desktop.Messages;
    using SELVEREN.Aspect.Properties;
    using SELVEREN.Common;
    using SELVEREN.Common.Licensing;
    using SELVEREN.Common.Logging;
    using SELVEREN.Common.Web;
    using Ninject;

    /// <summary>
    /// Validation through IDataErrorInfo also gates navigation, because CanGoNext and CanActivate
    /// call the indexer and treat a null or empty message as valid.
    /// </summary>
    public class ActivationViewModel : PagedNavigationViewModel, IDataErrorInfo
    { 
        /// <summary>
        /// Backing store for all customer and serial properties. It is replaced wholesale when a
        /// stored license is loaded, and the bound properties read whatever object it currently
        /// holds.
        /// </summary>
        protected AspectLicense License;
        /// <summary>
        /// Injected under the "Volume" name; it loads, saves, provisions and activates licenses.
        /// </summary>
        protected readonly LicenseProvider<AspectLicense> LicenseProvider;

        // keep track of whether the given serial number was rejected.  Keeps us from re-retrieving over and over
        protected bool InvalidSerial;
        /// <summary>
        /// Registration number taken from the license provision. RegistrationNumber1–4 slice it
        /// into four groups, and CanActivate requires exactly 16 characters.
        /// </summary>
        protected string RegistrationNumber;
        private ICommand _activateCommand;
        /// <summary>
        /// Kept only here and not on License; it exists only to be checked against EmailAddress.
        /// </summary>
        private string _emailAddressConfirm;
        private bool _showActivateButton;
        private ICommand _skipCommand;
        private bool _showSkipButton;
        /// <summary>
        /// Loaded from the demo settings file in the constructor. It is consulted on the serial
        /// page for Skip visibility and in ProcessSerialNumber for the demo status.
        /// </summary>
        private readonly DemoSettings _demoSettings;

        public int DemoActivationStatus { get; set; }

        /// <summary>
        /// Destination sent with each NavigateRequest message from this view model. It starts as
        /// MainMenu and is replaced by an override payload, which falls back to MainMenu when it
        /// gives none.
        /// </summary>
        private NavigationRequest _returnNavigationRequest = NavigationRequest.MainMenu;
        /// <summary>
        /// Mirrors the numeric result of HasDemoLicenseExpired so OnPageChanged can compare it;
        /// only value 3 hides the Skip button.
        /// </summary>
        private enum DemoLicenseStatus
        {
            
            NotUsingDemoLicense =1,
            UsingDemoLicense =2,
            DemoLicenseExpired =3
        }
        public ActivationViewModel([Named("Volume")] LicenseProvider<AspectLicense> licenseProvider)
            : base(false)
        {
            if (licenseProvider == null)
                throw new ArgumentNullException("licenseProvider");

            _demoSettings = new DemoSettings(SELVEREN.Aspect.Locations.DemoSettingsFile);
     
            // Registered before any page is set, so a later message sent with the
            // ActivationOverride token can reload the license and redirect. Messages without that
            // token do not reach the handler.
            Messenger.Default.Register<GenericMessage<ActivationOverridePayload>>(
                this,
                PayloadTokens.ActivationOverride,
                OnOverridePayloadReceived);

            LicenseProvider = licenseProvider;

            ShowCancelButton = false;

            License = new AspectLicense();

            // The wizard starts on the serial number page with an empty license.
            SetPage((int)ActivationPage.SerialNumber);
        }

        /// <summary>
        /// Values are stored in the base Page as ints; GoBack and GoNext rely on them being
        /// consecutive, 1 to 3.
        /// </summary>
        private enum ActivationPage
        {
            SerialNumber = 1, Activation = 2, Finish = 3
        }

        public ICommand ActivateCommand
        {
            get
            {
                // Built once on first use; CanActivate decides when the command is enabled.
                return _activateCommand ?? (_activateCommand = new RelayCommand(
                                                                       ActivateApplication,
                                                                       CanActivate));
            }
        }

        public string Address
        {
            get { return License.Address; }
            set
            {
                License.Address = value;
                RaisePropertyChanged("Address");
            }
        }

        public string City
        {
            get { return License.City; }
            set
            {
                License.City = value;
                RaisePropertyChanged("City");
            }
        }

        public string Company
        {
            get { return License.Company; }
            set
            {
                License.Company = value;
                RaisePropertyChanged("Company");
            }
        }

        public string Country
        {
            get { return License.Country; }
            set
            {
                License.Country = value;
                RaisePropertyChanged("Country");
            }
        }

        public string EmailAddress
        {
            get { return License.EmailAddress; }
            set
            {
                License.EmailAddress = value;
                RaisePropertyChanged("EmailAddress");
                // Also raised for the confirm field, so its mismatch message is re-evaluated
                // whenever the main address changes.
                RaisePropertyChanged("EmailAddressConfirm");
            }
        }

        public string EmailAddressConfirm
        {
            get { return _emailAddressConfirm; }
            set
            {
                _emailAddressConfirm = value;
                RaisePropertyChanged("EmailAddressConfirm");
                // Also raised for EmailAddress, so the messages for both fields refresh together.
                RaisePropertyChanged("EmailAddress");
            }
        }

        /// <summary>
        /// The whole-object error is always empty; all validation is per field, through the
        /// indexer.
        /// </summary>
        public string Error
        {
            get { return string.Empty; }
        }

        public string FirstName
        {
            get { return License.FirstName; }
            set
            {
                License.FirstName = value;
                RaisePropertyChanged("FirstName");
            }
        }

        public string LastName
        {
            get { return License.LastName; }
            set
            {
                License.LastName = value;
                RaisePropertyChanged("LastName");
            }
        }

        public string RegistrationNumber1
        {
            get
            {
                // The four getters slice the 16-character registration number at offsets 0, 4, 8
                // and 12. For example, ABCD1234EFGH5678 gives ABCD, 1234, EFGH and 5678. An empty
                // number gives empty strings, which the indexer reports as missing.
                return !string.IsNullOrEmpty(RegistrationNumber) ? RegistrationNumber.Substring(0, 4) : string.Empty;
            }
        }

        public string RegistrationNumber2
        {
            get
            {
                return !string.IsNullOrEmpty(RegistrationNumber) ? RegistrationNumber.Substring(4, 4) : string.Empty;
            }
        }

        public string RegistrationNumber3
        {
            get
            {
                return !string.IsNullOrEmpty(RegistrationNumber) ? RegistrationNumber.Substring(8, 4) : string.Empty;
            }
        }

        public string RegistrationNumber4
        {
            get
            {
                return !string.IsNullOrEmpty(RegistrationNumber) ? RegistrationNumber.Substring(12, 4) : string.Empty;
            }
        }

        public string SerialNumber
        {
            get { return License.SerialNumber; }
            set
            {
                License.SerialNumber = value;
                // Editing the serial clears the rejected flag, so the "not valid" message goes
                // away until the serial is checked again.
                InvalidSerial = false;
                RaisePropertyChanged("SerialNumber");
            }
        }

        public bool ShowActivateButton
        {
            get { return _showActivateButton; }
            set
            {
                _showActivateButton = value;
                RaisePropertyChanged("ShowActivateButton");
            }
        }

        public string State
        {
            get { return License.State; }
            set
            {
                License.State = value;
                RaisePropertyChanged("State");
            }
        }

        public string ZipCode
        {
            get { return License.ZipCode; }
            set
            {
                License.ZipCode = value;
                RaisePropertyChanged("ZipCode");
            }
        }

        public ICommand SkipCommand
        {
            get { return _skipCommand ?? (_skipCommand = new RelayCommand(SkipActivation)); }
        }

        public bool ShowSkipButton
        {
            get { return _showSkipButton; }
            set
            {
                _showSkipButton = value; 
                // The name is taken from the property expression rather than from a string
                // literal.
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ShowSkipButton));
            }
        }

        // when skip button is clicked
        protected virtual void SkipActivation()
        {
            // set to free version
            License.Expiration = new DateTime(2050, 1, 1);
            // Switches to the free edition with the fixed far-future expiration set just above.
            // The license is saved before the navigation message goes out.
            License.SetPartNumberToFreeVersion();
          
            LicenseProvider.SaveLicense(License);

            Messenger.Default.Send(_returnNavigationRequest,
                "NavigateRequest");
                   
        }
        /// <summary>
        /// Grants a demo license that expires fifteen days from today at midnight. The time of day
        /// is dropped, so a call at 14:30 expires at 00:00 on the fifteenth day after. The license
        /// is saved, and navigation then returns to _returnNavigationRequest.
        /// </summary>
        protected virtual void DemoActivation(DemoSettings demoSettings)
        {
            DateTime now = DateTime.Now;
            DateTime expDate = now.AddDays(15);
            License.Expiration = new DateTime(expDate.Year,expDate.Month,expDate.Day);
            License.SetPartNumberToDemoVersion();

            LicenseProvider.SaveLicense(License);

            Messenger.Default.Send(_returnNavigationRequest,
                "NavigateRequest");

        }

        #region IDataErrorInfo Members

        /// <summary>
        /// Returns null when the named field is valid and a message otherwise; unknown names also
        /// return null. CanGoNext and CanActivate call it directly, so a message here blocks
        /// navigation as well as showing in the view.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                string msg = null;

                switch (columnName)
                {
                    case "FirstName":

                        if (string.IsNullOrEmpty(FirstName))
                        {
                            msg = "Please fill in your first name.";
                        }
                        break;

                    case "LastName":

                        if (string.IsNullOrEmpty(LastName))
                        {
                            msg = "Please fill in your last name.";
                        }
                        break;

                    case "Company":

                        if (string.IsNullOrEmpty(Company))
                        {
                            msg = "Please fill in your company name.";
                        }
                        break;

                    case "Address":

                        if (string.IsNullOrEmpty(Address))
                        {
                            msg = "Please fill in your address.";
                        }
                        break;

                    case "City":

                        if (string.IsNullOrEmpty(City))
                        {
                            msg = "Please fill in your city.";
                        }
                        break;

                    case "State":

                        if (string.IsNullOrEmpty(State))
                        {
                            msg = "Please fill in your state.";
                        }
                        break;

                    case "ZipCode":

                        if (string.IsNullOrEmpty(ZipCode))
                        {
                            msg = "Please fill in your zip code.";
                        }
                        break;

                    case "Country":

                        if (string.IsNullOrEmpty(Country))
                        {
                            msg = "Please fill in your country.";
                        }
                        break;

                    case "EmailAddress":

                        if (string.IsNullOrEmpty(EmailAddress))
                        {
                            msg = "Please fill in your email address.";
                        }
                        else if (!IsValidEmail(EmailAddress))
                        {
                            msg = "Email is not valid.";
                        }
                        break;

                    case "EmailAddressConfirm":

                        if (string.IsNullOrEmpty(EmailAddressConfirm))
                        {
                            msg = "Please fill in your email address.";
                        }
                        else if (EmailAddress != EmailAddressConfirm)
                        {
                            msg = "Email and Confirm Email are not the same.";
                        }
                        break;

                    case "SerialNumber":

                        if (string.IsNullOrEmpty(SerialNumber))
                        {
                            msg = "Please fill in the serial number.";
                        }
                        else if (InvalidSerial)
                        {
                            msg = "The serial number is not valid.";
                        }
                        break;

                    case "RegistrationNumber1":

                        if (string.IsNullOrEmpty(RegistrationNumber1))
                        {
                            msg = "Please fill in the registration number.";
                        }
                        break;

                    case "RegistrationNumber2":

                        if (string.IsNullOrEmpty(RegistrationNumber2))
                        {
                            msg = "Please fill in the registration number.";
                        }
                        break;

                    case "RegistrationNumber3":

                        if (string.IsNullOrEmpty(RegistrationNumber3))
                        {
                            msg = "Please fill in the registration number.";
                        }
                        break;

                    case "RegistrationNumber4":

                        if (string.IsNullOrEmpty(RegistrationNumber4))
                        {
                            msg = "Please fill in the registration number.";
                        }
                        break;
                }

                return msg;
            }
        }

        #endregion

        #region Overrides of PagedNavigationViewModel

        /// <summary>
        /// Determines whether the view model has been cancelled, or is done with its work and can allow navigation away from itself.  The main viewmodel will continue to be navigated away from until this method is satisfied.
        /// </summary>
        /// <returns>
        /// true if its permissible to navigate away from this viewmodel, otherwise; false.
        /// </returns>
        /// <remarks>
        /// If leaving the viewmodel (and so this method returns true) is fully intended and means completely navigating away from this viewmodel and any other dependent viewmodels, please consider sending a NavigationRequest message to indicate this.      
        /// </remarks>
        [SuppressMessage("Microsoft.Contracts", "CC1036:ContractPackageSuggestionsDetected", Justification = "old code")]
        public override bool CanNavigateAway()
        {
            // Never lets the main view model navigate away. This view model leaves through the
            // NavigateRequest messages sent by Finish, SkipActivation and DemoActivation.
            return false;
        }
      
        #endregion

        #region Overrides of PagedNavigationViewModel

        protected override bool CanCancel()
        {
            // Cancel is allowed only when the override payload asked to change the serial.
            return ShowCancelButton;
        }

        protected override bool CanFinish()
        {
            // Finish is available only on the finish page.
            return Page == (int) ActivationPage.Finish;
        }

        protected override bool CanGoBack()
        {
            // Back is allowed only from the activation page, where GoBack's Page - 1 lands on the
            // serial page (2 → 1).
            return Page == (int) ActivationPage.Activation;
        }

        protected override bool CanGoNext()
        {
            // Next requires the serial page and a serial that is non-empty and not flagged
            // invalid.
            return Page == (int) ActivationPage.SerialNumber && string.IsNullOrEmpty(this["SerialNumber"]);
        }

        protected override void Cancel()
        {
            // Cancel and Finish share one exit: they navigate to the return destination without
            // saving the license.
            Finish();
        }

        protected override void Finish()
        {
            Messenger.Default.Send(_returnNavigationRequest,
                "NavigateRequest");
        }

        protected override void GoBack()
        {
            SetPage(Page - 1);
        }

        protected override void GoNext()
        {
            // On the serial page, Next does not change the page itself; ProcessSerialNumber
            // decides which page, if any, comes next.
            if (Page == (int) ActivationPage.SerialNumber)
                ProcessSerialNumber();
            else
                SetPage(Page + 1);
        }

        [SuppressMessage("Microsoft.Contracts", "CC1035")]
        protected override void OnPageChanged(int page)
        {
            if (page == (int) ActivationPage.SerialNumber)
            {
                ShowActivateButton = false;
                ShowNextButton = true;
                ShowBackButton = false;
                ShowFinishButton = false;
                // The numeric result is cast to the private enum. Skip stays visible unless the
                // result is the expired value, so once the demo has expired the serial page offers
                // no Skip.
                DemoLicenseStatus licenseExpired = (DemoLicenseStatus)((int)_demoSettings.HasDemoLicenseExpired(_demoSettings));
                ShowSkipButton =  !(DemoLicenseStatus.DemoLicenseExpired  == licenseExpired);
               
            }

            if (page == (int) ActivationPage.Activation)
            {
                ShowActivateButton = true;
                ShowNextButton = false;
                ShowBackButton = true;
                ShowFinishButton = false;
                ShowSkipButton = false;
            }

            if (page == (int) ActivationPage.Finish)
            {
                ShowActivateButton = false;
                ShowNextButton = false;
                ShowBackButton = false;
                ShowFinishButton = true;
                ShowSkipButton = false;
            }
        }

        #endregion

        protected bool CanActivate()
        {
            // Activation requires every customer field, both email fields and the serial to pass
            // validation. It also needs a 16-character registration number from the provision
            // step.
            return string.IsNullOrEmpty(this["FirstName"]) &&
                   string.IsNullOrEmpty(this["LastName"]) &&
                   string.IsNullOrEmpty(this["Company"]) &&
                   string.IsNullOrEmpty(this["Address"]) &&
                   string.IsNullOrEmpty(this["City"]) &&
                   string.IsNullOrEmpty(this["State"]) &&
                   string.IsNullOrEmpty(this["ZipCode"]) &&
                   string.IsNullOrEmpty(this["Country"]) &&
                   string.IsNullOrEmpty(this["EmailAddress"]) &&
                   string.IsNullOrEmpty(this["EmailAddressConfirm"]) &&
                   string.IsNullOrEmpty(this["SerialNumber"]) && !String.IsNullOrEmpty(RegistrationNumber) && RegistrationNumber.Length == 16;
        }

        private static bool IsValidEmail(string inputEmail)
        {
            const string Pattern = @"^([a-zA-Z0-9_\-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([a-zA-Z0-9\-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$";

            var re = new Regex(Pattern);
            return re.IsMatch(inputEmail);
        }

        private void ActivateApplication()
        {
            try
            {
                // Activation sends the executing assembly's file version, read through JsVersion.
                Version version = JsVersion.FromFileVersion(Assembly.GetExecutingAssembly()).Version;

                // Each of the four tested results is handled by its own if; any other value leaves
                // the page unchanged.
                ActivationResult activationResult = LicenseProvider.ActivateLicense(License, version);

                if (activationResult == ActivationResult.AlreadyActivated)
                {
                    FinishText = "Thank you for activating Aspect. " +
                                 "It appears this license has been activated on more than one " +
                                 "device. Please ensure that " + Resources.ProductName + " is " +
                                 "installed only on this device.";
                    SetPage((int) ActivationPage.Finish);
                }

                if (activationResult == ActivationResult.Activated)
                {
                    FinishText = "Thank you for activating " + Resources.ProductFullName;
                    SetPage((int) ActivationPage.Finish);
                }

                if (activationResult == ActivationResult.Error)
                {
                    // Error sends the user back to the serial page with the serial flagged, so the
                    // serial field shows its "not valid" message.
                    InvalidSerial = true;
                    RaisePropertyChanged("SerialNumber");

                    SetPage((int) ActivationPage.SerialNumber);
                }

                if (activationResult == ActivationResult.Failed)
                {
                    FinishText = "An error occurred while attempting to activate " + Resources.ProductFullName;
                    SetPage((int) ActivationPage.Finish);
                }
            }
            catch (WebServerUnavailableException)
            {
                FinishText = "The Velviza Systems activation service is unavailable. " +
                             "Product activation is unable to continue.";

                SetPage((int) ActivationPage.Finish);
            }
        }

        protected virtual void OnOverridePayloadReceived(GenericMessage<ActivationOverridePayload> payload)
        {
            // ChangeSerial also enables Cancel, which lets the user back out of replacing an
            // existing serial.
            ShowCancelButton = payload.Content.ChangeSerial;
            _returnNavigationRequest = payload.Content.ReturnNavigationRequest ?? NavigationRequest.MainMenu;

            if (payload.Content.LoadExistingLicense)
            {
                // Falls back to a blank license when nothing is stored, so License is not left
                // null.
                License = LicenseProvider.GetStoredLicense() ?? new AspectLicense();

                if (!string.IsNullOrEmpty(License.SerialNumber))
                {
                    if (payload.Content.ChangeSerial)
                    {
                        // Going through the setter also resets InvalidSerial and notifies the
                        // view.
                        SerialNumber = string.Empty;
                        SetPage((int) ActivationPage.SerialNumber);
                    }
                    else
                    {
                        // Re-checks the stored serial with the server right away; a
                        // ValidSerialNumber result navigates straight back to the return
                        // destination.
                        SerialNumber = License.SerialNumber;
                        ProcessSerialNumber();
                    }
                }
                else
                {
                    SerialNumber = string.Empty;
                    SetPage((int) ActivationPage.SerialNumber);
                }
            }
            else
            {
                // Without LoadExistingLicense only the serial is cleared; the current page and the
                // other fields stay as they are.
                SerialNumber = string.Empty;
            }
        }

        private void ProcessSerialNumber()
        {
            try
            {
                // The server provision is requested first. If it throws
                // WebServerUnavailableException, the demo check never runs and the failure page is
                // shown.
                LicenseProvision<AspectLicense> licenseProvision =
                    LicenseProvider.GetCloudLicenseProvision(SerialNumber, License, true);

                // The demo check may create demo settings for this serial when none exist, and its
                // status decides between the demo path and the server result.
                DemoSettings.DemoLicenseStatus demoSettingsDemoLicenseStatus =
                    _demoSettings.CheckDemoLicenseAndCreateIfNone(SerialNumber, _demoSettings);
                if (demoSettingsDemoLicenseStatus == DemoSettings.DemoLicenseStatus.DemoLicenseError)
                {
                    InvalidSerial = true;
                    RaisePropertyChanged("SerialNumber");

                    return;
                }
                // Branches are tested in order: a failed server request wins over any license
                // state, then invalid, expired and valid serials come next. Any other state means
                // the serial still needs activation, so its registration number is shown.
                if (demoSettingsDemoLicenseStatus != DemoSettings.DemoLicenseStatus.UsingDemoLicense)
                {
                    if (licenseProvision.ServerResponse != null && licenseProvision.ServerResponse.RequestFailed)
                    {
                        ShowFailedActivation(licenseProvision.ServerResponse.Error);
                    }
                    else if (licenseProvision.LicenseState == LicenseState.InvalidSerialNumber)
                    {
                        InvalidSerial = true;
                        RaisePropertyChanged("SerialNumber");
                    }
                    else if (licenseProvision.LicenseState == LicenseState.ExpiredLicense)
                    {
                        FinishText = "The specified serial number belongs to a license that has expired. " +
                                     "Contact Velviza Systems to renew the license. " +
                                     "Until renewed, " + Resources.ProductName + " will not allow access " +
                                     "to any online basemaps.";

                        SetPage((int) ActivationPage.Finish);
                    }
                    else if (licenseProvision.LicenseState == LicenseState.ValidSerialNumber)
                    {
                        // A serial that is already valid needs no activation, so the wizard just
                        // returns.
                        Finish();
                    }
                    else
                    {
                        RegistrationNumber = licenseProvision.RegistrationNumber;
                        // Raised for each group so the four bound fields refresh.
                        RaisePropertyChanged("RegistrationNumber1");
                        RaisePropertyChanged("RegistrationNumber2");
                        RaisePropertyChanged("RegistrationNumber3");
                        RaisePropertyChanged("RegistrationNumber4");

                        SetPage((int) ActivationPage.Activation);
                    }
                }
                else
                {
                    // A demo serial bypasses the server's license state entirely.
                    DemoActivation(_demoSettings);
                }
            }
            catch (WebServerUnavailableException ex)
            {
                ShowFailedActivation(ex);
            }
        }

        /// <summary>
        /// Shared failure path for a failed server response and for an unreachable server. The
        /// exception is logged only when one is supplied, since a failed response's Error may be
        /// null.
        /// </summary>
        private void ShowFailedActivation(Exception ex)
        {
            FinishText = "The Velviza Systems activation service is unavailable. " +
                         "Product activation is unable to continue.";

            SetPage((int) ActivationPage.Finish);

            if (ex != null)
            {
                ErrorLogger.Error("Unable to contact the license server.", ex);
            }
        }
    }
}
