// Stand-in of WPF (PresentationFramework, namespace System.Windows) for test runs under Mono, which has
// no WPF. A window records that it is shown and closed and never renders: Show and ShowDialog raise
// Loaded (so a class handler registered with EventManager sees each window shown), ShowDialog returns
// as soon as the Loaded handlers are done, with the DialogResult they left. There is no native window, so
// SourceInitialized (the native window is made) never comes. Application.LoadComponent
// reads no markup: it gives each named element field of the component a new element of its type,
// named after the field (FindName finds it) and placed right under the component (its parent), so the
// code behind the markup can run.
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;

namespace System.Windows
{
    public enum HorizontalAlignment { Left, Center, Right, Stretch }
    public enum VerticalAlignment { Top, Center, Bottom, Stretch }
    public enum WindowStartupLocation { Manual, CenterScreen, CenterOwner }
    public enum ResizeMode { NoResize, CanMinimize, CanResize, CanResizeWithGrip }
    public enum WindowState { Normal, Minimized, Maximized }
    public enum MessageBoxButton { OK = 0, OKCancel = 1, YesNoCancel = 3, YesNo = 4 }
    public enum MessageBoxImage { None = 0, Hand = 16, Stop = 16, Error = 16, Question = 32, Exclamation = 48, Warning = 48, Asterisk = 64, Information = 64 }
    public enum MessageBoxResult { None = 0, OK = 1, Cancel = 2, Yes = 6, No = 7 }
    [Flags] public enum MessageBoxOptions { None = 0, DefaultDesktopOnly = 0x20000, RightAlign = 0x80000, RtlReading = 0x100000, ServiceNotification = 0x200000 }

    public enum GridUnitType { Auto, Pixel, Star }

    public struct GridLength
    {
        /// <summary>
        /// Unlike WPF, whose GridLength constructor throws ArgumentException for a NaN or infinite
        /// value, this stub takes any double and checks neither the value nor the unit type.
        /// </summary>
        public GridLength(double pixels) : this(pixels, GridUnitType.Pixel) { }
        public GridLength(double value, GridUnitType type) { Value = value; GridUnitType = type; }
        public double Value { get; }
        public GridUnitType GridUnitType { get; }
        public bool IsAuto => GridUnitType == GridUnitType.Auto;
        public bool IsStar => GridUnitType == GridUnitType.Star;
        public static GridLength Auto => new GridLength(1, GridUnitType.Auto);
    }

    public struct Thickness
    {
        public Thickness(double uniformLength) { Left = Top = Right = Bottom = uniformLength; }
        public Thickness(double left, double top, double right, double bottom) { Left = left; Top = top; Right = right; Bottom = bottom; }
        public double Left { get; set; }
        public double Top { get; set; }
        public double Right { get; set; }
        public double Bottom { get; set; }
    }

    public partial class FrameworkElement : UIElement
    {
        public static readonly RoutedEvent LoadedEvent = EventManager.RegisterRoutedEvent("Loaded", RoutingStrategy.Direct, typeof(RoutedEventHandler), typeof(FrameworkElement));
        public static readonly RoutedEvent UnloadedEvent = EventManager.RegisterRoutedEvent("Unloaded", RoutingStrategy.Direct, typeof(RoutedEventHandler), typeof(FrameworkElement));
        private readonly Dictionary<string, object> _names = new Dictionary<string, object>();

        public string Name { get; set; } = "";
        public object DataContext { get; set; }
        public object Tag { get; set; }
        public object ToolTip { get; set; }
        public double Width { get; set; } = double.NaN;
        public double Height { get; set; } = double.NaN;
        public double ActualWidth => RenderSize.Width;
        public double ActualHeight => RenderSize.Height;
        public double MinWidth { get; set; }
        public double MinHeight { get; set; }
        public double MaxWidth { get; set; } = double.PositiveInfinity;
        public double MaxHeight { get; set; } = double.PositiveInfinity;
        public Thickness Margin { get; set; }
        public HorizontalAlignment HorizontalAlignment { get; set; } = HorizontalAlignment.Stretch;
        public VerticalAlignment VerticalAlignment { get; set; } = VerticalAlignment.Stretch;
        public bool UseLayoutRounding { get; set; }
        public bool IsLoaded { get; private set; }

