// Stand-in for input helpers of the control vendor's core library (C1.WPF.Core).
using System;
using System.Windows;
using System.Windows.Input;

namespace C1.WPF.Core
{
    /// <summary>State of the modifier keys.</summary>
    public static class KeyboardUtil
    {
        public static bool Ctrl => (Keyboard.Modifiers & ModifierKeys.Control) != 0;
        public static bool Shift => (Keyboard.Modifiers & ModifierKeys.Shift) != 0;
    }

    /// <summary>
    /// Turns mouse presses and releases on an element into taps: a tap is a press and a release
    /// on the element; a second press within the double-click time is a double tap.
    /// </summary>
    public class C1TapHelper
    {
        private readonly UIElement _element;
        private MouseButton? _pressed;

        /// <param name="element">Element to watch.</param>
        /// <param name="handleRightButton">Right-button taps are raised too, marked IsRightTapped.</param>
        /// <param name="handledEventsToo">Presses already handled by an inner element count as well.</param>
        /// <param name="detectDoubleTap">A second press within the double-click time raises DoubleTapped.</param>
        public C1TapHelper(UIElement element, bool handleRightButton, bool handledEventsToo, bool detectDoubleTap)
        {
            _element = element;
            HandleRightButton = handleRightButton;
            DetectDoubleTap = detectDoubleTap;
            _element.AddHandler(UIElement.MouseDownEvent, new MouseButtonEventHandler(OnMouseDown), handledEventsToo);
            _element.AddHandler(UIElement.MouseUpEvent, new MouseButtonEventHandler(OnMouseUp), handledEventsToo);
        }

        public bool HandleRightButton { get; }
        public bool DetectDoubleTap { get; }

        public event EventHandler<C1TappedEventArgs> Tapped;
        public event EventHandler<C1TappedEventArgs> DoubleTapped;

        /// <summary>Stops watching the element.</summary>
        public void FinalizeHelper()
        {
            _element.RemoveHandler(UIElement.MouseDownEvent, new MouseButtonEventHandler(OnMouseDown));
            _element.RemoveHandler(UIElement.MouseUpEvent, new MouseButtonEventHandler(OnMouseUp));
        }

        private bool Watches(MouseButton button)
        {
            return button == MouseButton.Left || (HandleRightButton && button == MouseButton.Right);
        }

        private void OnMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (!Watches(e.ChangedButton))
            {
                return;
            }
            _pressed = e.ChangedButton;
            if (DetectDoubleTap && e.ChangedButton == MouseButton.Left && e.ClickCount == 2)
            {
                DoubleTapped?.Invoke(_element, Args(e));
            }
        }

        private void OnMouseUp(object sender, MouseButtonEventArgs e)
        {
            if (_pressed != e.ChangedButton)
            {
                return;
            }
            _pressed = null;
            Tapped?.Invoke(_element, Args(e));
        }

        private static C1TappedEventArgs Args(MouseButtonEventArgs e)
        {
            return new C1TappedEventArgs
            {
                OriginalSource = e.OriginalSource,
                OriginalEventArgs = e,
                IsShiftPressed = KeyboardUtil.Shift,
                IsCtrlPressed = KeyboardUtil.Ctrl,
                IsRightTapped = e.ChangedButton == MouseButton.Right
            };
        }
    }
}
