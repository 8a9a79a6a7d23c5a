/*
 * Event data carrying a display name and a short progress step value.
 */
using System;

namespace SELVEREN.MobileBridge.Rapi
{
    public class InstallationCompleteEventArgs : EventArgs
    {
        public string DisplayName { get; set; }
        public short ProgressStep { get; set; }
    }
}
