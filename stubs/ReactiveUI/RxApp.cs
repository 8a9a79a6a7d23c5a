// Stand-in for ReactiveUI 4's RxApp.DeferredScheduler, which the served ReactiveUI no longer has:
// the scheduler that runs work on the UI thread, handed on to System.Reactive's DispatcherScheduler.
using System.Reactive.Concurrency;
using System.Windows.Threading;

namespace ReactiveUI
{
    public static class RxApp
    {
        private static IScheduler _deferredScheduler;

        /// <summary>The dispatcher of the thread that first asks for it (the UI thread), unless set.</summary>
        public static IScheduler DeferredScheduler
        {
            get { return _deferredScheduler ?? (_deferredScheduler = new DispatcherScheduler(Dispatcher.CurrentDispatcher)); }
            set { _deferredScheduler = value; }
        }
    }
}
