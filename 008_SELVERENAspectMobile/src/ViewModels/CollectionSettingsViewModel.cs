/*
 * Holds editable copies of the geometry collection settings and the measure unit from a
 * Preferences object, and exposes them as bindable properties that raise change notifications. The
 * constructor loads the values and raises Interval, MaxPdop and NumberOfPointsToAverage to at
 * least 1. The save command writes the current values back into the same Preferences instance,
 * serializes it as XML to the preferences path, and closes the form.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Common.Serialization;
using SELVEREN.MvvmLight.CF.Extra.Binding;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    /// <summary>
    /// Geometry collection preferences.
    /// </summary>
    public class CollectionSettingsViewModel : BindingFormViewModel
    {
        /// <summary>
        /// Saving updates this same instance in place, so any other code holding it sees the saved
        /// values.
        /// </summary>
        private readonly Preferences _preferences;
        private GeometryCollectionStyle _currentCollectionMode;
        private MeasureUnit _currentMeasureUnit;
        private double _interval;
        private int _maxPdop;
        private int _numberOfPointsToAverage;
        private GalaSoft.MvvmLight.Command.ICommand _saveSettingsCommand;
        private GalaSoft.MvvmLight.Command.ICommand _showFieldGuideCommand;

        public CollectionSettingsViewModel(Preferences preferences)
        {
            _preferences = preferences;
            MaxPdop = _preferences.GeometryCollectionSettings.MaxPdop;
            NumberOfPointsToAverage = _preferences.GeometryCollectionSettings.NumberOfPointsToAverage;
            CurrentCollectionMode = _preferences.GeometryCollectionSettings.Style;
            Interval = _preferences.GeometryCollectionSettings.Interval;
            // Clamping happens after loading, so an out-of-range stored value is corrected here.
            // For example, a stored Interval of 0.5 becomes 1, and because the setter is used, a
            // change notification is raised. A clamped value is persisted only if the user saves.
            if (Interval < 1)
            {
                Interval = 1;
            }
            if (MaxPdop < 1)
            {
                MaxPdop = 1;
            }
            if (NumberOfPointsToAverage < 1)
            {
                NumberOfPointsToAverage = 1;
            }
            CurrentMeasureUnit = _preferences.MeasureUnit;
        }

        public GeometryCollectionStyle CurrentCollectionMode
        {
            get { return _currentCollectionMode; }
            set
            {
                _currentCollectionMode = value;
                RaisePropertyChanged("CurrentCollectionMode");
            }
        }

        public MeasureUnit CurrentMeasureUnit
        {
            get { return _currentMeasureUnit; }
            set
            {
                _currentMeasureUnit = value;
                RaisePropertyChanged("CurrentMeasureUnit");
            }
        }

        public double Interval
        {
            get { return _interval; }
            set
            {
                _interval = value;
                RaisePropertyChanged("Interval");
            }
        }

        public int MaxPdop
        {
            get { return _maxPdop; }
            set
            {
                _maxPdop = value;
                RaisePropertyChanged("MaxPdop");
            }
        }

        public int NumberOfPointsToAverage
        {
            get { return _numberOfPointsToAverage; }
            set
            {
                _numberOfPointsToAverage = value;
                RaisePropertyChanged("NumberOfPointsToAverage");
            }
        }

        public GalaSoft.MvvmLight.Command.ICommand SaveSettingsCommand
        {
            get
            {
                // The command is created on first access and the same instance is returned
                // afterwards, so bindings always see one command object.
                return _saveSettingsCommand ?? (_saveSettingsCommand = new RelayCommand(SaveSettings));
            }
        }

        public GalaSoft.MvvmLight.Command.ICommand ShowFieldGuideCommand
        {
            get { return _showFieldGuideCommand ?? (_showFieldGuideCommand = new RelayCommand(Runner.OpenFieldGuide)); }
        }

        private void SaveSettings()
        {
            // Focus moves to the parent form before any property is read back. The null check lets
            // the command run when no form is attached.
            if (ParentForm != null)
                ParentForm.Focus();

            var settingsSerializer = new XmlSerializer<Preferences>();
            // The properties are copied rather than the original settings, so clamped or edited
            // values are the ones that get serialized.
            _preferences.GeometryCollectionSettings.MaxPdop = MaxPdop;
            _preferences.GeometryCollectionSettings.NumberOfPointsToAverage = NumberOfPointsToAverage;
            _preferences.GeometryCollectionSettings.Style = CurrentCollectionMode;
            _preferences.GeometryCollectionSettings.Interval = Interval;
            _preferences.MeasureUnit = CurrentMeasureUnit;
            _preferences.Serialize(settingsSerializer, Locations.PreferencesPath);

            // Closing comes last, after serialization has returned.
            CloseForm();
        }
    }
}
