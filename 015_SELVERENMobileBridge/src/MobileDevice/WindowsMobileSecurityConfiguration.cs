using System;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// Determines security configuration on a Windows Mobile device.
    /// </summary>
    public class WindowsMobileSecurityConfiguration
    {
        /// <summary>
        /// The registry key for security policies stored on windows mobile
        /// </summary>
        private const string POLICIES_KEY = @"\Security\Policies\Policies";

        /// <summary>
        /// Resource id for privileges
        /// </summary>
        private const int SECPOLICY_PRIVILEGEDAPPS = 0x101B;

        /// <summary>
        /// Resource id for rapi security setting
        /// </summary>
        private const int SECPOLICY_RAPI = 0x1001;

        /// <summary>
        /// Resource id for running of unsigned applications
        /// </summary>
        private const int SECPOLICY_UNSIGNEDAPPS = 0x1006;

        /// <summary>
        /// Resource id for installing unsigned cabs
        /// </summary>
        private const int SECPOLICY_UNSIGNEDCABS = 0x1005;

        /// <summary>
        /// Resource id for unsigned prompt setting
        /// </summary>
        private const int SECPOLICY_UNSIGNEDPROMPT = 0x101A;

        /// <summary>
        /// Initialize an instance from a <see cref="IMobileDeviceRegistry"/>. This sets the <see cref="WindowsMobileSecurityConfiguration"/>
        /// based on the security configuration stored in the device registry.
        /// </summary>
        /// <param name="registry">An instance of <see cref="IMobileDeviceRegistry"/>.</param>
        public WindowsMobileSecurityConfiguration(IMobileDeviceRegistry registry)
        {
            if (registry == null)
                throw new ArgumentNullException("registry");

            // Each policy falls back to 0 only when the key is absent or unreadable; a missing
            // value reads as -1.
            var rapiSetting = GetPolicySetting(registry, SECPOLICY_RAPI, 0);
            // Enum.ToObject accepts values with no named member, such as -1, without throwing.
            RapiSecurityPolicy = (RapiSecurityPolicy)Enum.ToObject(typeof(RapiSecurityPolicy), rapiSetting);
            var securityModelSetting = GetPolicySetting(registry, SECPOLICY_PRIVILEGEDAPPS, 0);
            SecurityModel =
                (WindowsMobileSecurityModel)Enum.ToObject(typeof(WindowsMobileSecurityModel), securityModelSetting);
            var canRunUnSignedAppsSetting = GetPolicySetting(registry, SECPOLICY_UNSIGNEDAPPS, 0);
            // Only exactly 1 allows unsigned apps; -1 and other values do not.
            CanRunUnsignedApps = canRunUnSignedAppsSetting == 1;
            var canInstallUnsignedCabs = GetPolicySetting(registry, SECPOLICY_UNSIGNEDCABS, 0);
            // Any nonzero value allows unsigned cabs, including -1 for a missing value.
            CanInstallUnsignedCabs = canInstallUnsignedCabs != 0;
            var showUnsignedPromptSetting = GetPolicySetting(registry, SECPOLICY_UNSIGNEDPROMPT, 0);
            // The prompt is shown only when the policy is 0; a missing value (-1) means no prompt.
            ShowUnsignedPrompt = showUnsignedPromptSetting == 0;
        }

        /// <summary>
        /// Initialize an instance.
        /// </summary>
        /// <param name="rapiSecurityPolicy">The <see cref="RapiSecurityPolicy"/> to assign to the <see cref="RapiSecurityPolicy"/> property.</param>
        /// <param name="securityModel">The <see cref="WindowsMobileSecurityModel"/> to assign to the <see cref="SecurityModel"/> property.</param>
        /// <param name="canInstallUnsignedCabs">Value to assign to the <see cref="CanInstallUnsignedCabs"/> property</param>
        /// <param name="canRunUnsigned">Value to assign to the <see cref="CanRunUnsignedApps"/> property.</param>
        /// <param name="showUnsignedPrompt">Value to assign to the <see cref="ShowUnsignedPrompt"/> property.</param>
        public WindowsMobileSecurityConfiguration(RapiSecurityPolicy rapiSecurityPolicy, WindowsMobileSecurityModel securityModel, bool canInstallUnsignedCabs,
                                                  bool canRunUnsigned, bool showUnsignedPrompt)
        {
            RapiSecurityPolicy = rapiSecurityPolicy;
            SecurityModel = securityModel;
            CanInstallUnsignedCabs = canInstallUnsignedCabs;
            CanRunUnsignedApps = canRunUnsigned;
            ShowUnsignedPrompt = showUnsignedPrompt;
        }

        /// <summary>
        /// Gets a value indicating whether this instance can install unsigned CABs.
        /// </summary>
        /// <value><c>true</c> if this instance can install unsigned CABs; otherwise, <c>false</c>.</value>
        public bool CanInstallUnsignedCabs { get; private set; }
        /// <summary>
        /// Gets a value indicating whether this instance can run unsigned applications.
        /// </summary>
        /// <value><c>true</c> if this instance can run unsigned applications; otherwise, <c>false</c>.</value>
        public bool CanRunUnsignedApps { get; private set; }

        /// <summary>
        /// Gets the <see cref="RapiSecurityPolicy"/> from the connected device registry.
        /// </summary>
        public RapiSecurityPolicy RapiSecurityPolicy { get; private set; }
        /// <summary>
        /// Gets the <see cref="WindowsMobileSecurityModel"/> of this instance.
        /// </summary>
        public WindowsMobileSecurityModel SecurityModel { get; private set; }

        public bool ShowUnsignedPrompt { get; private set; }

        #region Registry Helpers

        private static int GetPolicySetting(IMobileDeviceRegistry registry, int policy, int defaultValue)
        {
            if (registry == null)
                throw new ArgumentNullException("registry");
            try
            {
                using (var key = registry.LocalMachine.OpenSubKey(POLICIES_KEY))
                {
                    if (key == null) return defaultValue;
                    // Policy values are named by the id as eight uppercase hex digits, e.g. 0x1001
                    // gives "00001001".
                    var hexPolicyString = policy.ToString("X8");
                    // The cast throws InvalidCastException if the value is not a DWORD, and that
                    // is not caught here.
                    var setting = (int)key.GetValue(hexPolicyString, -1);
                    return setting;
                }
            }
            catch (MobileDeviceRegistryException)
            {
                return defaultValue;
            }
            catch (MobileDeviceException)
            {
                return defaultValue;
            }
        }

        #endregion
    }
}
