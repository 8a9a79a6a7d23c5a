// Stand-in of WPF (PresentationCore, namespace System.Windows) for test runs under Mono, which has no
// WPF: elements hold what is set on them and never render. Routed events call the handlers added to
// an element and the class handlers registered for its type, class handlers first.
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Input;
using System.Windows.Media;

namespace System.Windows
{
    public enum Visibility { Visible, Hidden, Collapsed }
    // Here, as WPF's reference assemblies put it (callers look for it in PresentationCore).
    public enum SizeToContent { Manual, Width, Height, WidthAndHeight }

    [Flags] public enum DragDropEffects { None = 0, Copy = 1, Move = 2, Link = 4, Scroll = int.MinValue, All = Copy | Move | Scroll }

    public enum RoutingStrategy { Tunnel, Bubble, Direct }

    public sealed class RoutedEvent
    {
        internal RoutedEvent(string name, RoutingStrategy routingStrategy, Type handlerType, Type ownerType)
        { Name = name; RoutingStrategy = routingStrategy; HandlerType = handlerType; OwnerType = ownerType; }
        public string Name { get; }
        public RoutingStrategy RoutingStrategy { get; }
        public Type HandlerType { get; }
        public Type OwnerType { get; }
        public override string ToString() => Name;
    }

    public delegate void RoutedEventHandler(object sender, RoutedEventArgs e);

    public class RoutedEventArgs : EventArgs
    {
        public RoutedEventArgs() { }
        public RoutedEventArgs(RoutedEvent routedEvent) { RoutedEvent = routedEvent; }
        public RoutedEventArgs(RoutedEvent routedEvent, object source) { RoutedEvent = routedEvent; Source = source; OriginalSource = source; }
        public RoutedEvent RoutedEvent { get; set; }
        public bool Handled { get; set; }
        public object Source { get; set; }
        public object OriginalSource { get; private set; }
        internal void SetOriginalSource(object source) { if (OriginalSource == null) OriginalSource = source; if (Source == null) Source = source; }
    }

    public static class EventManager
    {
        private static readonly List<Tuple<Type, RoutedEvent, Delegate>> ClassHandlers = new List<Tuple<Type, RoutedEvent, Delegate>>();

        /// <summary>
        /// No duplicate check is made here; WPF throws if the same name is registered twice for one
        /// owner type.
        /// </summary>
        public static RoutedEvent RegisterRoutedEvent(string name, RoutingStrategy routingStrategy, Type handlerType, Type ownerType)
            => new RoutedEvent(name, routingStrategy, handlerType, ownerType);

        public static void RegisterClassHandler(Type classType, RoutedEvent routedEvent, Delegate handler) => RegisterClassHandler(classType, routedEvent, handler, false);

        /// <summary>
        /// handledEventsToo is ignored, and RaiseEvent calls class handlers even when Handled is
        /// already set.
        /// </summary>
        public static void RegisterClassHandler(Type classType, RoutedEvent routedEvent, Delegate handler, bool handledEventsToo)
        { lock (ClassHandlers) ClassHandlers.Add(Tuple.Create(classType, routedEvent, handler)); }

        /// <summary>
        /// Matches handlers registered for the type itself or any of its base types or interfaces,
        /// in registration order.
        /// </summary>
        internal static Delegate[] GetClassHandlers(Type type, RoutedEvent routedEvent)
        { lock (ClassHandlers) return ClassHandlers.Where(h => h.Item2 == routedEvent && h.Item1.IsAssignableFrom(type)).Select(h => h.Item3).ToArray(); }

        internal static void Invoke(Delegate handler, object sender, RoutedEventArgs e)
        {
            // Rethrows the handler's own exception with its stack trace instead of reflection's
            // TargetInvocationException wrapper.
            try { handler.DynamicInvoke(sender, e); }
            catch (TargetInvocationException ex) { System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw(); }
        }
    }

    public class UIElement : Visual
    {
        private readonly Dictionary<RoutedEvent, List<Delegate>> _handlers = new Dictionary<RoutedEvent, List<Delegate>>();

