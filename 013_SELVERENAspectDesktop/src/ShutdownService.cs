using System;
using System.Threading;
using System.Windows;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;

namespace SELVEREN.Aspect.Desktop
{
    public class ShutdownService
    {
        public static void ForceShutdown()
        {
            // Listeners get the shutdown notice before the dispatcher shuts down, so they can
            // still react. Invoke blocks the caller until Shutdown has run on the UI thread.
            Messenger.Default.Send(new NotificationMessage(Notifications.NotifyShutdown));
            Application.Current.Dispatcher.Invoke(new Action(() => { Application.Current.Shutdown(); }));
        }

        public static void ForceShutdown(string message)
        {
            var okMessage = new DialogMessage(message, null)
            {
                Button = MessageBoxButton.OK
            };

            // The message is sent before shutdown so listeners can show it to the user first.
            Messenger.Default.Send(okMessage, Notifications.NotifyUser);
            Messenger.Default.Send(new NotificationMessage(Notifications.NotifyShutdown));
            Application.Current.Dispatcher.Invoke(new Action(() => { Application.Current.Shutdown(); }));
        }

        //Input to the method is OR and output is OR as well. The approach of ORING the input from all sources 
        //is to ensure shut down
        public static void RequestShutdown()
        {
            // Shutdown happens here only when ShutdownCanProceed returns true, meaning no
            // listener asked to abort.
            if (ShutdownCanProceed())
            {
                Messenger.Default.Send(new NotificationMessage(Notifications.NotifyShutdown));

                Application.Current.Dispatcher.Invoke(new Action(() => { Application.Current.Shutdown(); }));
            }
        }

        public static bool ShutdownCanProceed()
        {
            bool shouldAbort = false;
            Messenger.Default.Send(new NotificationMessageAction<bool>(Notifications.ConfirmShutdown,
                                                                       abort => { shouldAbort |= abort; }));
            return !shouldAbort;
        }

        /// <summary>
        /// Perform a finalizing shutdown.
        /// </summary>
        private void StartShutdown()
        {
            ThreadStart shutdownThreadStart = () =>
                                                  {
                                                      // Shutdown is queued with BeginInvoke, so the new
                                                      // thread returns right away and does not wait for
                                                      // it.
                                                      Application.Current.Dispatcher.BeginInvoke(
                                                          new Action(() => { Application.Current.Shutdown(); }));

                                                  };
            var shutdownThread = new Thread(shutdownThreadStart);
            shutdownThread.Start();
        }
    }
}
