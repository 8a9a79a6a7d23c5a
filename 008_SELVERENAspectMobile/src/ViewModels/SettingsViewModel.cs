/*
 * Lists the GPS, geometry collection and About settings choices and opens a modal form for the
 * chosen one. The selected list item's Name is matched against private constants to pick which
 * form to open. Each open method shows a wait cursor while the form and its view model are being
 * prepared. The cursor is reset just before the blocking ShowDialog call. The form is then
 * disposed after the dialog returns.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Ninject;
using Ninject.Parameters;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Mobile.Views;
using SELVEREN.Common.Licensing;
using SELVEREN.MvvmLight.CF.Extra;
using SELVEREN.MvvmLight.CF.Extra.Binding;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    public class SettingsViewModel : BindingFormViewModel
    {
        #region "Help Options"

        private ICommand _showFieldGuideCommand;
        
        public ICommand ShowFieldGuideCommand
        {
            get
            {
                // Created on first access and cached, so every binding receives the same command
                // instance.
                return _showFieldGuideCommand ?? (_showFieldGuideCommand = new RelayCommand(Runner.OpenFieldGuide));
            }
        }

        #endregion

        #region "Settings Options"

        private ICommand _selectSettingCommand;
        private IList<SimpleListItem> _settingOptions;

        public SettingsViewModel()
        {
            // Each item uses the same constant for both arguments, because SelectSetting switches
            // on Name. Changing a constant's text changes both the label and the match together.
            SettingOptions = new List<SimpleListItem>
                {
                    new SimpleListItem(Gps, Gps),
                    new SimpleListItem(Geometry, Geometry),
                    new SimpleListItem(About, About)
                };
        }

        public IList<SimpleListItem> SettingOptions
        {
            get { return _settingOptions; }
            private set
            {
                _settingOptions = value;
                RaisePropertyChanged("SettingOptions");
            }
        }

        public ICommand SelectSettingCommand
        {
            get
            {
                return _selectSettingCommand ??
                       (_selectSettingCommand = new RelayCommand<SimpleListItem>(SelectSetting));
            }
        }

        /// <summary>
        /// the view model constant for Gps
        /// </summary>
        private const string Gps = "GPS";

        /// <summary>
        /// the view model constant for geometry
        /// </summary>
        private const string Geometry = "Geometry Collection";

        /// <summary>
        /// the view model constant for about
        /// </summary>
        private const string About = "About";


        private void SelectSetting(SimpleListItem settingOption)
        {
            // A name that matches none of the constants does nothing. A null item throws when Name
            // is read.
            switch (settingOption.Name)
            {
                case Gps:
                    OpenGpsSettingsScreen();
                    break;
                case Geometry:
                    OpenCollectionSettingsScreen();
                    break;
                case About:
                    OpenAboutScreen();
                    break;
            }
        }

        public void OpenGpsSettingsScreen()
        {
            using (var waitCursor = new WaitCursor())
            {
                waitCursor.Enable();
                // Owner is set to ParentForm so the dialog stays with the settings screen. The
                // using block disposes the form once ShowDialog returns.
                using (var gpsSettingsForm = new GpsSettingsForm {Owner = ParentForm})
                {
                    gpsSettingsForm.ViewModel = ViewModelLocator.GpsSettings;

                    // The cursor is turned off before ShowDialog, which blocks until the dialog
                    // closes. Otherwise the wait cursor would stay up for the whole time the
                    // dialog is open.
                    waitCursor.Disable();

                    gpsSettingsForm.ShowDialog();
                }
            }
        }

        public void OpenCollectionSettingsScreen()
        {
            using (var waitCursor = GetWaitCursor())
            {
                waitCursor.Enable();
                using (var collectionSettingsForm = new CollectionSettingsForm {Owner = ParentForm})
                {
                    collectionSettingsForm.ViewModel = ViewModelLocator.CollectionSettings;

                    waitCursor.Disable();

                    collectionSettingsForm.ShowDialog();
                }
            }
        }

        #endregion

        #region "Settings Form Events"

        public void OpenAboutScreen()
        {
            // Declared outside the try so that the finally block can dispose whatever was created,
            // even if the controller constructor throws.
            AboutForm screen = null;
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                screen = new AboutForm {Owner = ParentForm};
                
                // The license provider is resolved from the Ninject kernel, and the new form is
                // assigned as the controller's view before the dialog is shown.
                var controller = new AboutController(Runner.NinjectKernel.Get<LicenseProvider<AspectLicense>>());
                controller.View = screen;

                Cursor.Current = Cursors.Default;

                screen.ShowDialog();
            }
            finally
            {
                if (screen != null)
                {
                    screen.Dispose();
                }
                
                // The cursor is reset again here so it returns to default even when construction
                // throws before the earlier reset runs.
                Cursor.Current = Cursors.Default;
            }
        }

        #endregion
    }
}
