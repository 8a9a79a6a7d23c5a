// Stand-in for DevExpress WPF controls 12.2 (DevExpress.Xpf.Editors): value editors built around
// one EditValue. Changing EditValue raises EditValueChanging, which may cancel the change, then
// EditValueChanged. Plain controls with no template of their own.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DevExpress.Xpf.Editors
{
    public delegate void EditValueChangedEventHandler(object sender, EditValueChangedEventArgs e);

    public delegate void EditValueChangingEventHandler(object sender, EditValueChangingEventArgs e);

    public class EditValueChangedEventArgs : RoutedEventArgs
    {
        public EditValueChangedEventArgs(object oldValue, object newValue)
        {
            OldValue = oldValue;
            NewValue = newValue;
        }

        public object OldValue { get; private set; }

        public object NewValue { get; private set; }
    }

    public class EditValueChangingEventArgs : EditValueChangedEventArgs
    {
        public EditValueChangingEventArgs(object oldValue, object newValue) : base(oldValue, newValue)
        {
        }

        public bool IsCancel { get; set; }
    }

    /// <summary>
    /// No template here, so editors draw nothing and take no typing; EditValue changes only through
    /// code or bindings, unlike the real editors.
    /// </summary>
    public class BaseEdit : Control
    {
        public static readonly DependencyProperty EditValueProperty =
            DependencyProperty.Register("EditValue", typeof(object), typeof(BaseEdit),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnEditValueChanged, CoerceEditValue));

        public static readonly DependencyProperty IsReadOnlyProperty =
            DependencyProperty.Register("IsReadOnly", typeof(bool), typeof(BaseEdit), new PropertyMetadata(false));

        public event EditValueChangedEventHandler EditValueChanged;

        public event EditValueChangingEventHandler EditValueChanging;

        public object EditValue
        {
            get { return GetValue(EditValueProperty); }
            set { SetValue(EditValueProperty, value); }
        }

        public bool IsReadOnly
        {
            get { return (bool)GetValue(IsReadOnlyProperty); }
            set { SetValue(IsReadOnlyProperty, value); }
        }

        protected virtual void OnEditValueChanged(object oldValue, object newValue)
        {
            var handler = EditValueChanged;
            if (handler != null)
            {
                handler(this, new EditValueChangedEventArgs(oldValue, newValue));
            }
        }

        private static object CoerceEditValue(DependencyObject d, object baseValue)
        {
            var edit = (BaseEdit)d;
            var handler = edit.EditValueChanging;
            var current = edit.EditValue;
            if (handler == null || Equals(current, baseValue))
            {
                return baseValue;
            }

            var args = new EditValueChangingEventArgs(current, baseValue);
            handler(edit, args);
            return args.IsCancel ? current : baseValue;
        }

        private static void OnEditValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((BaseEdit)d).OnEditValueChanged(e.OldValue, e.NewValue);
        }
    }

    /// <summary>A text editor: Text is EditValue shown as a string.</summary>
    public class TextEditBase : BaseEdit
    {
        public static readonly DependencyProperty TextWrappingProperty =
            DependencyProperty.Register("TextWrapping", typeof(TextWrapping), typeof(TextEditBase), new PropertyMetadata(TextWrapping.NoWrap));

        public static readonly DependencyProperty VerticalScrollBarVisibilityProperty =
            DependencyProperty.Register("VerticalScrollBarVisibility", typeof(ScrollBarVisibility), typeof(TextEditBase), new PropertyMetadata(ScrollBarVisibility.Hidden));



        public string Text
        {
            get { return EditValue == null ? string.Empty : Convert.ToString(EditValue); }
            set { EditValue = value; }
        }

        public TextWrapping TextWrapping
        {
            get { return (TextWrapping)GetValue(TextWrappingProperty); }
            set { SetValue(TextWrappingProperty, value); }
        }

        public ScrollBarVisibility VerticalScrollBarVisibility
        {
            get { return (ScrollBarVisibility)GetValue(VerticalScrollBarVisibilityProperty); }
            set { SetValue(VerticalScrollBarVisibilityProperty, value); }
        }


    }

    public class TextEdit : TextEditBase
    {
        /// <summary>
        /// Stored but not displayed here; the real editor shows it while the value is empty.
        /// </summary>
        public static readonly DependencyProperty NullTextProperty =
            DependencyProperty.Register("NullText", typeof(string), typeof(TextEdit), new PropertyMetadata(null));

        /// <summary>The hint shown while the editor holds no value.</summary>
        public string NullText
        {
            get { return (string)GetValue(NullTextProperty); }
            set { SetValue(NullTextProperty, value); }
        }
    }

    /// <summary>A numeric editor: EditValue is a number stepped by Increment.</summary>
    public class SpinEdit : TextEdit
    {
        /// <summary>
        /// IsFloatValue and Increment are only stored here: no spin buttons step the value and
        /// fractions are not blocked, unlike the real SpinEdit.
        /// </summary>
        public bool IsFloatValue { get; set; } = true;

        public decimal Increment { get; set; } = 1m;
    }

    public class DateEdit : TextEdit
    {
    }

    public class ColorEdit : BaseEdit
    {
        public static readonly DependencyProperty ColorProperty =
            DependencyProperty.Register("Color", typeof(Color), typeof(ColorEdit),
                new FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        public Color Color
        {
            get { return (Color)GetValue(ColorProperty); }
            set { SetValue(ColorProperty, value); }
        }
    }

    public class PopupColorEdit : ColorEdit
    {
    }

    /// <summary>A text editor with a list of items to pick from.</summary>
    public class ComboBoxEdit : TextEdit
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register("ItemsSource", typeof(System.Collections.IEnumerable), typeof(ComboBoxEdit), new PropertyMetadata(null));

        /// <summary>
        /// Setting EditValue does not select the matching item, and DisplayMember is only stored,
        /// unlike the real editor, which keeps SelectedItem in step and displays items by
        /// DisplayMember.
        /// </summary>
        public static readonly DependencyProperty SelectedItemProperty =
            DependencyProperty.Register("SelectedItem", typeof(object), typeof(ComboBoxEdit),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((ComboBoxEdit)d).EditValue = e.NewValue));

        public event RoutedEventHandler SelectedIndexChanged;

        public System.Collections.IEnumerable ItemsSource
        {
            get { return (System.Collections.IEnumerable)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        /// <summary>The item picked; picking one makes it the edit value.</summary>
        public object SelectedItem
        {
            get { return GetValue(SelectedItemProperty); }
            set { SetValue(SelectedItemProperty, value); }
        }

        /// <summary>The items' property shown as their text.</summary>
        public string DisplayMember { get; set; }

        protected override void OnEditValueChanged(object oldValue, object newValue)
        {
            base.OnEditValueChanged(oldValue, newValue);
            var handler = SelectedIndexChanged;
            if (handler != null)
            {
                handler(this, new RoutedEventArgs());
            }
        }
    }
}
