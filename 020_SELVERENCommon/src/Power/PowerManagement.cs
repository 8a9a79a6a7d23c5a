/*
 * Static wrappers over native power-management calls, each of which absorbs its own failures: the
 * state query returns Unknown, and the other two log the exception and return normally.
 */
using System;
using System.Text;

namespace SELVEREN.Common.Power {
    public static class PowerManagement {
        public static PowerState GetCurrentPowerState() {
            try {
                var flags = new StringBuilder(1024);
                uint state;

                InteropHelper.FailOnError((int) NativeMethods.GetSystemPowerState(flags, (uint) flags.Capacity, out state));

                // Keeps only bits 16–23 of the state. Enum.ToObject does not validate, so a masked
                // value that no PowerState member matches becomes an undefined enum value, not
                // Unknown.
                state &= 0x00ff0000;

                var powerState = (PowerState) Enum.ToObject(typeof (PowerState), state);

                return powerState;
            }
            catch (Exception) {
                return PowerState.Unknown;
            }
        }

        public static void ResetIdleTimer() {
            try {
                NativeMethods.SystemIdleTimerReset();
                // If the first reset throws, this second reset is skipped and only the error is
                // logged.
                NativeMethods.SHIdleTimerReset();
            }
            catch (Exception ex) {
                Logging.ErrorLogger.Error(ex.Message, ex);
            }
        }

        public static void SetBacklightOn() {
            try {
                // D0 is the fully-on device power state; the requirement is set on the named
                // backlight device.
                NativeMethods.SetPowerRequirement("BKL1:", DevicePowerState.D0, 1, null, 0);
            }
            catch (Exception ex) {
                Logging.ErrorLogger.Error(ex.Message, ex);
            }
        }
    }
}
