/*
 * Connects the collection settings view to the Preferences object resolved from Runner's kernel.
 */
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Common.Serialization;
using MVCSharpCF.Core;
using MVCSharpCF.Core.Attributes;
using Ninject;
using Ninject.Parameters;

namespace SELVEREN.Aspect.Mobile.UI.Controllers
{
    public class CollectionSettingsController : ControllerBase<ICollectionSettingsView>
    {
        public override ICollectionSettingsView View
        {
            get { return base.View; }
            set
            {
                base.View = value;

                // Assigning a view wires it back to this controller and fills it from the current
                // preferences. Assigning null does neither.
                if (base.View != null)
                {
                    base.View.Controller = this;
                    var prefs = Runner.NinjectKernel.Get<Preferences>();

                    View.LoadSettings(prefs);
                }
            }
        }

        public void CancelSettingsForm()
        {
            View.Close();
        }

        public void SaveCollectionSettings()
        {
            // Copies the view's values onto the resolved Preferences object in place, then writes
            // that whole object to the preferences file. Any other holder of the same instance
            // therefore sees the new values.
            var prefs = Runner.NinjectKernel.Get<Preferences>();
            var serializer = new XmlSerializer<Preferences>();

            prefs.GeometryCollectionSettings.MaxPdop = View.MaxPdop;
            prefs.GeometryCollectionSettings.NumberOfPointsToAverage = View.NumberOfPointsToAverage;
            prefs.GeometryCollectionSettings.Style = View.GeometryCollectionStyle;
            prefs.GeometryCollectionSettings.Interval = View.GeometryCollectionInterval;
            prefs.MeasureUnit = View.MeasureUnit;

            prefs.Serialize(serializer, Locations.PreferencesPath);
        }
    }
}
