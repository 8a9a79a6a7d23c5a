/*
 * Extension methods that bind Resco DetailView items (combo box, check box, numeric and text box)
 * to a property through a BindingForm. Most methods build an EventToPropertyBindingTarget from
 * five delegates: a factory that wraps a value callback in a Changed handler, a pair that attaches
 * and detaches such a handler on the control's Changed event, and a getter and setter that convert
 * between the control's own state and the bound type. The target is handed to form.BindToForm, and
 * the PropertyBinding it returns goes back to the caller. Shorter overloads forward to fuller ones
 * with a null owner or with validation turned off.
 */
using System;
using System.Windows.Forms;
using SELVEREN.MvvmLight.CF.Extra.Binding;

namespace Resco.Controls.DetailView
{
    public static class DetailViewExtensions
    {
        /// <summary>
        /// Unlike the other methods, no BindingMode is taken: a OneWayPropertyBindingTarget is
        /// built on the combo box member named by target, and the form does the rest of the wiring.
        /// </summary>
        public static PropertyBinding<object> BindProperty(this ItemComboBox comboBox, BindingForm form, string target, string property)
        {
            if (null == comboBox)
                throw new ArgumentNullException("comboBox");
            var bindingTarget = new OneWayPropertyBindingTarget<object>(comboBox, target);
            return form.BindToForm(bindingTarget, property);
        }

        /// <summary>
        ///   Binds to control to form. Binding is capable of using three control states:
        ///         Unchecked = false - CheckState.Unchecked
        ///         Checked = true - CheckState.Checked
        ///         Indetermined = null - CheckState.Indeterminate
        /// </summary>
        public static PropertyBinding<bool?> BindToChecked(this ItemCheckBox checkBox, BindingForm form, BindingMode bindingMode, string property)
        {
            // A null propertyOwner makes the fuller overload call the BindToForm form that takes
            // no owner.
            return checkBox.BindToChecked(form, bindingMode, null, property);
        }

        /// <summary>
        ///   Binds to control to specific object. Binding is capable of using three control states:
        ///         Unchecked = false - CheckState.Unchecked
        ///         Checked = true - CheckState.Checked
        ///         Indetermined = null - CheckState.Indeterminate
        /// </summary>
        public static PropertyBinding<bool?> BindToChecked(this ItemCheckBox checkBox, BindingForm form, BindingMode bindingMode, object propertyOwner, string property)
        {
            if (null == checkBox)
                throw new ArgumentNullException("checkBox");

            // The handler reads CheckState when the event fires, not when the binding is made, so
            // the callback always gets the state after the change: Unchecked gives false, Checked
            // gives true, Indeterminate gives null.
            Func<Action<bool?>, ItemEventHandler> createEventHandler = action => (sender, args) =>
                                                                                {
                                                                                    switch (checkBox.CheckState)
                                                                                    {
                                                                                        case CheckState.Unchecked:
                                                                                            action(false);
                                                                                            break;
                                                                                        case CheckState.Checked:
                                                                                            action(true);
                                                                                            break;
                                                                                        case CheckState.Indeterminate:
                                                                                            action(null);
                                                                                            break;
                                                                                    }
                                                                                };
            // Attach and detach take the handler as a parameter, so the handler made by
            // createEventHandler can later be removed from Changed by the same delegate instance.
            Action<ItemEventHandler> attach = h => checkBox.Changed += h;
            Action<ItemEventHandler> detach = h => checkBox.Changed -= h;
            // The default branch maps Indeterminate, and any other value, to null, so a read
            // always returns one of false, true or null.
            Func<bool?> getValue = () =>
                                      {
                                          switch (checkBox.CheckState)
                                          {
                                              case CheckState.Unchecked:
                                                  return false;
                                              case CheckState.Checked:
                                                  return true;
                                              default:
                                                  return null;
                                          }
                                      };
            // The null case has to be handled first, because the cast to bool below would throw on
            // a null value.
            Action<bool?> setValue = value =>
                                        {
                                            if (!value.HasValue)
                                            {
                                                checkBox.CheckState = CheckState.Indeterminate;
                                                return;
                                            }
                                            // For example, setValue(true) sets Checked and
                                            // setValue(false) sets Unchecked.
                                            checkBox.CheckState = (bool)value
                                                                      ? CheckState.Checked
                                                                      : CheckState.Unchecked;
                                        };

            var bindingTarget = new EventToPropertyBindingTarget<ItemEventHandler, bool?>(createEventHandler, attach, detach, getValue, setValue, bindingMode);
            // A non-null owner binds the control to that object's property instead of to the
            // form's own property.
            if (propertyOwner == null)
                return form.BindToForm(bindingTarget, property);
            return form.BindToForm(bindingTarget, propertyOwner, property);
        }
        
        /// <summary>
        ///   Binds to control to form
        /// </summary>
        public static PropertyBinding<double> BindToDoubleValue(this ItemNumeric numeric, BindingForm form,
                                                                BindingMode bindingMode, string property)
        {
            if (null == numeric)
                throw new ArgumentNullException("numeric");

            // The control's Value is converted again each time the event fires, so the callback
            // and getValue report the same double.
            Func<Action<double>, ItemEventHandler> createEventHandler = action => (sender, args) => action(Convert.ToDouble(numeric.Value));
            Action<ItemEventHandler> attach = h => numeric.Changed += h;
            Action<ItemEventHandler> detach = h => numeric.Changed -= h;
            Func<double> getValue = () => Convert.ToDouble(numeric.Value);
            Action<double> setValue = value => numeric.Value = value;
            
            var bindingTarget = new EventToPropertyBindingTarget<ItemEventHandler, double>(createEventHandler, attach, detach, getValue, setValue, bindingMode);
            return form.BindToForm(bindingTarget, property);
        }