        public event RoutedEventHandler Loaded { add => AddHandler(LoadedEvent, value); remove => RemoveHandler(LoadedEvent, value); }
        public event RoutedEventHandler Unloaded { add => AddHandler(UnloadedEvent, value); remove => RemoveHandler(UnloadedEvent, value); }

        public void RegisterName(string name, object scopedElement) => _names[name] = scopedElement;
        public void UnregisterName(string name) => _names.Remove(name);
        /// <summary>
        /// Only names registered on this very element are found, and an unknown name gives null.
        /// WPF looks the name up in the nearest namescope, which may belong to an ancestor.
        /// </summary>
        public object FindName(string name) => _names.TryGetValue(name, out var element) ? element : null;

        internal void RaiseLoaded()
        {
            if (IsLoaded) return;
            IsLoaded = true;
            RaiseEvent(new RoutedEventArgs(LoadedEvent, this));
        }

        internal void RaiseUnloaded()
        {
            if (!IsLoaded) return;
            IsLoaded = false;
            RaiseEvent(new RoutedEventArgs(UnloadedEvent, this));
        }
    }

    public partial class Window : ContentControl
    {
        private bool _modal, _closed;
        private bool? _dialogResult;

        public Window() { Application.Current?.WindowList.Add(this); }

        public string Title { get; set; } = "";
        public ImageSource Icon { get; set; }
        public Window Owner { get; set; }
        public WindowStartupLocation WindowStartupLocation { get; set; }
        public ResizeMode ResizeMode { get; set; } = ResizeMode.CanResize;
        public SizeToContent SizeToContent { get; set; }
        public WindowState WindowState { get; set; }
        public bool ShowInTaskbar { get; set; } = true;
        public bool Topmost { get; set; }
        public double Left { get; set; }
        public double Top { get; set; }
        public bool IsActive { get; private set; }

        public bool? DialogResult
        {
            get => _dialogResult;
            // WPF throws InvalidOperationException when DialogResult is set on a window not shown
            // with ShowDialog. This stub just stores the value, and closes the window only while
            // ShowDialog is running.
            set { _dialogResult = value; if (_modal) Close(); }
        }

        public event EventHandler SourceInitialized { add { } remove { } }
        public event EventHandler Activated;
        public event EventHandler ContentRendered;
        public event CancelEventHandler Closing;
        public event EventHandler Closed;

        public void Show()
        {
            if (_closed) throw new InvalidOperationException("Cannot show a window that was closed.");
            if (!IsLoaded)
            {
                OnSourceInitialized(EventArgs.Empty);
                RaiseLoaded();
                ContentRendered?.Invoke(this, EventArgs.Empty);
            }
            Activate();
        }

        /// <summary>Shows the window, then ends the dialog at once (there is no user): the result is what the Loaded handlers set.</summary>
        public bool? ShowDialog()
        {
            _modal = true;
            try { Show(); }
            finally { _modal = false; }
            if (!_closed) Close();
            return _dialogResult;
        }

        public bool Activate() { IsActive = true; Activated?.Invoke(this, EventArgs.Empty); return true; }
        public void Hide() => Visibility = Visibility.Hidden;

        public void Close()
        {
            if (_closed) return;
            var args = new CancelEventArgs();
            Closing?.Invoke(this, args);
            if (args.Cancel) return;
            _closed = true;
            Application.Current?.WindowList.RemoveAll(w => ReferenceEquals(w, this));
            RaiseUnloaded();
            Closed?.Invoke(this, EventArgs.Empty);
        }
    }

    public sealed class WindowCollection : ICollection
    {
        private readonly List<Window> _windows;
        internal WindowCollection(List<Window> windows) { _windows = windows; }
        public Window this[int index] => _windows[index];
        public int Count => _windows.Count;
        public bool IsSynchronized => false;
        public object SyncRoot => _windows;
        public void CopyTo(Array array, int index) => ((ICollection)_windows).CopyTo(array, index);
        public void CopyTo(Window[] array, int index) => _windows.CopyTo(array, index);
        public IEnumerator GetEnumerator() => _windows.ToList().GetEnumerator();
    }

    public partial class Application : DispatcherObject
    {
        internal readonly List<Window> WindowList = new List<Window>();

