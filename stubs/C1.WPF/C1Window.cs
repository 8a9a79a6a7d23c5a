// Stand-in for ComponentOne WPF's C1Window and C1Button (C1.WPF): a plain window and button.
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2008/xaml", "C1.WPF")]
[assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF")]

namespace C1.WPF
{
    public enum C1WindowBehaviors { None = 0, Move = 1, Resize = 2, Minimize = 4, Maximize = 8, Close = 16, All = 31 }

    /// <summary>
    /// A bare content control here: Behaviors and WindowState are stored but move, resize or
    /// minimize nothing, unlike the real window, which acts on them.
    /// </summary>
    public class C1Window : ContentControl
    {
        public static readonly DependencyProperty ShowInTaskBarProperty = DependencyProperty.Register(nameof(ShowInTaskBar), typeof(bool), typeof(C1Window), new PropertyMetadata(true));
        public static readonly DependencyProperty BehaviorsProperty = DependencyProperty.Register(nameof(Behaviors), typeof(C1WindowBehaviors), typeof(C1Window), new PropertyMetadata(C1WindowBehaviors.All));
        public static readonly DependencyProperty CultureProperty = DependencyProperty.Register(nameof(Culture), typeof(CultureInfo), typeof(C1Window), new PropertyMetadata(CultureInfo.CurrentCulture));
        public static readonly DependencyProperty WindowStateProperty = DependencyProperty.Register(nameof(WindowState), typeof(WindowState), typeof(C1Window), new PropertyMetadata(WindowState.Normal));
        public static readonly DependencyProperty ResizeModeProperty = DependencyProperty.Register(nameof(ResizeMode), typeof(ResizeMode), typeof(C1Window), new PropertyMetadata(ResizeMode.CanResize));
        public static readonly DependencyProperty WindowStartupLocationProperty = DependencyProperty.Register(nameof(WindowStartupLocation), typeof(WindowStartupLocation), typeof(C1Window), new PropertyMetadata(WindowStartupLocation.Manual));

        public bool ShowInTaskBar { get => (bool)GetValue(ShowInTaskBarProperty); set => SetValue(ShowInTaskBarProperty, value); }
        public C1WindowBehaviors Behaviors { get => (C1WindowBehaviors)GetValue(BehaviorsProperty); set => SetValue(BehaviorsProperty, value); }
        public CultureInfo Culture { get => (CultureInfo)GetValue(CultureProperty); set => SetValue(CultureProperty, value); }
        public WindowState WindowState { get => (WindowState)GetValue(WindowStateProperty); set => SetValue(WindowStateProperty, value); }
        public ResizeMode ResizeMode { get => (ResizeMode)GetValue(ResizeModeProperty); set => SetValue(ResizeModeProperty, value); }
        public WindowStartupLocation WindowStartupLocation { get => (WindowStartupLocation)GetValue(WindowStartupLocationProperty); set => SetValue(WindowStartupLocationProperty, value); }
    }

    public class C1Button : Button { }
}
