using System;

namespace SELVEREN.MobileBridge.Rapi
{
    /// <summary>
    /// Raised when a copy to the device has finished, carrying the item name and a progress step.
    /// </summary>
    public class CopyCompleteEventArgs : EventArgs
    {
        public string DisplayName { get; set; }
        public short ProgressStep { get; set; }
    }
}