        /// <summary>
        ///   Binds to control to form
        /// </summary>
        public static PropertyBinding<int> BindToIntegerValue(this ItemNumeric numeric, BindingForm form,
                                                              BindingMode bindingMode, string property)
        {
            if (null == numeric)
                throw new ArgumentNullException("numeric");

            // Convert.ToInt32 rounds a fractional value half to even, so 2.5 gives 2 and 3.5 gives
            // 4. Both the event callback and getValue convert this way.
            Func<Action<int>, ItemEventHandler> createEventHandler = action => (sender, args) => action(Convert.ToInt32(numeric.Value));
            Action<ItemEventHandler> attach = h => numeric.Changed += h;
            Action<ItemEventHandler> detach = h => numeric.Changed -= h;
            Func<int> getValue = () => Convert.ToInt32(numeric.Value);
            // The int is widened to the control's Value on write. Reading it back gives the same
            // number as long as the control keeps it unchanged.
            Action<int> setValue = value => numeric.Value = value;
            
            var bindingTarget = new EventToPropertyBindingTarget<ItemEventHandler, int>(createEventHandler, attach, detach, getValue, setValue, bindingMode);
            return form.BindToForm(bindingTarget, property);
        }

        /// <summary>
        ///   Binds to control to form. Validation doesnt occur.
        /// </summary>
        public static PropertyBinding<string> BindToText(this ItemTextBox itemTextBox, BindingForm form,
                                                         BindingMode bindingMode, string property)
        {
            // Forwards with validateErrors set to false, so no error setter is passed and the text
            // box's ErrorMessage is never written by this binding.
            return itemTextBox.BindToText(form, bindingMode, property, false);
        }

        /// <summary>
        ///   Binds to control to form.
        /// </summary>
        /// <param name="validateErrors"> 
        ///   Do not specify custom IValidatable, because only errors
        ///   from IDataErrorInfo will be shown in Resco ItemTextBox
        /// </param>
        public static PropertyBinding<string> BindToText(this ItemTextBox itemTextBox, BindingForm form,
                                                         BindingMode bindingMode, string property, bool validateErrors)
        {
            if (null == itemTextBox)
                throw new ArgumentNullException("itemTextBox");

            Func<Action<string>, ItemEventHandler> createEventHandler = action => (sender, args) => action(itemTextBox.Text);
            Action<ItemEventHandler> attach = h => itemTextBox.Changed += h;
            Action<ItemEventHandler> detach = h => itemTextBox.Changed -= h;
            Func<string> getValue = () => itemTextBox.Text;
            Action<string> setValue = value => itemTextBox.Text = value;
            
            EventToPropertyBindingTarget<ItemEventHandler, string> bindingTarget;
            // Only when validateErrors is true does the target get setError, which shows errors in
            // the text box's ErrorMessage; the other constructor is built without an error sink.
            if (validateErrors)
            {
                Action<string> setError = error => itemTextBox.ErrorMessage = error;
                bindingTarget =
                    new EventToPropertyBindingTarget<ItemEventHandler, string>(createEventHandler, attach, detach,
                                                                               getValue, setValue, setError,
                                                                               bindingMode);
            }
            else
            {
                bindingTarget = new EventToPropertyBindingTarget<ItemEventHandler, string>(createEventHandler, attach,
                                                                                           detach, getValue, setValue,
                                                                                           bindingMode);
            }
            return form.BindToForm(bindingTarget, property);
        }

        public static PropertyBinding<T> BindToValue<T>(this ItemComboBox comboBox, BindingForm form,
                                                        BindingMode bindingMode, string property, IValueConverter<string, T> converter)
        {
            if (null == comboBox)
                throw new ArgumentNullException("comboBox");
            if (null == converter)
                throw new ArgumentNullException("converter");

            // comboBox.Value is cast to string before conversion. A null Value reaches
            // converter.ToSource as null, and a Value of any other type throws
            // InvalidCastException inside the handler.
            Func<Action<T>, ItemEventHandler> createEventHandler = action => (sender, args) => action(converter.ToSource((string)comboBox.Value));
            Action<ItemEventHandler> attach = h => comboBox.Changed += h;
            Action<ItemEventHandler> detach = h => comboBox.Changed -= h;
            Func<T> getValue = () => converter.ToSource((string)comboBox.Value);
            // Writing goes through converter.FromSource, so the combo box receives whatever the
            // converter produces from the source value.
            Action<T> setValue = value => comboBox.Value = converter.FromSource(value);
            
            var bindingTarget = new EventToPropertyBindingTarget<ItemEventHandler, T>(createEventHandler, attach, detach, getValue, setValue, bindingMode);
            return form.BindToForm(bindingTarget, property);
        }

        /// <summary>
        /// This untyped variant passes Value through without conversion or cast in both directions,
        /// so any object the combo box holds reaches the bound property as it is.
        /// </summary>
        public static PropertyBinding<object> BindToValue(this ItemComboBox comboBox, BindingForm form,
                                                        BindingMode bindingMode, string property)
        {
            if (null == comboBox)
                throw new ArgumentNullException("comboBox");

            Func<Action<object>, ItemEventHandler> createEventHandler = action => (sender, args) => action(comboBox.Value);
            Action<ItemEventHandler> attach = h => comboBox.Changed += h;
            Action<ItemEventHandler> detach = h => comboBox.Changed -= h;
            Func<object> getValue = () => comboBox.Value;
            Action<object> setValue = value => comboBox.Value = value;            

            var bindingTarget = new EventToPropertyBindingTarget<ItemEventHandler, object>(createEventHandler, attach, detach, getValue, setValue, bindingMode);
            return form.BindToForm(bindingTarget, property);
        }
    }
}
