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
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string), typeof(TextBox), new PropertyMetadata(""));
        public string Text { get => (string)GetValue(TextProperty); set => SetValue(TextProperty, value ?? ""); }
        public int MaxLength { get; set; }
    }

    public sealed class PasswordBox : Control
    {
        public string Password { get; set; } = "";
    }

    public class TextBlock : FrameworkElement
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string), typeof(TextBlock), new PropertyMetadata(""));
        public string Text { get => (string)GetValue(TextProperty); set => SetValue(TextProperty, value ?? ""); }
        public FontWeight FontWeight { get; set; } = FontWeights.Normal;
    }

    public class Image : FrameworkElement
    {
        public ImageSource Source { get; set; }
    }

    public class UIElementCollection : IList
    {
        private readonly List<UIElement> _items = new List<UIElement>();
        /// <summary>
        /// Both parents are ignored, so added elements get no visual or logical parent, unlike WPF.
        /// </summary>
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
        /// <summary>
        /// Both setters store nothing, unlike WPF, which keeps Grid.Row and Grid.Column as attached
        /// properties.
        /// </summary>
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

    public delegate void TextChangedEventHandler(object sender, TextChangedEventArgs e);

    public class TextChangedEventArgs : RoutedEventArgs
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
        public static readonly RoutedEvent CheckedEvent = EventManager.RegisterRoutedEvent("Checked", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ToggleButton));
        public static readonly RoutedEvent UncheckedEvent = EventManager.RegisterRoutedEvent("Unchecked", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ToggleButton));
        private bool? _isChecked = false;

        public event RoutedEventHandler Checked { add => AddHandler(CheckedEvent, value); remove => RemoveHandler(CheckedEvent, value); }
        public event RoutedEventHandler Unchecked { add => AddHandler(UncheckedEvent, value); remove => RemoveHandler(UncheckedEvent, value); }

        /// <summary>Setting it raises Checked or Unchecked when it changes.</summary>
        public bool? IsChecked
        {
            get => _isChecked;
            set
            {
                if (_isChecked == value) return;
                _isChecked = value;
                // Setting null raises nothing here, where WPF raises Indeterminate.
                if (value == true) RaiseEvent(new RoutedEventArgs(CheckedEvent, this));
                else if (value == false) RaiseEvent(new RoutedEventArgs(UncheckedEvent, this));
            }
        }
    }

    public abstract class RangeBase : Control
    {
        public double Minimum { get; set; }
        /// <summary>
        /// Maximum is 1 for each range here, ProgressBar and Slider too, where WPF gives them 100
        /// and 10; Value is not kept between Minimum and Maximum, as WPF coerces it.
        /// </summary>
        public double Maximum { get; set; } = 1;
        public double Value { get; set; }
    }

    public abstract class TextBoxBase : Control
    {
        public bool IsReadOnly { get; set; }
        /// <summary>
        /// Handlers are dropped, so TextChanged never reaches them; WPF raises it on each change of
        /// the text.
        /// </summary>
        public event TextChangedEventHandler TextChanged { add { } remove { } }
        /// <summary>Not raised by the stand-in (text set in code is simply held).</summary>
        protected virtual void OnTextChanged(TextChangedEventArgs e) { }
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

namespace System.Windows.Controls
{
    public class HeaderedContentControl : ContentControl
    {
        public object Header { get; set; }
    }

    public class GroupBox : HeaderedContentControl { }

    public class DockPanel : Panel
    {
        /// <summary>
        /// Stores nothing, where WPF keeps the dock side as an attached property.
        /// </summary>
        public static void SetDock(UIElement element, Dock dock) { }
    }

    public enum Dock { Left, Top, Right, Bottom }

    public enum SelectionMode { Single, Multiple, Extended }

    /// <summary>The items of a list: those added, or those of its ItemsSource once one is set.</summary>
    public sealed class ItemCollection : IList
    {
        private readonly List<object> _items = new List<object>();
        internal IEnumerable Source;
        private IList View => Source == null ? (IList)_items : new List<object>(System.Linq.Enumerable.Cast<object>(Source));
        /// <summary>
        /// While a source is set, the index setter, Add, Insert, Remove, RemoveAt and Clear change
        /// the held list unseen, where WPF throws; those items show again once the source is set to
        /// null.
        /// </summary>
        public object this[int index] { get => View[index]; set => _items[index] = value; }
        public int Count => View.Count;
        public int Add(object newItem) { _items.Add(newItem); return _items.Count - 1; }
        public void Clear() => _items.Clear();
        public bool Contains(object containItem) => View.Contains(containItem);
        public int IndexOf(object item) => View.IndexOf(item);
        public void Insert(int insertIndex, object insertItem) => _items.Insert(insertIndex, insertItem);
        public void Remove(object removeItem) => _items.Remove(removeItem);
        public void RemoveAt(int removeIndex) => _items.RemoveAt(removeIndex);
        public bool IsFixedSize => false;
        public bool IsReadOnly => Source != null;
        public bool IsSynchronized => false;
        public object SyncRoot => _items;
        public void CopyTo(Array array, int index) => View.CopyTo(array, index);
        public IEnumerator GetEnumerator() => View.GetEnumerator();
    }

    public class ItemsControl : Control
    {
        public ItemsControl() { Items = new ItemCollection(); }
        public ItemCollection Items { get; }
        public IEnumerable ItemsSource { get => Items.Source; set => Items.Source = value; }
        public string DisplayMemberPath { get; set; }
        public bool HasItems => Items.Count > 0;
    }

    public delegate void SelectionChangedEventHandler(object sender, SelectionChangedEventArgs e);

    public class SelectionChangedEventArgs : RoutedEventArgs
    {
        public SelectionChangedEventArgs(RoutedEvent id, IList removedItems, IList addedItems)
        { RoutedEvent = id; RemovedItems = removedItems; AddedItems = addedItems; }
        public IList RemovedItems { get; }
        public IList AddedItems { get; }
    }

    public class ComboBox : Primitives.Selector
    {
        public bool IsEditable { get; set; }
        public string Text { get; set; } = "";
    }

    public class ListBox : Primitives.Selector
    {
        private readonly List<object> _selected = new List<object>();
        public SelectionMode SelectionMode { get; set; }
        public IList SelectedItems => _selected;
        /// <summary>
        /// Ignores SelectionMode and raises no SelectionChanged, where WPF throws for Single and
        /// raises the event otherwise.
        /// </summary>
        public void SelectAll() { _selected.Clear(); foreach (var i in Items) _selected.Add(i); }
        public void UnselectAll() => _selected.Clear();
    }
}

namespace System.Windows.Controls.Primitives
{
    /// <summary>A list with one selected item (Nothing or one of its items).</summary>
    public abstract class Selector : ItemsControl
    {
        public static readonly RoutedEvent SelectionChangedEvent = EventManager.RegisterRoutedEvent("SelectionChanged", RoutingStrategy.Bubble, typeof(SelectionChangedEventHandler), typeof(Selector));
        private object _selected;

        public event SelectionChangedEventHandler SelectionChanged { add => AddHandler(SelectionChangedEvent, value); remove => RemoveHandler(SelectionChangedEvent, value); }

        public object SelectedItem
        {
            // An item taken out of Items reads as null without any SelectionChanged, where WPF
            // clears the selection and raises the event.
            get => _selected != null && Items.Contains(_selected) ? _selected : null;
            set
            {
                var old = SelectedItem;
                _selected = value != null && Items.Contains(value) ? value : null;
                if (!Equals(old, _selected))
                    RaiseEvent(new SelectionChangedEventArgs(SelectionChangedEvent, old == null ? new object[0] : new[] { old }, _selected == null ? new object[0] : new[] { _selected }));
            }
        }

        public int SelectedIndex
        {
            get => SelectedItem == null ? -1 : Items.IndexOf(SelectedItem);
            set => SelectedItem = value >= 0 && value < Items.Count ? Items[value] : null;
        }

        public string SelectedValuePath { get; set; }

        public object SelectedValue
        {
            get
            {
                var item = SelectedItem;
                if (item == null || string.IsNullOrEmpty(SelectedValuePath)) return item;
                // A dotted path finds no property and gives null, where WPF follows it.
                return item.GetType().GetProperty(SelectedValuePath)?.GetValue(item);
            }
            set
            {
                if (string.IsNullOrEmpty(SelectedValuePath)) { SelectedItem = value; return; }
                foreach (var item in Items)
                    if (Equals(item.GetType().GetProperty(SelectedValuePath)?.GetValue(item), value)) { SelectedItem = item; return; }
                SelectedItem = null;
            }
        }
    }
}

namespace System.Windows.Controls
{
    public struct DataGridLength
    {
        public DataGridLength(double pixels) { Value = pixels; IsAuto = false; }
        public double Value { get; }
        public bool IsAuto { get; private set; }
        public static DataGridLength Auto => new DataGridLength { IsAuto = true };
    }

    public abstract class DataGridColumn : DependencyObject
    {
        public object Header { get; set; }
        public bool IsReadOnly { get; set; }
        public Visibility Visibility { get; set; }
        public DataGridLength Width { get; set; }
    }

    public class DataGridTemplateColumn : DataGridColumn
    {
        public DataTemplate CellTemplate { get; set; }
    }

    /// <summary>A grid of rows: its items and columns, one selected item or several.</summary>
    public class DataGrid : Primitives.Selector
    {
        public System.Collections.ObjectModel.ObservableCollection<DataGridColumn> Columns { get; } = new System.Collections.ObjectModel.ObservableCollection<DataGridColumn>();
        public IList SelectedItems { get; } = new List<object>();
        public bool AutoGenerateColumns { get; set; } = true;
        public bool IsReadOnly { get; set; }
        public bool CanUserAddRows { get; set; } = true;
    }
}

namespace System.Windows
{
    public abstract class FrameworkTemplate { }
    public class DataTemplate : FrameworkTemplate { }
}

namespace System.Windows.Data
{
    public abstract class BindingBase { }

    public class Binding : BindingBase
    {
        public Binding() { }
        public Binding(string path) { Path = new PropertyPath(path); }
        public PropertyPath Path { get; set; }
        public object Source { get; set; }
        public UpdateSourceTrigger UpdateSourceTrigger { get; set; }
    }

    public enum UpdateSourceTrigger { Default, PropertyChanged, LostFocus, Explicit }

    public abstract class BindingExpressionBase { }
}

namespace System.Windows
{
    public sealed class PropertyPath
    {
        public PropertyPath(string path, params object[] pathParameters) { Path = path; }
        public string Path { get; set; }
    }
}

namespace System.Windows.Controls
{
    public class TreeView : ItemsControl
    {
        public object SelectedItem { get; internal set; }
    }

    public class TreeViewItem : HeaderedItemsControl
    {
        /// <summary>
        /// IsExpanded and IsSelected are only held: WPF raises Expanded, Collapsed, Selected and
        /// Unselected and updates the TreeView's SelectedItem, none of which happens here.
        /// </summary>
        public bool IsExpanded { get; set; }
        public bool IsSelected { get; set; }
    }

    public class HeaderedItemsControl : ItemsControl
    {
        public object Header { get; set; }
    }
}

namespace System.Windows.Controls.Primitives
{
    public class Popup : FrameworkElement
    {
        public bool IsOpen { get; set; }
        public bool StaysOpen { get; set; } = true;
        public UIElement Child { get; set; }
        public UIElement PlacementTarget { get; set; }
    }
}
