/*
 * Supplies a registration number built from a fixed token and a device id read over the JSRapi
 * link, and checks unlock codes against it. The id is requested only while the device is available
 * and JSRapi reports itself available; otherwise the number is just the token.
 */
using System;
using SELVEREN.Common.Licensing;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.MobileBridge.Rapi;

namespace SELVEREN.MobileBridge.Licensing
{
    public class WindowsMobileRegistrationProvider : IRegistrationProvider
    {
        private readonly JSRapi _jsRapi;
        private readonly string _salt;
        private readonly string _token;
        private readonly IWindowsMobileDevice _windowsMobileDevice;

        /// <summary>
        /// Requires a non-empty token, a device and a JSRapi instance; the salt is passed to
        /// GetDeviceId as given.
        /// </summary>
        public WindowsMobileRegistrationProvider(string token, string salt, IWindowsMobileDevice windowsMobileDevice, JSRapi jsRapi)
        {
            if (string.IsNullOrEmpty(token))
            {
                throw new ArgumentNullException("token");
            }

            if (string.IsNullOrEmpty(token))
            {
                throw new ArgumentNullException("token");
            }

            if (windowsMobileDevice == null)
            {
                throw new ArgumentNullException("windowsMobileDevice");
            }

            if (jsRapi == null)
            {
                throw new ArgumentNullException("jsRapi");
            }

            _token = token;
            _salt = salt;
            _windowsMobileDevice = windowsMobileDevice;
            _jsRapi = jsRapi;
        }

        #region IRegistrationProvider Members

        public string GetRegistrationNumber()
        {
            // Hyphens are removed from the id: token AB with id 12-34-56 gives AB123456, and with
            // no id available the result is AB.
            return _token + GetUniqueId(_salt).Replace("-", string.Empty);
        }

        public bool IsUnlockCodeValid(string registrationNumber, string unlockCode)
        {
            // Delegates to the static validator; no device, token or other instance state is used
            // here.
            return ActivationValidator.IsUnlockCodeValid(registrationNumber, unlockCode);
        }

        #endregion

        /// <summary>
        /// Gets the unique ID of the device.
        /// </summary>
        /// <param name="salt">The salt value to inject into the device id calulation alg.</param>
        /// <returns></returns>
        private string GetUniqueId(string salt)
        {
            // Return the unique device id
            if (_windowsMobileDevice.DeviceAvailable)
            {
                if (_jsRapi.IsAvailable())
                {
                    return _jsRapi.GetDeviceId(salt);
                }
            }

            return string.Empty;
        }
    }
}
