/*
 * Builds a registration number from a fixed token followed by a device identifier computed from
 * the salt, and passes unlock code checks on to ActivationValidator.
 */
using System;

namespace SELVEREN.Common.Licensing
{
    public class UniqueIdRegistrationProvider : IRegistrationProvider
    {
        private readonly string _salt;
        private readonly string _token;

        public UniqueIdRegistrationProvider(string token, string salt)
        {
            if (string.IsNullOrEmpty(token))
            {
                throw new ArgumentNullException("token");
            }

            _token = token;
            _salt = salt;
        }

        #region IRegistrationProvider Members

        public string GetRegistrationNumber()
        {
            // Hyphens are removed from the identifier: token "AB" with identifier "12-34" gives
            // "AB1234".
            return _token + GetUniqueId(_salt).Replace("-", string.Empty);
        }

        public bool IsUnlockCodeValid(string registrationNumber, string unlockCode)
        {
            return ActivationValidator.IsUnlockCodeValid(registrationNumber, unlockCode);
        }

        #endregion

        /// <summary>
        /// A new generator is created on every call; the salt may be null.
        /// </summary>
        private string GetUniqueId(string salt)
        {
            var generator = new WindowsCEIdGenerator();
            return generator.GetUniqueId(salt);
        }
    }
}
