// Stand-in of WPF (PresentationFramework) for test runs under Mono: what the desktop program's start
// and pages use. The application raises Startup when its startup handler is run and Exit when it
// shuts down; a frame shows the page it is sent to (its content) and keeps no journal.
using System.Windows.Navigation;
using System.Windows.Threading;

namespace System.Windows
{
    /// <summary>Keyed resources; as in WPF, a key not held gives null.</summary>
    public class ResourceDictionary
    {
        private readonly Collections.Generic.Dictionary<object, object> _items = new Collections.Generic.Dictionary<object, object>();

        public object this[object key]
        {
            get { object value; return _items.TryGetValue(key, out value) ? value : null; }
            set { _items[key] = value; }
        }
    }

    public partial class Application
    {
        public event StartupEventHandler Startup;
        public event ExitEventHandler Exit;
        public event DispatcherUnhandledExceptionEventHandler DispatcherUnhandledException;

        public Uri StartupUri { get; set; }

        /// <summary>The application's resources; no markup is read, so it holds only what code adds.</summary>
        public ResourceDictionary Resources { get; set; } = new ResourceDictionary();

        /// <summary>
        /// Told of each component whose markup is loaded, with the markup's address: a test run
        /// that reads the markup itself sets here what it gives (a view's data context).
        /// </summary>
        internal static Action<object, Uri> MarkupLoaded;

        private void OnShutdown()
        {
            Exit?.Invoke(this, new ExitEventArgs(0));
        }

        /// <summary>
        /// Wires the handlers the markup names, as reading it would: the markup's connection ids
        /// follow its elements in order, as its named fields do, so each id is tried with the next
        /// named element, then with the root. An id no such element fits (an unnamed element's) is
        /// skipped.
        /// </summary>
        private static void ConnectEvents(object component)
        {
            var connector = component as System.Windows.Markup.IComponentConnector;
            if (connector == null) return;
            var flags = System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.DeclaredOnly;
            var named = new System.Collections.Generic.List<object>();
            for (var type = component.GetType(); type != null && type.Assembly != typeof(Application).Assembly && type.Assembly != typeof(UIElement).Assembly; type = type.BaseType)
                foreach (var field in type.GetFields(flags))
                    if (typeof(DependencyObject).IsAssignableFrom(field.FieldType) && field.GetValue(component) != null)
                        named.Add(field.GetValue(component));
            var next = 0;
            try
            {
                for (var id = 1; id <= named.Count + 64; id++)
                {
                    if (next < named.Count && TryConnect(connector, id, named[next])) next++;
                    else TryConnect(connector, id, component);
                }
            }
            catch (Exception ex) when (ex is MissingMemberException || ex is TypeLoadException)
            {
                // The markup names an element or event this stand-in lacks: none of its handlers are wired.
            }
        }

        private static bool TryConnect(System.Windows.Markup.IComponentConnector connector, int id, object target)
        {
            try { connector.Connect(id, target); return true; }
            catch (InvalidCastException) { return false; }
        }
    }

    [Flags]
    public enum FrameworkPropertyMetadataOptions
    {
        None = 0, AffectsMeasure = 1, AffectsArrange = 2, AffectsParentMeasure = 4, AffectsParentArrange = 8, AffectsRender = 16,
        Inherits = 32, OverridesInheritanceBehavior = 64, NotDataBindable = 128, BindsTwoWayByDefault = 256, Journal = 1024,
        SubPropertiesDoNotAffectRender = 2048,
    }

