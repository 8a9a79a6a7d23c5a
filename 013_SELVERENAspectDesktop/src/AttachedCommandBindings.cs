/*
 * Lets markup hand an element a CommandBindingCollection through an attached property. The change
 * callback copies that collection into the element's own CommandBindings, replacing the bindings
 * it held before.
 */
using System.Windows;
using System.Windows.Input;

namespace SELVEREN.Aspect.Desktop
{
    public class AttachedCommandBindings
    {
        /// <summary>
        /// The default is null, so nothing is copied until a collection is assigned.
        /// </summary>
        public static DependencyProperty CommandBindingsProperty =
            DependencyProperty.RegisterAttached(
                "CommandBindings",
                typeof(CommandBindingCollection),
                typeof(AttachedCommandBindings),
                new PropertyMetadata(null, OnCommandBindingsChanged));

        public static void SetCommandBindings(UIElement element, CommandBindingCollection value)
        {
            if (element != null)
            {
                element.SetValue(CommandBindingsProperty, value);
            }
        }

        public static CommandBindingCollection GetCommandBindings(UIElement element)
        {
            // Returns the collection last assigned through this property, not the element's live
            // CommandBindings. A null element gives null.
            return element == null ? null : (CommandBindingCollection)element.GetValue(CommandBindingsProperty);
        }

        /// <summary>
        /// Targets that are not a UIElement are ignored, because only UIElement exposes
        /// CommandBindings here.
        /// </summary>
        private static void OnCommandBindingsChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            UIElement element = sender as UIElement;
            if (element == null)
            {
                return;
            }

            // Assigning null leaves the element's current bindings in place.
            CommandBindingCollection commandBindingCollection = e.NewValue as CommandBindingCollection;
            if (commandBindingCollection != null)
            {
                // The bindings are cleared before AddRange, so a reassignment replaces them
                // instead of adding to them.
                element.CommandBindings.Clear();
                element.CommandBindings.AddRange(commandBindingCollection);
            }
        }
    }
}
