/*
 * Drives the desktop program's licensing flow through its view models on the UI thread and checks
 * where each path leaves the program: the stored licence, the navigation requests the program
 * records, and the page the next start's licence check picks. Each test begins from an unlicensed
 * program and a local licence server that refuses requests, which the class disposes after the
 * test. Tests in the shared "Desktop program" collection run one at a time against the single
 * DesktopProgram instance. NextStart replays the loading page's check by sending it a reload
 * notification and waiting for the navigations that follow.
 */
using System;
using System.IO;
using System.Linq;
using GalaSoft.MvvmLight.Messaging;
using LicenseServer;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D2: activation (the licence server, here a stand-in on this machine, refuses every request),
    /// skip to the free version, the 15-day "DEMO", and the about page.
    /// </summary>
    [Collection("Desktop program")]
    public class LicensingTests : IDisposable
    {
        /// <summary>
        /// Every test class shares this one program, so the constructor's reset to unlicensed is
        /// what keeps one test's licence from leaking into the next.
        /// </summary>
        private readonly DesktopProgram _program = DesktopProgram.Instance;
        /// <summary>
        /// xUnit builds a new class instance for each fact, so each test gets its own server, and
        /// Dispose releases it before the next test builds one on the same address.
        /// </summary>
        private readonly RefusingLicenseServer _server = new RefusingLicenseServer("http://localhost:8642/");

        public LicensingTests()
        {
            // Runs before every fact, so each test starts with no licence whatever earlier tests
            // stored.
            _program.Unlicensed();
        }

        public void Dispose()
        {
            _server.Dispose();
        }

        private ActivationViewModel Activation()
        {
            // Built through a fresh locator on the UI thread; the tests then read its properties
            // from the test thread.
            return _program.Ui(() => new ViewModelLocator().Activation);
        }

        /// <summary>The loading page's licence check, as at the next start.</summary>
        private NavigationRequest[] NextStart()
        {
            // The loading view model must exist to receive the message below; it is cleaned up
            // afterwards so it stops listening before another start is simulated.
            var loading = _program.Ui(() => new ViewModelLocator().Loading);
            // Sent only to LoadingViewModel recipients, so other listeners for NotificationMessage
            // do not react to the reload.
            _program.Ui(() => Messenger.Default.Send<NotificationMessage, LoadingViewModel>(new NotificationMessage(Notifications.Reload)));
            NavigationRequest[] pages = null;
            // The check may finish later, so each poll takes the recorded navigations until a
            // batch is non-empty; that batch is what is returned, and earlier empty ones are
            // dropped.
            _program.WaitFor(() => (pages = _program.TakeNavigations()).Length > 0, "the page after loading");
            _program.Ui(loading.Cleanup);
            return pages;
        }

        [Fact]
        public void Skip_stores_the_free_version_which_starts_at_the_main_menu()
        {
            var activation = Activation();
            // With no licence stored, the wizard offers the skip.
            Assert.True(activation.ShowSkipButton);

            _program.Ui(() => activation.SkipCommand.Execute(null));

            // The skip alone causes exactly one request, to the main menu.
            Assert.Equal(new[] { NavigationRequest.MainMenu }, _program.TakeNavigations());
            var license = _program.StoredLicense();
            Assert.Equal(AspectProductLevel.Free, license.ProductLevel);
            // The free licence carries a fixed, far-off expiry rather than one counted from today.
            Assert.Equal(new DateTime(2050, 1, 1), license.Expiration);
            Assert.Equal(new[] { NavigationRequest.MainMenu }, NextStart());
        }

        [Fact]
        public void Demo_serial_gives_fifteen_days_once_then_asks_for_activation()
        {
            var activation = Activation();
            _program.Ui(() =>
            {
                activation.SerialNumber = "DEMO";
                activation.GoNextCommand.Execute(null);
            });

            Assert.Equal(new[] { NavigationRequest.MainMenu }, _program.TakeNavigations());
            var license = _program.StoredLicense();
            Assert.Equal(AspectProductLevel.TimeLimitedFree, license.ProductLevel);
            // Today is midnight, so the demo ends at the start of the fifteenth day after today,
            // not fifteen days from this moment.
            Assert.Equal(DateTime.Today.AddDays(15), license.Expiration);
            // The demo path still contacts the licence server, and the demo is granted even though
            // the server refuses.
            Assert.True(_server.RequestCount > 0);

            // Sixteen days on (the demo's start is kept apart from the licence), the demo is over:
            // the next start goes to licensing, the wizard offers no skip, and "DEMO" again only
            // leads on to activation.
            var demo = new DemoSettings(Locations.DemoSettingsFile).GetDemoSettings();
            // The path is set on the loaded settings explicitly so the save below writes back to
            // the same file.
            demo.FilePath = Locations.DemoSettingsFile;
            // Moving the demo's end to yesterday stands for the days passing without touching the
            // clock.
            demo.DemoExpire = DateTime.Now.AddDays(-1);
            // Normal attributes let the save overwrite the file even if it was left read-only or
            // hidden.
            File.SetAttributes(Locations.DemoSettingsFile, FileAttributes.Normal);
            demo.SaveDemoSettings(demo);
            // Contains rather than Equal, since the start may issue more than one request.
            Assert.Contains(NavigationRequest.Licensing, NextStart());

            activation = Activation();
            // Once the demo has been used, the skip is no longer offered.
            Assert.False(activation.ShowSkipButton);
            _program.Ui(() =>
            {
                activation.SerialNumber = "DEMO";
                activation.GoNextCommand.Execute(null);
            });
            // Page 2 is the same contact page a refused serial reaches, and no navigation means
            // the program stays unlicensed.
            Assert.Equal(2, activation.Page);
            Assert.Empty(_program.TakeNavigations());
        }

        [Fact]
        public void A_serial_the_server_refuses_is_not_activated_and_the_program_stays_unlicensed()
        {
            var activation = Activation();
            _program.Ui(() =>
            {
                activation.SerialNumber = "1234-5678";
                activation.GoNextCommand.Execute(null);
            });

            // The server knows no such serial: the contact page, with this machine's number.
            Assert.Equal(2, activation.Page);
            // The machine's registration number is spread over several properties; only its
            // opening and the length of its last part are checked.
            Assert.StartsWith("IMD0", activation.RegistrationNumber1 + activation.RegistrationNumber2);
            Assert.Equal(4, activation.RegistrationNumber4.Length);
            // Activation is held back until the contact details are filled in.
            Assert.False(activation.ActivateCommand.CanExecute(null));

            _program.Ui(() =>
            {
                activation.FirstName = "Jo";
                activation.LastName = "Doe";
                activation.Company = "Farm";
                activation.Address = "1 Main St";
                activation.City = "Town";
                activation.State = "ST";
                activation.ZipCode = "12345";
                activation.Country = "Land";
                activation.EmailAddress = "jo@farm.test";
                activation.EmailAddressConfirm = "jo@farm.test";
            });
            // With every field filled and the two email entries matching, activation becomes
            // possible.
            Assert.True(activation.ActivateCommand.CanExecute(null));
            _program.Ui(() => activation.ActivateCommand.Execute(null));

            // Refused: the wizard ends on the error; nothing is licensed.
            Assert.Equal(3, activation.Page);
            Assert.Contains("error occurred", activation.FinishText);
            Assert.Empty(_program.TakeNavigations());
            // The next start still goes to licensing, which shows nothing was stored.
            Assert.Contains(NavigationRequest.Licensing, NextStart());
        }

        [Fact]
        public void About_shows_the_licence_and_changing_the_serial_opens_licensing_to_come_back()
        {
            var free = Activation();
            _program.Ui(() => free.SkipCommand.Execute(null));
            // Discards the skip's navigation so the check below sees only the about page's
            // request.
            _program.TakeNavigations();

            var about = _program.Ui(() => new ViewModelLocator().About);
            Assert.Equal("Free", about.SerialNumber);
            Assert.Equal(AspectProductLevel.Free, about.AspectProductLevel);
            // Compared in the current culture's short date format, since the about page shows the
            // expiry as text.
            Assert.Equal(new DateTime(2050, 1, 1).ToShortDateString(), about.ExpirationDate);

            // Obtained before the command runs, so the test can read the state the command sets on
            // it.
            var activation = Activation();
            _program.Ui(() => about.ChangeSerialNumberCommand.Execute(null));

            Assert.Equal(new[] { NavigationRequest.Licensing }, _program.TakeNavigations());
            // Reached from the about page, the wizard offers cancel and starts with an empty
            // serial, and cancelling returns to the about page.
            Assert.True(activation.ShowCancelButton);
            Assert.Equal(string.Empty, activation.SerialNumber);
            _program.Ui(() => activation.CancelCommand.Execute(null));
            Assert.Equal(new[] { NavigationRequest.About }, _program.TakeNavigations());
        }
    }
}
