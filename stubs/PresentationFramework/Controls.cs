// Stand-in of WPF (PresentationFramework) for test runs under Mono: the further controls the desktop
// program's views name. Like the others they hold what is set on them; a list's selection is its own
// (a list box selects all or none of its items at once).
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace System.Windows.Controls
{
    public delegate void ContextMenuEventHandler(object sender, ContextMenuEventArgs e);

    public sealed class ContextMenuEventArgs : RoutedEventArgs
    {
        private ContextMenuEventArgs() { }
    }

    public class ListView : ListBox { }

    public class TabControl : Selector { }

    public class TabItem : ContentControl
    {
        public object Header { get; set; }
    }

    public class WrapPanel : Panel { }

    public class Canvas : Panel
    {
        public static readonly DependencyProperty LeftProperty = DependencyProperty.RegisterAttached("Left", typeof(double), typeof(Canvas), new PropertyMetadata(double.NaN));
        public static readonly DependencyProperty TopProperty = DependencyProperty.RegisterAttached("Top", typeof(double), typeof(Canvas), new PropertyMetadata(double.NaN));
        public static void SetLeft(UIElement element, double length) => element.SetValue(LeftProperty, length);
        public static void SetTop(UIElement element, double length) => element.SetValue(TopProperty, length);
    }

    public class Decorator : FrameworkElement
    {
        public UIElement Child { get; set; }
    }

    public class Border : Decorator
    {
        public Brush Background { get; set; }
        public Brush BorderBrush { get; set; }
        public Thickness BorderThickness { get; set; }
        public Thickness Padding { get; set; }
    }

    public class ScrollViewer : ContentControl { }

    public class ToolBar : HeaderedItemsControl { }

    public class MenuItem : HeaderedItemsControl
    {
        public ICommand Command { get; set; }
        public object CommandParameter { get; set; }
        public object Icon { get; set; }
    }

    public class ContextMenu : ItemsControl
    {
        public bool IsOpen { get; set; }
        public UIElement PlacementTarget { get; set; }
    }

    public class Separator : Control { }

    public class Slider : RangeBase { }

    public class ControlTemplate : FrameworkTemplate
    {
        public ControlTemplate() { }
        public ControlTemplate(Type targetType) { TargetType = targetType; }
        public Type TargetType { get; set; }
    }

}

namespace System.Windows
{
    public partial class FrameworkElement
    {
        public Controls.ContextMenu ContextMenu { get; set; }
        public event Controls.ContextMenuEventHandler ContextMenuClosing;
        /// <summary>
        /// Does nothing here; WPF raises RequestBringIntoView so that an enclosing scroller can
        /// show the element.
        /// </summary>
        public void BringIntoView() { }

        /// <summary>Takes the bound value from the binding's source once (the stand-in follows no changes).</summary>
        public Data.BindingExpressionBase SetBinding(DependencyProperty dp, Data.BindingBase binding)
        {
            // Only the binding's own Source is read, with the path taken as one property name,
            // where WPF falls back to the DataContext and follows dotted paths; the result is
            // always null, not a binding expression.
            var bound = binding as Data.Binding;
            var property = bound?.Source?.GetType().GetProperty(bound.Path?.Path ?? "");
            var value = property?.GetValue(bound.Source);
            if (value != null && !dp.PropertyType.IsInstanceOfType(value))
                value = dp.PropertyType == typeof(string) ? Convert.ToString(value) : null;
            if (value != null)
                SetValue(dp, value);
            return null;
        }
    }
}

namespace System.Windows.Documents
{
    public abstract class TextElement : FrameworkContentElement { }

    public abstract class Inline : TextElement { }

    public class Run : Inline
    {
        public string Text { get; set; }
    }

    public class Span : Inline { }

    public class Hyperlink : Span
    {
        public static readonly RoutedEvent RequestNavigateEvent = EventManager.RegisterRoutedEvent("RequestNavigate", RoutingStrategy.Bubble, typeof(Navigation.RequestNavigateEventHandler), typeof(Hyperlink));
        public Uri NavigateUri { get; set; }
        /// <summary>
        /// Handlers added here are held by this event alone and are not registered for
        /// RequestNavigateEvent as in WPF.
        /// </summary>
        public event Navigation.RequestNavigateEventHandler RequestNavigate;
    }
}

namespace System.Windows.Navigation
{
    public delegate void RequestNavigateEventHandler(object sender, RequestNavigateEventArgs e);

    public class RequestNavigateEventArgs : RoutedEventArgs
    {
        public RequestNavigateEventArgs(Uri uri, string target) { Uri = uri; Target = target; }
        public Uri Uri { get; private set; }
        public string Target { get; private set; }
    }
}

namespace System.Windows
{
    public class FrameworkContentElement : ContentElement
    {
        public string Name { get; set; } = "";
        public object DataContext { get; set; }
        public object ToolTip { get; set; }
        public object Tag { get; set; }
    }
}
