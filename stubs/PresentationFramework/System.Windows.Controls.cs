// Stand-in of WPF (PresentationFramework, System.Windows.Controls and Shapes) for test runs under Mono:
// controls hold what is set on them; a button's Click is raised by RaiseEvent(ButtonBase.ClickEvent).
using System.Collections;
using System.Collections.Generic;
using System.Windows.Media;

namespace System.Windows.Controls
{
    public enum Orientation { Horizontal, Vertical }

    public class Control : FrameworkElement
    {
        public Brush Background { get; set; }
        public Brush Foreground { get; set; }
        public Brush BorderBrush { get; set; }
        public Thickness BorderThickness { get; set; }
        public Thickness Padding { get; set; }
        public double FontSize { get; set; } = 12;
        public bool IsTabStop { get; set; } = true;
    }

    public class ContentControl : Control
    {
        public object Content { get; set; }
    }

    public class Label : ContentControl { }

    public class UserControl : ContentControl { }

    public class Button : Primitives.ButtonBase
    {
        public bool IsDefault { get; set; }
        public bool IsCancel { get; set; }
    }

    public class CheckBox : Primitives.ToggleButton { }

    public class RadioButton : Primitives.ToggleButton
    {
        public string GroupName { get; set; }
    }

    public class TextBox : Primitives.TextBoxBase
    {
        public string Text { get; set; } = "";
        public int MaxLength { get; set; }
    }

    public sealed class PasswordBox : Control
    {
        public string Password { get; set; } = "";
    }

    public class TextBlock : FrameworkElement
    {
        public string Text { get; set; } = "";
    }

    public class Image : FrameworkElement
    {
        public ImageSource Source { get; set; }
    }

    public class UIElementCollection : IList
    {
        private readonly List<UIElement> _items = new List<UIElement>();
        public UIElementCollection(UIElement visualParent, FrameworkElement logicalParent) { }
        public virtual UIElement this[int index] { get => _items[index]; set => _items[index] = value; }
        object IList.this[int index] { get => _items[index]; set => _items[index] = (UIElement)value; }
        public virtual int Count => _items.Count;
        public virtual int Add(UIElement element) { _items.Add(element); return _items.Count - 1; }
        int IList.Add(object value) => Add((UIElement)value);
        public virtual void Clear() => _items.Clear();
        public virtual bool Contains(UIElement element) => _items.Contains(element);
        bool IList.Contains(object value) => _items.Contains(value as UIElement);
        public virtual int IndexOf(UIElement element) => _items.IndexOf(element);
        int IList.IndexOf(object value) => _items.IndexOf(value as UIElement);
        public virtual void Insert(int index, UIElement element) => _items.Insert(index, element);
        void IList.Insert(int index, object value) => Insert(index, (UIElement)value);
        public virtual void Remove(UIElement element) => _items.Remove(element);
        void IList.Remove(object value) => _items.Remove(value as UIElement);
        public virtual void RemoveAt(int index) => _items.RemoveAt(index);
        public bool IsFixedSize => false;
        public bool IsReadOnly => false;
        public virtual bool IsSynchronized => false;
        public virtual object SyncRoot => _items;
        public virtual void CopyTo(Array array, int index) => ((ICollection)_items).CopyTo(array, index);
        public virtual IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public abstract class Panel : FrameworkElement
    {
        protected Panel() { Children = new UIElementCollection(this, this); }
        public UIElementCollection Children { get; }
        public Brush Background { get; set; }
    }

    public class Grid : Panel
    {
        public static void SetRow(UIElement element, int value) { }
        public static void SetColumn(UIElement element, int value) { }
    }

    public class StackPanel : Panel
    {
        public Orientation Orientation { get; set; } = Orientation.Vertical;
    }

    public class ProgressBar : Primitives.RangeBase
    {
        public bool IsIndeterminate { get; set; }
        public Orientation Orientation { get; set; } = Orientation.Horizontal;
    }

    public sealed class TextChangedEventArgs : RoutedEventArgs
    {
        private TextChangedEventArgs() { }
    }
}

namespace System.Windows.Controls.Primitives
{
    public abstract class ButtonBase : ContentControl
    {
        public static readonly RoutedEvent ClickEvent = EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ButtonBase));
        public event RoutedEventHandler Click { add => AddHandler(ClickEvent, value); remove => RemoveHandler(ClickEvent, value); }
    }

    public class ToggleButton : ButtonBase
    {
        public bool? IsChecked { get; set; } = false;
    }

    public abstract class RangeBase : Control
    {
        public double Minimum { get; set; }
        public double Maximum { get; set; } = 1;
        public double Value { get; set; }
    }

    public abstract class TextBoxBase : Control
    {
        public bool IsReadOnly { get; set; }
    }
}

namespace System.Windows.Shapes
{
    public abstract class Shape : FrameworkElement
    {
        public Brush Stroke { get; set; }
        public Brush Fill { get; set; }
        public double StrokeThickness { get; set; } = 1;
        public DoubleCollection StrokeDashArray { get; set; }
    }

    public sealed class Ellipse : Shape { }
}
