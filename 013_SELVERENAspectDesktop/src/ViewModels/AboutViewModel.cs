/*
 * Supplies the About page with the product version and the stored license's serial number, product
 * level and expiration, all read once at construction. It also offers a command that sends the
 * user to the licensing page to change the serial number.
 */
using System.Diagnostics;
using System.Reflection;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Common.Licensing;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class AboutViewModel : PageViewModel
    {
        private ICommand _changeSerialNumberCommand;

        public AboutViewModel(
            [Named("Volume")] LicenseProvider<AspectLicense> licenseProvider)
            : base(true)
        {
            // The version is the ProductVersion of the file the executing assembly was loaded
            // from.
            ApplicationVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location)
                .ProductVersion; 
            
                // Read only once, so a later license change does not appear here until a new view
                // model is built.
                var license = licenseProvider.GetStoredLicense();

                if (license != null)
                {
                    SerialNumber = license.SerialNumber;
                    AspectProductLevel = license.ProductLevel;
                    // ExpirationDate stays null for a license without expiration; otherwise it
                    // uses the current culture's short date format.
                    if (license.Expiration != null)
                    {
                        ExpirationDate = license.Expiration.Value.ToShortDateString();
                    }
                }
                else
                {
                    // When no license is stored, AspectProductLevel keeps its default value. This
                    // placeholder text also disables the change-serial command.
                    SerialNumber = "Unavailable";
                    ExpirationDate = "Unavailable";
                }


            
        }

        public string ApplicationVersion { get; private set; }

        public ICommand ChangeSerialNumberCommand
        {
            get
            {
                // Created on first access and reused afterwards.
                return _changeSerialNumberCommand ??
                       (_changeSerialNumberCommand =
                        new RelayCommand(ChangeSerialNumber, CanChangeSerialNumber));
            }
        }

        public string ExpirationDate { get; private set; }
        public AspectProductLevel AspectProductLevel { get; private set; }

        public string SerialNumber { get; private set; }

        public override bool CanNavigateAway()
        {
            return true;
        }

        private bool CanChangeSerialNumber()
        {
            return !string.IsNullOrEmpty(SerialNumber)
                   && SerialNumber != "Unavailable";
        }

        private void ChangeSerialNumber()
        {
            // The navigation message goes out first. The payload then asks the licensing page to
            // load the existing license for a serial change and to return to About afterwards.
            Messenger.Default.Send(NavigationRequest.Licensing,
                                   "NavigateRequest");
            var payload = new ActivationOverridePayload
                              {
                                  ChangeSerial = true,
                                  LoadExistingLicense = true,
                                  ReturnNavigationRequest = NavigationRequest.About
                              };
            Messenger.Default.Send(new GenericMessage<ActivationOverridePayload>(payload),
                                   PayloadTokens.ActivationOverride);
        }
    }
}