        /// <summary>As with WPF, the "pack" address scheme of the application's resources is known once Application is.</summary>
        static Application()
        {
            if (!UriParser.IsKnownScheme("pack")) UriParser.Register(new GenericUriParser(GenericUriParserOptions.GenericAuthority), "pack", -1);
        }

        public Application()
        {
            if (Current != null) throw new InvalidOperationException("Cannot create more than one System.Windows.Application instance in the same AppDomain.");
            // The application's thread gets its dispatcher, which Dispatcher then finds.
            Dispatcher.CurrentDispatcher.VerifyAccess();
            Current = this;
        }

        public static Application Current { get; private set; }
        public Window MainWindow { get; set; }
        public WindowCollection Windows => new WindowCollection(WindowList);
        public void Shutdown() { foreach (var w in WindowList.ToList()) w.Close(); OnShutdown(); }

        /// <summary>Reads no markup: each null field of an element type gets a new element named after the field (the root's own name, the component).</summary>
        public static void LoadComponent(object component, Uri resourceLocator)
        {
            var root = component as FrameworkElement;
            var flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly;
            // Walks from the component's own type up through its base types. It stops at the first
            // type from this stub's assemblies, so fields of Window, UserControl and the other
            // stub classes are never filled.
            for (var type = component.GetType(); type != null && type.Assembly != typeof(Application).Assembly && type.Assembly != typeof(UIElement).Assembly; type = type.BaseType)
            {
                foreach (var field in type.GetFields(flags))
                {
                    var elementType = field.FieldType;
                    // A field is skipped if it already holds a value, is not a DependencyObject,
                    // is a Window, is abstract or has no parameterless constructor. For example, a
                    // null Button field gets a new Button, while a field of an abstract Panel type
                    // stays null.
                    if (field.GetValue(component) != null || !typeof(DependencyObject).IsAssignableFrom(elementType) || typeof(Window).IsAssignableFrom(elementType)
                        || elementType.IsAbstract || elementType.GetConstructor(Type.EmptyTypes) == null) continue;
                    var accessor = field.GetCustomAttribute<AccessedThroughPropertyAttribute>()?.PropertyName;
                    var name = accessor ?? field.Name;
                    // A name given to the root itself names the component.
                    var element = elementType == component.GetType() ? component : Activator.CreateInstance(elementType);
                    if (element is FrameworkElement fe) fe.Name = name;
                    // When the field carries AccessedThroughPropertyAttribute, the element is
                    // stored through that property's setter if the property can be written, so any
                    // logic in the setter runs. Otherwise the field is written directly.
                    var property = accessor == null ? null : type.GetProperty(accessor, flags);
                    if (property != null && property.CanWrite) property.SetValue(component, element);
                    else field.SetValue(component, element);
                    // If the component is not a FrameworkElement, root is null: no name is
                    // registered and no visual parent is set.
                    root?.RegisterName(name, element);
                    if (element != component && element is Visual visual) visual.VisualParent = root;
                }
            }
            ConnectEvents(component);
            MarkupLoaded?.Invoke(component, resourceLocator);
        }
    }

    /// <summary>The stand-in has no user to answer: every box answers with its default result (None when none is given).</summary>
    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText) => MessageBoxResult.None;
        public static MessageBoxResult Show(string messageBoxText, string caption) => MessageBoxResult.None;
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button) => MessageBoxResult.None;
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon) => MessageBoxResult.None;
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult) => defaultResult;
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult, MessageBoxOptions options) => defaultResult;
        public static MessageBoxResult Show(Window owner, string messageBoxText) => MessageBoxResult.None;
        public static MessageBoxResult Show(Window owner, string messageBoxText, string caption) => MessageBoxResult.None;
        public static MessageBoxResult Show(Window owner, string messageBoxText, string caption, MessageBoxButton button) => MessageBoxResult.None;
        public static MessageBoxResult Show(Window owner, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon) => MessageBoxResult.None;
        public static MessageBoxResult Show(Window owner, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult) => defaultResult;
        public static MessageBoxResult Show(Window owner, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult, MessageBoxOptions options) => defaultResult;
    }
}

namespace System.Windows.Markup
{
    /// <summary>Implemented by code generated from markup whose styles set events.</summary>
    public interface IStyleConnector
    {
        void Connect(int connectionId, object target);
    }
}
