// Stand-in for the desktop GIS host SDK's dialogs, worker thread, progressors and drag-and-drop:
// the message box hands on to WPF's; QueuedTask runs work one item at a time, in order, on a worker (inline when
// already there); a drop handler receives what is dropped.
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

namespace ArcGIS.Desktop.Framework.Dialogs
{
    public static class MessageBox
    {
        /// <summary>Host's part: the user's answer to a question (text, buttons); when not set, WPF's message box answers.</summary>
        public static Func<string, MessageBoxButton, MessageBoxResult> Answer { get; set; }

        public static MessageBoxResult Show(string text) => Show(null, text);
        public static MessageBoxResult Show(string text, string caption) => Show(null, text, caption);
        public static MessageBoxResult Show(string text, string caption, MessageBoxButton button) => Show(null, text, caption, button);
        public static MessageBoxResult Show(string text, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult = MessageBoxResult.None)
            => Show(null, text, caption, button, icon, defaultResult);
        public static MessageBoxResult Show(Window owner, string text, string caption = "", MessageBoxButton button = MessageBoxButton.OK, MessageBoxImage icon = MessageBoxImage.None, MessageBoxResult defaultResult = MessageBoxResult.None)
        {
            if (Answer != null) return Answer(text, button);
            return owner == null ? System.Windows.MessageBox.Show(text, caption, button, icon, defaultResult) : System.Windows.MessageBox.Show(owner, text, caption, button, icon, defaultResult);
        }
    }
}

namespace ArcGIS.Desktop.Framework.Threading.Tasks
{
    public abstract class Progressor
    {
        public string Message { get; set; }
        public string Status { get; set; }
        public uint Value { get; set; }
        public uint Max { get; set; }
    }

    public class CancelableProgressor : Progressor
    {
        public static CancelableProgressor None { get; } = new CancelableProgressor(CancellationToken.None);
        internal CancelableProgressor(CancellationToken token) { CancellationToken = token; }
        public CancellationToken CancellationToken { get; }
    }

    public class ProgressorSource
    {
        public ProgressorSource(string message = "", bool delayedShow = false) { Progressor = new CancelableProgressor(CancellationToken.None) { Message = message }; }
        public ProgressorSource(Action<Progressor> callback, bool delayedShow = false) : this("") { }
        public Progressor Progressor { get; }
        public string Message { get => Progressor.Message; set => Progressor.Message = value; }
        public uint Max { get => Progressor.Max; set => Progressor.Max = value; }
        public uint Value { get => Progressor.Value; set => Progressor.Value = value; }
    }

    public class CancelableProgressorSource
    {
        private readonly CancellationTokenSource _cts = new CancellationTokenSource();
        public CancelableProgressorSource(string message = "", string cancelMessage = "", bool delayedShow = false)
        { Progressor = new CancelableProgressor(_cts.Token) { Message = message }; }
        public CancelableProgressor Progressor { get; }
        public CancellationToken CancellationTokenSource => _cts.Token;
        public void Cancel() => _cts.Cancel();
    }

    /// <summary>The host's worker: one queued item runs at a time; a call made on the worker runs inline.</summary>
    public static class QueuedTask
    {
        private static readonly object Gate = new object();
        private static Task _last = Task.CompletedTask;
        [ThreadStatic] private static bool _onWorker;

        public static bool OnWorker => _onWorker;
        public static bool OnGUI => Application.Current?.Dispatcher.CheckAccess() ?? false;

        public static Task Run(Action action, Progressor progressor = null) => Run<object>(() => { action(); return null; }, progressor);

        public static Task<T> Run<T>(Func<T> function, Progressor progressor = null)
        {
            if (_onWorker)
            {
                try { return Task.FromResult(function()); }
                catch (Exception ex) { return Task.FromException<T>(ex); }
            }
            // Each item starts after the one queued before it, in the order they were queued.
            lock (Gate)
            {
                var task = _last.ContinueWith(_ =>
                {
                    _onWorker = true;
                    try { return function(); }
                    finally { _onWorker = false; }
                }, CancellationToken.None, TaskContinuationOptions.None, TaskScheduler.Default);
                _last = task;
                return task;
            }
        }

        // A Visual Basic Sub lambda may bind to these two and return no task: that work is then done.
        public static Task Run(Func<Task> function, Progressor progressor = null) => Run<Task>(() => function() ?? Task.CompletedTask, progressor).Unwrap();

        public static Task<T> Run<T>(Func<Task<T>> function, Progressor progressor = null) => Run<Task<T>>(() => function() ?? Task.FromResult(default(T)), progressor).Unwrap();
    }
}

namespace ArcGIS.Desktop.Framework.DragDrop
{
    /// <summary>One thing dropped (a file's path for files dragged from the desktop).</summary>
    public class DropDataItem
    {
        public object Data { get; set; }
    }

    public class DropInfo
    {
        public object Data { get; set; }
        public IList<DropDataItem> Items { get; set; } = new List<DropDataItem>();
        public DragDropEffects Effects { get; set; }
        public bool Handled { get; set; }
        public UIElement VisualTarget { get; set; }
        public Point Position { get; set; }
    }

    public abstract class DropHandlerBase
    {
        public virtual void OnDragOver(DropInfo dropInfo) { }
        public virtual void OnDrop(DropInfo dropInfo) { }
    }
}

namespace ArcGIS.Desktop.Framework.Events
{
    public class PropertyChangedEventArgs : EventArgs { }
}

namespace ArcGIS.Desktop.Framework.Themes
{
    /// <summary>Resource keys of the host's theme (WPF styles come from the host).</summary>
    public static class ThemeKeys { }
}

namespace ArcGIS.Desktop.Internal.Framework.Controls
{
    internal static class InternalControls { }
}

namespace ArcGIS.Desktop.Internal.Core
{
    public static class WpfUtil
    {
        /// <summary>First descendant of the given type in the visual tree, depth first.</summary>
        public static T GetChildOfType<T>(DependencyObject parent) where T : DependencyObject
        {
            if (parent == null) return null;
            for (int i = 0; i < System.Windows.Media.VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                var child = System.Windows.Media.VisualTreeHelper.GetChild(parent, i);
                var found = child as T ?? GetChildOfType<T>(child);
                if (found != null) return found;
            }
            return null;
        }
    }
}
