/*
 * Binds a TouchCheckBox's three check states to a nullable boolean property, both ways: Checked is
 * true, Unchecked is false and Indeterminate is null. The extension builds delegates to attach and
 * detach a CheckedChanged handler and to read and write the state. It wraps them with the binding
 * mode in an EventToPropertyBindingTarget and returns what BindingForm.BindToForm makes of that
 * target, the form and the property name.
 */
namespace Resco.Controls.CommonControls
{
    using System;
    using System.Windows.Forms;
    using SELVEREN.MvvmLight.CF.Extra.Binding;

    public static class CommonControlsExtensions
    {
        public static PropertyBinding<bool?> BindToValue(this TouchCheckBox touchCheckBox,
                                                         BindingForm form, BindingMode bindingMode, string property)
        {
            if (touchCheckBox == null) throw new ArgumentNullException("touchCheckBox");

            // func to subscribe to the check state changed event
            Func<Action<bool?>, EventHandler> subscribe = action => (sender, args) =>
            {
                switch (touchCheckBox.CheckState)
                {
                    case CheckState.Checked:
                        action(true);
                        break;

                    case CheckState.Indeterminate:
                        action(null);
                        break;

                    case CheckState.Unchecked:
                        action(false);
                        break;

                    default:
                        return;
                }
            };

            // action to subscribe to the checked changed event
            Action<EventHandler> subscriber = h => touchCheckBox.CheckedChanged += h;

            // action to unsubscribe from the checked changed event
            Action<EventHandler> unsubscriber = h => touchCheckBox.CheckedChanged -= h;

            // func to get the nullable boolean value of the check state
            Func<bool?> getValue = () =>
            {
                // Uses the same mapping as the handler above, but an unknown state reads as null,
                // the same as Indeterminate.
                switch (touchCheckBox.CheckState)
                {
                    case CheckState.Indeterminate:
                        return null;

                    case CheckState.Unchecked:
                        return false;

                    case CheckState.Checked:
                        return true;

                    default:
                        return null;
                }
            };

            // action to set the value of the check state
            Action<bool?> setValue = value =>
            {
                // Null maps to Indeterminate rather than Unchecked, so writing null and reading
                // back through getValue yields null again.
                if (!value.HasValue)
                {
                    touchCheckBox.CheckState = CheckState.Indeterminate;
                    return;
                }
                touchCheckBox.CheckState = value.Value ? CheckState.Checked : CheckState.Unchecked;
            };

            var target = new EventToPropertyBindingTarget<EventHandler, bool?>(subscribe, subscriber,
                                                                               unsubscriber, getValue, setValue,
                                                                               bindingMode);

            return BindingForm.BindToForm(form, target, property);
        }
    }
}
