/*
 * Exercises the GPS and collection settings view models while they are bound to their forms, then
 * reads the preferences file back through the same XML serializer. Tests that save create the
 * settings folder first so the file can be written. The about tests take the licence provider from
 * the Ninject kernel that Runner holds. They read the form's private Resco detail items through
 * reflection.
 */
using System.IO;
using System.Reflection;
using ESRI.ArcGIS.Mobile.Gps;
using Ninject;
using Resco.Controls.DetailView;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Common.Licensing;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Mobile.Views;
using SELVEREN.Common.Serialization;
using Xunit;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>
    /// M5: the GPS and collection settings screens, their view models bound to the program's
    /// forms, saving into the preferences file the main menu reads at start.
    /// </summary>
    [Collection("Settings folder")]
    public class SettingsTests
    {
        /// <summary>
        /// Reads the file from disk, so a check passes only if the save actually wrote it.
        /// </summary>
        private static Preferences ReadSavedPreferences()
        {
            return new XmlSerializer<Preferences>().Deserialize(Locations.PreferencesPath);
        }

        [Fact]
        public void GpsSettingsSaveStoresPortAndBaudRateAndSetsThemOnTheConnection()
        {
            Directory.CreateDirectory(Locations.Settings);
            var preferences = Preferences.Default;
            var connection = new SerialPortGpsConnection();
            var viewModel = new GpsSettingsViewModel(preferences, connection, new RecordingPrompter());
            using (var form = new GpsSettingsForm { ViewModel = viewModel })
            {
                // Port and baud rate are given as text, as on the screen; "19200" is saved as the
                // matching GpsBaudRate value.
                viewModel.Port = "COM7";
                viewModel.BaudRate = "19200";
                viewModel.SaveSettingsCommand.Execute(null);
                // Saving also hides the form.
                Assert.False(form.Visible);
            }

            var saved = ReadSavedPreferences();
            Assert.Equal("COM7", saved.GpsConnectionSettings.PortName);
            Assert.Equal(GpsBaudRate.BaudRate19200, saved.GpsConnectionSettings.BaudRate);
            // The values are applied to the connection object that was passed in, as well as
            // written to the file.
            Assert.Equal("COM7", connection.PortName);
            Assert.Equal(GpsBaudRate.BaudRate19200, connection.BaudRate);
        }

        [Fact]
        public void GpsSettingsTestOfAPortThatDoesNotOpenReportsFailure()
        {
            var prompter = new RecordingPrompter();
            var viewModel = new GpsSettingsViewModel(Preferences.Default, new SerialPortGpsConnection(), prompter);
            using (new GpsSettingsForm { ViewModel = viewModel })
            {
                // The test needs this port not to open; the test command then reports exactly one
                // failure message.
                viewModel.Port = "COM9";
                viewModel.TestPortCommand.Execute(null);
            }

            Assert.Equal(new[] { "The connection was unsuccessful." }, prompter.Messages);
        }

        [Fact]
        public void CollectionSettingsRaiseUnsetValuesToOneAndSaveTheChosenOnes()
        {
            Directory.CreateDirectory(Locations.Settings);
            var preferences = Preferences.Default;
            // All three are set to zero; the view model raises each of them to 1 when it is
            // constructed, before any form is bound.
            preferences.GeometryCollectionSettings.MaxPdop = 0;
            preferences.GeometryCollectionSettings.NumberOfPointsToAverage = 0;
            preferences.GeometryCollectionSettings.Interval = 0;
            var viewModel = new CollectionSettingsViewModel(preferences);
            Assert.Equal(1, viewModel.MaxPdop);
            Assert.Equal(1, viewModel.NumberOfPointsToAverage);
            Assert.Equal(1.0, viewModel.Interval);

            using (new CollectionSettingsForm { ViewModel = viewModel })
            {
                viewModel.CurrentCollectionMode = GeometryCollectionStyle.Distance;
                viewModel.Interval = 15;
                viewModel.MaxPdop = 6;
                viewModel.NumberOfPointsToAverage = 5;
                viewModel.CurrentMeasureUnit = MeasureUnit.Meters;
                viewModel.SaveSettingsCommand.Execute(null);
            }

            var saved = ReadSavedPreferences();
            Assert.Equal(GeometryCollectionStyle.Distance, saved.GeometryCollectionSettings.Style);
            Assert.Equal(15.0, saved.GeometryCollectionSettings.Interval);
            Assert.Equal(6, saved.GeometryCollectionSettings.MaxPdop);
            Assert.Equal(5, saved.GeometryCollectionSettings.NumberOfPointsToAverage);
            // The measure unit is saved at the top level of the preferences, not inside the
            // collection settings.
            Assert.Equal(MeasureUnit.Meters, saved.MeasureUnit);
        }
    
        [Fact]
        public void AboutShowsThatThereIsNoLicenceAndTheProgramVersion()
        {
            // With no activation file there is no licence, so the expiration date and serial
            // number both read "Unknown".
            if (File.Exists(Locations.ActivationFile))
                File.Delete(Locations.ActivationFile);
            var licenseProvider = Runner.NinjectKernel.Get<LicenseProvider<AspectLicense>>();
            using (var form = new AboutForm())
            {
                // Setting View fills the form; the controller is not kept in a variable.
                new AboutController(licenseProvider) { View = form };

                Assert.Equal("Unknown", AboutText(form, "itemTextBoxExpirationDate"));
                Assert.Equal("Unknown", AboutText(form, "textBoxSerialNumber"));
                // The shown version must equal the version of the assembly that holds Runner.
                Assert.Equal(typeof(Runner).Assembly.GetName().Version.ToString(), AboutText(form, "textBoxVersion"));
            }
        }

        [Fact]
        public void AboutScreenClosedFromItsControllerLeavesItWithNoView()
        {
            using (var form = new AboutForm())
            {
                var controller = new AboutController(Runner.NinjectKernel.Get<LicenseProvider<AspectLicense>>()) { View = form };
                // Setting View to null detaches the screen; afterwards the getter must return
                // null.
                controller.View = null;
                Assert.Null(controller.View);
            }
        }

        [Fact]
        public void CollectionSettingsControllerCanBeLeftWithNoView()
        {
            var controller = new CollectionSettingsController { View = null };
            Assert.Null(controller.View);
        }

        private static string AboutText(AboutForm form, string item)
        {
            // Looks up a private instance field of AboutForm by name, casts its value to a Resco
            // Item and returns its Text; if the name is wrong, GetField returns null and the call
            // throws.
            return ((Item)typeof(AboutForm).GetField(item, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form)).Text;
        }
    }
}
