/*
 * Listens for device power changes on a dedicated thread and reports them through
 * PowerStateChanged. Enable records the current state, opens a native message queue registered for
 * power notifications, and starts a worker that waits on the queue in 500 ms slices. The worker
 * decodes each message's flags into a PowerState and raises the event only when the state differs
 * from CurrentPowerState. Disable sets a shared stop flag and joins the worker for up to three
 * seconds; the worker itself closes the native handles when it exits.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using SELVEREN.Common.Logging;

namespace SELVEREN.Common.Power
{
    /// <summary>
    /// Provides notification for power state change.
    /// </summary>
    public class PowerNotifier
    {
        #region Fields (4)

        /// <summary>
        /// Written by Disable on the caller's thread and read by the worker loop after each wait.
        /// </summary>
        private bool _done;
        private IntPtr _messageQueueHandle;
        private Thread _messageThread;
        private IntPtr _powerNotificationHandle;

        #endregion Fields

        #region Events (1)

        /// <summary>
        /// Raised on the background notification thread, so handlers do not run on the thread that
        /// called Enable.
        /// </summary>
        public event EventHandler<PowerStateChangedEventArgs> PowerStateChanged;

        #endregion Events

        #region Properties (1)

        public PowerState CurrentPowerState { get; private set; }

        #endregion Properties

        #region Methods (5)

        // Public Methods (2) 

        /// <summary>
        /// Enables power notification.
        /// </summary>
        public void Enable()
        {
            // Taking the state first means later notifications are compared against it; the
            // starting state itself is never reported.
            CurrentPowerState = PowerManagement.GetCurrentPowerState();

            _done = false;
            // Handles are created on the calling thread before the worker starts, so the worker's
            // first wait has a valid queue.
            AttachToPowerNotification();

            _messageThread = new Thread(ProcessMessageQueue) { Name = "Power Notification Thread" };
            _messageThread.Start();
        }

        /// <summary>
        /// Disables power notification.
        /// </summary>
        public void Disable()
        {
            _done = true;

            // Join returns as soon as the worker ends; without an earlier Enable there is no
            // thread to wait for.
            if (_messageThread != null)
            {
                // give the thread 3 seconds to close thread and dispose of notifications.
                _messageThread.Join(3000);
            }
        }

        // Private Methods (3) 

        private static PowerState GetPowerState(uint flags)
        {
            flags &= 0x00FF0000; // keep only the power state bits
            // Zero maps to the enum's zero value; any other masked value converts directly, e.g.
            // 0x12010000 becomes 0x00010000.
            var powerState = flags == 0 ? 0 : (PowerState)Enum.ToObject(typeof(PowerState), flags);
            return powerState;
        }

        private void AttachToPowerNotification()
        {
            var options = new MsgQOptions { dwSize = 0, dwFlags = 0, dwMaxMessages = 20, cbMaxMessage = 0x2710, bReadAccess = true };

            // The structure carries its own marshalled size, which is measured from the filled
            // instance.
            options.dwSize = (uint)Marshal.SizeOf(options);
            InteropHelper.FailOnError(_messageQueueHandle = NativeMethods.CreateMsgQueue("AspectPowerNotification", ref options));

            InteropHelper.FailOnError(_powerNotificationHandle = NativeMethods.RequestPowerNotifications(_messageQueueHandle, uint.MaxValue));
        }

        private void DetachFromPowerNotification()
        {
            // Called from the worker's finally; each handle is zeroed after release, so a repeat
            // call only logs an error.
            if (_powerNotificationHandle != IntPtr.Zero)
            {
                NativeMethods.StopPowerNotifications(_powerNotificationHandle);
                ErrorLogger.Debug("Power notification successfully stopped.");
                _powerNotificationHandle = IntPtr.Zero;
            }
            else
            {
                ErrorLogger.Error("Unable to stop power notifications due to an invalid handle.");
            }

            if (_messageQueueHandle != IntPtr.Zero)
            {
                NativeMethods.CloseMsgQueue(_messageQueueHandle);
                ErrorLogger.Debug("Message queue successfully closed");
                _messageQueueHandle = IntPtr.Zero;
            }
            else
            {
                ErrorLogger.Error("Unable to close message queue for power notifications due to invalid handle.");
            }
        }

        private void ProcessMessageQueue()
        {
            // Matches cbMaxMessage in the queue options, so any accepted message fits.
            var buff = new byte[0x2710];

            const uint timeout = 500;

            uint bytesRead = 0;
            uint flags = 0;

            try
            {
                while (!_done)
                {
                    uint waitResult = NativeMethods.WaitForSingleObject(_messageQueueHandle, timeout);
                    // A result of 0 means the queue is signalled; a timeout falls through so the
                    // loop re-tests _done.
                    if (waitResult == 0)
                    {
                        // if successfully waited, should  be able to read info
                        InteropHelper.FailOnError(NativeMethods.ReadMsgQueue(_messageQueueHandle, buff, (uint)buff.Length, ref bytesRead, -1, ref flags));

                        // The 32-bit value at byte offset 4 of the message holds the flags that
                        // GetPowerState masks.
                        uint powerFlags = BitConverter.ToUInt32(buff, 4);

                        PowerState powerState = GetPowerState(powerFlags);

                        // notify if the state has changed.
                        if (powerState != CurrentPowerState)
                        {
                            CurrentPowerState = powerState;
                            RaisePowerStateChanged(powerState);
                        }
                    }
                }
            }
            catch (System.ComponentModel.Win32Exception e)
            {
                // ignore exception if the parent thread has closed it. Accessing a closed handle throws a win32 exception.                
                if (!_done)
                {
                    string message = string.Format("Unexpected failure of power message queue processing: Error Code: {0}; Native Error Code: {1}", e.ErrorCode, e.NativeErrorCode);
                    
                    ErrorLogger.Error(message, e);
                }
            }
            catch (Exception exception)
            {
                if (!_done)
                {
                    ErrorLogger.Error("Unexpected failure of power message queue processing.", exception);
                }
            }
            finally
            {
                DetachFromPowerNotification();
            }
        }

        private void RaisePowerStateChanged(PowerState powerState)
        {
            if (PowerStateChanged != null)
            {
                PowerStateChanged(this, new PowerStateChangedEventArgs(powerState));
                ErrorLogger.DebugFormatted("Power state changed to {0}.", powerState);
            }
        }

        #endregion Methods
    }
}
