using System;
using SELVEREN.Common.Licensing;

namespace SELVEREN.Aspect.Desktop.Licensing
{
    /// <summary>
    /// The registration number of this computer: the token followed by the desktop id with its
    /// dashes removed, 16 characters for a four-character token.
    /// </summary>
    public class DesktopRegistrationProvider : IRegistrationProvider
    {
        private readonly DesktopIdGenerator _generator;
        private readonly string _salt;
        private readonly string _token;

        public DesktopRegistrationProvider(string token, string salt)
        {
            if (string.IsNullOrEmpty(token))
            {
                throw new ArgumentNullException("token");
            }

            _token = token;
            _salt = salt;
            _generator = new DesktopIdGenerator();
        }

        public string GetRegistrationNumber()
        {
            return _token + _generator.GetUniqueId(_salt).Replace("-", string.Empty);
        }

        public bool IsUnlockCodeValid(string registrationNumber, string unlockCode)
        {
            return ActivationValidator.IsUnlockCodeValid(registrationNumber, unlockCode);
        }
    }
}
