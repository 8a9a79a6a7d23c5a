using MVCSharpCF.Core.Views;
using Preferences=SELVEREN.Aspect.Preferences;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface ICollectionSettingsView : IUserNotifiable, IView
    {
        ///<summary>
        /// Closes the view.
        ///</summary>  
        void Close();

        /// <summary>
        /// Loads the settings into the view.
        /// </summary>
        /// <param name="preferences">The preferences list of settings.</param>
        void LoadSettings(Preferences preferences);

        /// <summary>
        /// Gets the user defined geometry collection style.
        /// </summary>
        GeometryCollectionStyle GeometryCollectionStyle { get; }

        /// <summary>
        /// Gets the user defined geometry collection interval.
        /// </summary>
        double GeometryCollectionInterval { get; }

        /// <summary>
        /// Gets the user defined maximum PDOP.
        /// </summary>
        int MaxPdop { get; }

        /// <summary>
        /// Gets the user defined  number of points to average.
        /// </summary>
        int NumberOfPointsToAverage { get; }

        /// <summary>
        /// Gets the user defined measurement units.
        /// </summary>
        MeasureUnit MeasureUnit { get; }
    }
}
