// Stand-in for event argument types of the control vendor's core library (C1.WPF.Core).
using System;
using System.Windows;
using System.Windows.Input;

namespace C1.WPF.Core
{
    /// <summary>Old and new value of a changed property.</summary>
    public class PropertyChangedEventArgs<T> : EventArgs
    {
        public T OldValue { get; set; }
        public T NewValue { get; set; }
    }

    /// <summary>Old and new value of a property about to change; a handler may cancel the change.</summary>
    public class PropertyChangingEventArgs<T> : EventArgs
    {
        public T OldValue { get; set; }
        public T NewValue { get; set; }
        public bool Cancel { get; set; }
    }

    /// <summary>Event data naming the element the event is about.</summary>
    public class SourcedEventArgs : EventArgs
    {
        public object Source { get; set; }
    }

    /// <summary>A container and the item it was prepared for or cleared of.</summary>
    public class ItemPreparedEventArgs : EventArgs
    {
        public ItemPreparedEventArgs(DependencyObject element, object item)
        {
            Element = element;
            Item = item;
        }

        public DependencyObject Element { get; }
        public object Item { get; }
    }

    /// <summary>A tap (mouse click or touch) on an element.</summary>
    public class C1TappedEventArgs : EventArgs
    {
        public object OriginalSource { get; set; }
        public RoutedEventArgs OriginalEventArgs { get; set; }
        public bool IsShiftPressed { get; set; }
        public bool IsCtrlPressed { get; set; }
        public bool IsRightTapped { get; set; }
    }

    /// <summary>A key press; Handled is the original event's.</summary>
    public class C1KeyEventArgs : EventArgs
    {
        public C1KeyEventArgs(KeyEventArgs e)
        {
            OriginalEventArgs = e;
        }

        public KeyEventArgs OriginalEventArgs { get; }
        public Key Key => OriginalEventArgs.Key == Key.System ? OriginalEventArgs.SystemKey : OriginalEventArgs.Key;
        public bool IsShiftPressed => (OriginalEventArgs.KeyboardDevice.Modifiers & ModifierKeys.Shift) != 0;
        public bool IsCtrlPressed => (OriginalEventArgs.KeyboardDevice.Modifiers & ModifierKeys.Control) != 0;

        public bool Handled
        {
            get { return OriginalEventArgs.Handled; }
            set { OriginalEventArgs.Handled = value; }
        }
    }
}
