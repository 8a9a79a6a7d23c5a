// Stand-in of WPF (PresentationCore) for test runs under Mono: what the desktop program's controls
// use besides the rest of this stand-in.
namespace System.Windows
{
    public class UIPropertyMetadata : PropertyMetadata
    {
        public UIPropertyMetadata() { }
        public UIPropertyMetadata(object defaultValue) : base(defaultValue) { }
        public UIPropertyMetadata(PropertyChangedCallback propertyChangedCallback) : base(propertyChangedCallback) { }
        public UIPropertyMetadata(object defaultValue, PropertyChangedCallback propertyChangedCallback) : base(defaultValue, propertyChangedCallback) { }
        public UIPropertyMetadata(object defaultValue, PropertyChangedCallback propertyChangedCallback, CoerceValueCallback coerceValueCallback)
            : base(defaultValue, propertyChangedCallback, coerceValueCallback) { }
    }
}

namespace System.Windows.Input
{
    /// <summary>Asking for the commands' states to be read again tells RequerySuggested's handlers at once.</summary>
    public sealed class CommandManager
    {
        private CommandManager() { }

        public static event EventHandler RequerySuggested;

        public static void InvalidateRequerySuggested()
        {
            RequerySuggested?.Invoke(null, EventArgs.Empty);
        }
    }
}

namespace System.Windows
{
    public interface IInputElement
    {
    }

    public class ContentElement : DependencyObject, IInputElement
    {
    }
}

namespace System.Windows.Input
{
    /// <summary>Keeps the element each scope gives the focus to.</summary>
    public static class FocusManager
    {
        public static readonly DependencyProperty FocusedElementProperty = DependencyProperty.RegisterAttached("FocusedElement", typeof(IInputElement), typeof(FocusManager), new PropertyMetadata(null));
        public static void SetFocusedElement(DependencyObject element, IInputElement value) => element.SetValue(FocusedElementProperty, value);
        public static IInputElement GetFocusedElement(DependencyObject element) => (IInputElement)element.GetValue(FocusedElementProperty);
    }
}

namespace System.Windows
{
    /// <summary>A font's weight by its OpenType number; the stand-in draws no text.</summary>
    public struct FontWeight
    {
        private readonly int _weight;
        private FontWeight(int weight) { _weight = weight; }
        public static FontWeight FromOpenTypeWeight(int weight) => new FontWeight(weight);
        public int ToOpenTypeWeight() => _weight == 0 ? 400 : _weight;
    }

    public static class FontWeights
    {
        public static FontWeight Normal => FontWeight.FromOpenTypeWeight(400);
        public static FontWeight Bold => FontWeight.FromOpenTypeWeight(700);
    }
}
