using System;

namespace SELVEREN.MobileBridge.Rapi
{
    /// <summary>
    /// Raised when a package install begins; PromptUser tells that the device asks the user to
    /// accept an unsigned package.
    /// </summary>
    public class InstallationStartedEventArgs : EventArgs
    {
        public string DisplayName { get; set; }
        public short ProgressStep { get; set; }
        public bool PromptUser { get; set; }
    }
}
