using System;

namespace SELVEREN.Common.Power
{
    public class PowerStateChangedEventArgs : EventArgs
    {
        public PowerStateChangedEventArgs(PowerState powerState)
        {
            // The state is fixed at construction, since the setter is private.
            PowerState = powerState;
        }

        public PowerState PowerState { get; private set; }
    }
}
