using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface IAboutView : IUserNotifiable, IView
    {
        /// <summary>
        /// Closes the view.
        /// </summary>
        void Close();

        /// <summary>
        /// Sets the serial number of the device.
        /// </summary>
        /// <param name="serialNumber">The device serial number.</param>
        void SetSerialNumber(string serialNumber);

        /// <summary>
        /// Sets the version information of the program.
        /// </summary>
        /// <param name="version">The version information.</param>
        void SetVersion(string version);

        /// <summary>
        /// Sets the license expiration date.
        /// </summary>
        /// <param name="expiration">The license expiration date.</param>
        void SetExpiration(string expiration);
    }
}
