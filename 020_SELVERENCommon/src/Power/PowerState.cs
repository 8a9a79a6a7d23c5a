namespace SELVEREN.Common.Power
{
    /// <summary>
    /// PowerState
    /// </summary>
    public enum PowerState : uint
    {
        /// <summary>
        /// States are separate bits in the upper word so they can be combined; All covers bits 16
        /// through 23.
        /// </summary>
        Unknown = 0,
        On = (0x00010000),
        Off = (0x00020000),
        Critical = (0x00040000),
        Boot = (0x00080000),
        Idle = (0x00100000),
        Suspend = (0x00200000),
        Unattended = (0x00400000),
        Reset = (0x00800000),
        All = (0x00FF0000),
        // The name the handheld program uses for the device being on.
        BackLightOn = On
    }
}
