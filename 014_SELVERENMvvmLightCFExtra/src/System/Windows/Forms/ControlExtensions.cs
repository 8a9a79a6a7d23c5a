/*
 * Extension methods that bind a MenuItem or Button to a command named by a property on a
 * BindingForm. Each method builds the same set of delegates: one wraps the binding's callback into
 * an EventHandler, two add and remove that handler on Click, and one sets Enabled from the
 * CanExecute result. The method then passes the binding and property name to
 * BindingForm.BindToForm and returns the binding. Declaring the class in System.Windows.Forms
 * makes the methods visible wherever that namespace is imported.
 */
namespace System.Windows.Forms {
    using SELVEREN.MvvmLight.CF.Extra;
    using SELVEREN.MvvmLight.CF.Extra.Binding;

    public static class ControlExtensions {

        public static CommandBinding BindCommand(this MenuItem menuItem, BindingForm form, string property) {
            if (menuItem == null) {
                throw new ArgumentNullException("menuItem");
            }
            Func<Action, EventHandler> handlerConverter = action => new EventHandler((sender, args) => action());
            Action<EventHandler> attachHandler = h => menuItem.Click += h;
            Action<EventHandler> detachHandler = h => menuItem.Click -= h;
            // When the binding's BindingForm is set and the call comes from another thread,
            // CheckCanExecute marshals this call to the form's thread, where Enabled must be set.
            Action<bool> canExecuteHandler = can => menuItem.Enabled = can;
            var b = new EventToCommandBinding<EventHandler>(handlerConverter, attachHandler, detachHandler, canExecuteHandler);
            BindingForm.BindToForm(form, b, property);
            return b;
        }

        public static CommandBinding<T> BindCommandWithParameter<T>(this MenuItem menuItem, Func<T> parameterFunc, BindingForm form, string property) {
            if (menuItem == null) {
                throw new ArgumentNullException("menuItem");
            }
            // The event arguments are ignored. parameterFunc is called on every CanExecute query
            // and every execution, so the parameter is whatever it returns at that moment.
            Func<EventArgs, T> funcFunc = args => parameterFunc();
            Func<Action<EventArgs>, EventHandler> handlerConverter = action => new EventHandler((sender, args) => action(args));
            // Attach and detach receive the same handler instance stored by the binding, so the -=
            // removes exactly what += added.
            Action<EventHandler> attachHandler = h => menuItem.Click += h;
            Action<EventHandler> detachHandler = h => menuItem.Click -= h;
            Action<bool> canExecuteHandler = can => menuItem.Enabled = can;
            var b = new EventToCommandBinding<EventHandler, EventArgs, T>(handlerConverter, attachHandler, detachHandler, canExecuteHandler, funcFunc);
            BindingForm.BindToForm(form, b, property);
            return b;
        }

        public static CommandBinding BindCommand(this Button button, BindingForm form, string property) {
            if (button == null) {
                throw new ArgumentNullException("button");
            }
            Func<Action, EventHandler> handlerConverter = action => new EventHandler((sender, args) => action());
            Action<EventHandler> attachHandler = h => button.Click += h;
            Action<EventHandler> detachHandler = h => button.Click -= h;
            Action<bool> canExecuteHandler = can => button.Enabled = can;
            var b = new EventToCommandBinding<EventHandler>(handlerConverter, attachHandler, detachHandler, canExecuteHandler);
            BindingForm.BindToForm(form, b, property);
            return b;
        }

        /// <summary>
        /// Same wiring as the MenuItem version, using the button's Click event and Enabled
        /// property.
        /// </summary>
        public static CommandBinding<T> BindCommandWithParameter<T>(this Button button, Func<T> parameterFunc, BindingForm form, string property) {
            if (button == null) {
                throw new ArgumentNullException("button");
            }
            Func<EventArgs, T> funcFunc = args => parameterFunc();
            Func<Action<EventArgs>, EventHandler> handlerConverter = action => new EventHandler((sender, args) => action(args));
            Action<EventHandler> attachHandler = h => button.Click += h;
            Action<EventHandler> detachHandler = h => button.Click -= h;
            Action<bool> canExecuteHandler = can => button.Enabled = can;
            var b = new EventToCommandBinding<EventHandler, EventArgs, T>(handlerConverter, attachHandler, detachHandler, canExecuteHandler, funcFunc);
            BindingForm.BindToForm(form, b, property);
            return b;
        }
    }
}