        public Visibility Visibility { get; set; }
        public bool IsEnabled { get; set; } = true;
        public bool IsHitTestVisible { get; set; } = true;
        public bool AllowDrop { get; set; }
        public double Opacity { get; set; } = 1;
        public Transform RenderTransform { get; set; }
        public Point RenderTransformOrigin { get; set; }
        public Media.Effects.Effect Effect { get; set; }
        public Size RenderSize { get; set; }
        public void InvalidateVisual() { }
        /// <summary>
        /// Moves no focus and raises no GotFocus event; it only reports IsEnabled.
        /// </summary>
        public bool Focus() => IsEnabled;
        public bool MoveFocus(TraversalRequest request) => false;

        public static readonly RoutedEvent GotFocusEvent = EventManager.RegisterRoutedEvent("GotFocus", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(UIElement));
        public static readonly RoutedEvent LostFocusEvent = EventManager.RegisterRoutedEvent("LostFocus", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(UIElement));
        public event RoutedEventHandler GotFocus { add => AddHandler(GotFocusEvent, value); remove => RemoveHandler(GotFocusEvent, value); }
        public event RoutedEventHandler LostFocus { add => AddHandler(LostFocusEvent, value); remove => RemoveHandler(LostFocusEvent, value); }
        public static readonly RoutedEvent PreviewKeyUpEvent = EventManager.RegisterRoutedEvent("PreviewKeyUp", RoutingStrategy.Tunnel, typeof(Input.KeyEventHandler), typeof(UIElement));
        public event Input.KeyEventHandler PreviewKeyUp { add => AddHandler(PreviewKeyUpEvent, value); remove => RemoveHandler(PreviewKeyUpEvent, value); }

        public void AddHandler(RoutedEvent routedEvent, Delegate handler) => AddHandler(routedEvent, handler, false);

        public void AddHandler(RoutedEvent routedEvent, Delegate handler, bool handledEventsToo)
        {
            if (!_handlers.TryGetValue(routedEvent, out var list)) _handlers[routedEvent] = list = new List<Delegate>();
            list.Add(handler);
        }

        public void RemoveHandler(RoutedEvent routedEvent, Delegate handler)
        {
            if (_handlers.TryGetValue(routedEvent, out var list)) list.Remove(handler);
        }

        /// <summary>
        /// No routing happens here: tunnel and bubble events reach only this element, and Handled
        /// stops no later handler. The list is copied so a handler may remove itself while the
        /// event is being raised.
        /// </summary>
        public void RaiseEvent(RoutedEventArgs e)
        {
            e.SetOriginalSource(this);
            foreach (var handler in EventManager.GetClassHandlers(GetType(), e.RoutedEvent)) EventManager.Invoke(handler, this, e);
            if (_handlers.TryGetValue(e.RoutedEvent, out var list))
                foreach (var handler in list.ToArray()) EventManager.Invoke(handler, this, e);
        }
    }

    public struct Duration
    {
        public Duration(TimeSpan timeSpan) { TimeSpan = timeSpan; }
        public TimeSpan TimeSpan { get; }
        /// <summary>
        /// Always true here; WPF gives false for Automatic and Forever.
        /// </summary>
        public bool HasTimeSpan => true;
    }

    public class DataObjectEventArgs : RoutedEventArgs
    {
        internal DataObjectEventArgs() { }
        public bool CommandCancelled { get; private set; }
        public void CancelCommand() => CommandCancelled = true;
    }

    public sealed class DataObjectPastingEventArgs : DataObjectEventArgs
    {
        private DataObjectPastingEventArgs() { }
    }

    public delegate void DataObjectPastingEventHandler(object sender, DataObjectPastingEventArgs e);

    /// <summary>Clipboard data; the stand-in has no clipboard, so paste handlers are kept but never called.</summary>
    public sealed class DataObject
    {
        /// <summary>
        /// The handler is not stored; WPF adds it as a routed-event handler on the element.
        /// </summary>
        public static void AddPastingHandler(DependencyObject element, DataObjectPastingEventHandler handler) { }
        public static void RemovePastingHandler(DependencyObject element, DataObjectPastingEventHandler handler) { }
    }
}