    /// <summary>Keeps the options; the values and callbacks work as the property system of WindowsBase runs them.</summary>
    public class FrameworkPropertyMetadata : UIPropertyMetadata
    {
        public FrameworkPropertyMetadata() { }
        public FrameworkPropertyMetadata(object defaultValue) : base(defaultValue) { }
        public FrameworkPropertyMetadata(PropertyChangedCallback propertyChangedCallback) : base(propertyChangedCallback) { }
        public FrameworkPropertyMetadata(object defaultValue, PropertyChangedCallback propertyChangedCallback) : base(defaultValue, propertyChangedCallback) { }
        public FrameworkPropertyMetadata(object defaultValue, FrameworkPropertyMetadataOptions flags) : base(defaultValue) { Options = flags; }
        public FrameworkPropertyMetadata(object defaultValue, FrameworkPropertyMetadataOptions flags, PropertyChangedCallback propertyChangedCallback)
            : base(defaultValue, propertyChangedCallback) { Options = flags; }
        public FrameworkPropertyMetadata(object defaultValue, FrameworkPropertyMetadataOptions flags, PropertyChangedCallback propertyChangedCallback, CoerceValueCallback coerceValueCallback)
            : base(defaultValue, propertyChangedCallback, coerceValueCallback) { Options = flags; }

        internal FrameworkPropertyMetadataOptions Options { get; private set; }
        public bool BindsTwoWayByDefault => (Options & FrameworkPropertyMetadataOptions.BindsTwoWayByDefault) != 0;
    }

    public delegate void SizeChangedEventHandler(object sender, SizeChangedEventArgs e);

    public class SizeChangedEventArgs : RoutedEventArgs
    {
    }

    public partial class FrameworkElement
    {
        /// <summary>Never raised: nothing is laid out.</summary>
        public event SizeChangedEventHandler SizeChanged;

        public Windows.Input.Cursor Cursor { get; set; }
    }

    public partial class Window
    {
        /// <summary>Never raised: a window stays where it is.</summary>
        public event EventHandler LocationChanged;

        /// <summary>Called as the window is first shown; the SourceInitialized event's handlers (which reach for the native window) are not.</summary>
        protected virtual void OnSourceInitialized(EventArgs e)
        {
        }
    }
}

namespace System.Windows.Interop
{
    /// <summary>A window's handle: a number of its own for each window, as user32's stand-in keeps placements by handle.</summary>
    public sealed class WindowInteropHelper
    {
        private static readonly System.Runtime.CompilerServices.ConditionalWeakTable<Window, object> Handles = new System.Runtime.CompilerServices.ConditionalWeakTable<Window, object>();
        private static int _next = 0x10000;
        private readonly Window _window;

        public WindowInteropHelper(Window window) { _window = window; }

        public IntPtr Handle => (IntPtr)Handles.GetValue(_window, w => new IntPtr(System.Threading.Interlocked.Increment(ref _next)));
        public IntPtr Owner { get; set; }
    }
}

namespace System.Windows.Controls
{
    public class Page : FrameworkElement
    {
        public string Title { get; set; }
        public object Content { get; set; }
    }

    public class Frame : ContentControl
    {
        public Frame() { NavigationService = new NavigationService(this); }

        public event NavigatedEventHandler Navigated;

        public NavigationService NavigationService { get; private set; }

        public NavigationUIVisibility NavigationUIVisibility { get; set; }

        /// <summary>Shows the page at once (no journal) and raises Navigated.</summary>
        public bool Navigate(object content)
        {
            Content = content;
            Navigated?.Invoke(this, new NavigationEventArgs(content));
            return true;
        }
    }
}

namespace System.Windows.Navigation
{
    public enum NavigationUIVisibility { Automatic, Visible, Hidden }

    public delegate void NavigatedEventHandler(object sender, NavigationEventArgs e);

    public class NavigationEventArgs : EventArgs
    {
        internal NavigationEventArgs(object content) { Content = content; }
        public object Content { get; private set; }
    }

    public sealed class NavigationService
    {
        private readonly Controls.Frame _frame;
        internal NavigationService(Controls.Frame frame) { _frame = frame; }
        public object Content => _frame.Content;
        public JournalEntry RemoveBackEntry() => null;
    }

    public class JournalEntry : DependencyObject
    {
    }
}
