/*
 * Fluent helpers that create property bindings on a BindingForm and attach throttling or trigger
 * actions to existing bindings. Each helper null-checks its receiver, changes the binding and
 * returns the same instance, so calls chain, as in box.BindProperty<string>("Text", form,
 * "Name").Throttle(300).WithEqualTrigger("", a). Command helpers wrap actions in
 * PropertyTrigger<bool?> keyed on true or false, and property helpers key PropertyTrigger<T> on
 * the caller's value. The CommandBinding and CommandBinding<T> overloads have identical bodies.
 */
using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    public static class PropertyBindingExtensions
    {
        /// <summary>
        /// Wraps targetObject and targetProperty in a OneWayPropertyBindingTarget&lt;T&gt; and
        /// registers it through BindingForm.BindToForm. That call throws ArgumentNullException for
        /// a null form or an empty property, and binds against the form's current ViewModel. With
        /// no view model attached, RegisterPropertyBinding throws for propertyOwner, so the view
        /// model must be attached first.
        /// </summary>
        public static PropertyBinding<T> BindProperty<T>(this object targetObject, string targetProperty,
            BindingForm bindingForm, string property)
        {
            if (targetObject == null)
                throw new ArgumentNullException("targetObject");

            var target = new OneWayPropertyBindingTarget<T>(targetObject, targetProperty);
            var result = BindingForm.BindToForm(bindingForm, target, property);
            return result;
        }

        /// <summary>
        /// Switches on throttling for the binding's target and stores delay as ThrottleTime as
        /// given, with no range check here.
        /// </summary>
        public static PropertyBinding<T> Throttle<T>(this PropertyBinding<T> propertyBinding, int delay)
        {
            if (propertyBinding == null)
                throw new ArgumentNullException("propertyBinding");

            propertyBinding.Target.Throttle = true;
            propertyBinding.Target.ThrottleTime = delay;
            return propertyBinding;
        }

        /// <summary>
        /// Adds one PropertyTrigger&lt;bool?&gt; per action, each built from true and that action,
        /// so two actions give two separate triggers. An empty array adds nothing, and a null array
        /// throws.
        /// </summary>
        public static CommandBinding<T> WithCanExecuteTrigger<T>(this CommandBinding<T> commandBinding, params Action[] actions)
        {
            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            if (actions == null)
                throw new ArgumentNullException("actions");

            foreach (var action in actions)
            {
                commandBinding.AddTrigger(new PropertyTrigger<bool?>(true, action));
            }

            return commandBinding;
        }

        /// <summary>
        /// Adds a single trigger keyed on true that carries both actions: canExecuteAction in the
        /// second constructor slot and cannotExecuteAction in the third.
        /// </summary>
        public static CommandBinding<T> WithCanExecuteTrigger<T>(this CommandBinding<T> commandBinding, Action canExecuteAction, Action cannotExecuteAction)
        {
            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            commandBinding.AddTrigger(new PropertyTrigger<bool?>(true, canExecuteAction, cannotExecuteAction));
            return commandBinding;
        }

        /// <summary>
        /// Untyped counterpart of the params overload above, with the same rule of one trigger per
        /// action.
        /// </summary>
        public static CommandBinding WithCanExecuteTrigger(this CommandBinding commandBinding, params Action[] actions)
        {
            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            if (actions == null)
                throw new ArgumentNullException("actions");

            foreach (var action in actions)
            {
                commandBinding.AddTrigger(new PropertyTrigger<bool?>(true, action));
            }

            return commandBinding;
        }

        public static CommandBinding WithCanExecuteTrigger(this CommandBinding commandBinding, Action canExecuteAction, Action cannotExecuteAction)
        {
            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            commandBinding.AddTrigger(new PropertyTrigger<bool?>(true, canExecuteAction, cannotExecuteAction));
            return commandBinding;
        }

        /// <summary>
        /// Mirror of WithCanExecuteTrigger keyed on false, again with one trigger per action.
        /// </summary>
        public static CommandBinding<T> WithCannotExecuteTrigger<T>(this CommandBinding<T> commandBinding, params Action[] actions)
        {
            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            foreach (var action in actions)
            {
                // Each action is on the equal side of a false trigger, so each action fires
                // when CanExecute becomes false.
                commandBinding.AddTrigger(new PropertyTrigger<bool?>(false, action));
            }

            return commandBinding;
        }

        /// <summary>
        /// Keyed on false, so the first action goes in the equal slot. The parameter order is the
        /// reverse of the two-action WithCanExecuteTrigger, with cannotExecuteAction first.
        /// </summary>
        public static CommandBinding<T> WithCannotExecuteTrigger<T>(this CommandBinding<T> commandBinding, Action cannotExecuteAction, Action canExecuteAction)
        {
            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            commandBinding.AddTrigger(new PropertyTrigger<bool?>(false, cannotExecuteAction, canExecuteAction));
            return commandBinding;
        }

        public static CommandBinding WithCannotExecuteTrigger(this CommandBinding commandBinding, params Action[] actions)
        {
            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            foreach (var action in actions)
            {
                commandBinding.AddTrigger(new PropertyTrigger<bool?>(false, action));
            }
            return commandBinding;
        }

        public static CommandBinding WithCannotExecuteTrigger(this CommandBinding commandBinding, Action cannotExecuteAction, Action canExecuteAction)
        {
            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            commandBinding.AddTrigger(new PropertyTrigger<bool?>(false, cannotExecuteAction, canExecuteAction));
            return commandBinding;
        }

        /// <summary>
        /// Adds one PropertyTrigger&lt;T&gt; per action, each keyed on triggerValue with the action
        /// in the equal slot. For example, WithEqualTrigger(0, a, b) adds two triggers, both keyed
        /// on 0.
        /// </summary>
        public static PropertyBinding<T> WithEqualTrigger<T>(this PropertyBinding<T> propertyBinding, T triggerValue, params Action[] actions)
        {
            if (propertyBinding == null)
                throw new ArgumentNullException("propertyBinding");

            if (actions == null)
                throw new ArgumentNullException("actions");

            foreach (var action in actions)
            {
                propertyBinding.AddTrigger(new PropertyTrigger<T>(triggerValue, action));
            }

            return propertyBinding;
        }

        public static PropertyBinding<T> WithNotEqualTrigger<T>(this PropertyBinding<T> propertyBinding, T triggerValue, params Action[] actions)
        {
            if (propertyBinding == null)
                throw new ArgumentNullException("propertyBinding");

            foreach (var action in actions)
            {
                // A null in the equal slot leaves the action only in the not-equal slot.
                propertyBinding.AddTrigger(new PropertyTrigger<T>(triggerValue, null, action));
            }

            return propertyBinding;
        }

        /// <summary>
        /// Registers a single trigger that holds both actions for triggerValue, unlike the params
        /// overloads, which create one trigger per action.
        /// </summary>
        public static PropertyBinding<T> WithTrigger<T>(this PropertyBinding<T> propertyBinding, T triggerValue, Action equalAction, Action notEqualAction)
        {
            if (propertyBinding == null)
                throw new ArgumentNullException("propertyBinding");

            propertyBinding.AddTrigger(new PropertyTrigger<T>(triggerValue, equalAction, notEqualAction));
            return propertyBinding;
        }

        /// <summary>
        /// The same three helpers for TargetlessPropertyBinding&lt;T&gt;, which
        /// BindingForm.RegisterPropertyBinding&lt;T&gt;(string) creates against the view model with
        /// no control target.
        /// </summary>
        public static TargetlessPropertyBinding<T> WithEqualTrigger<T>(this TargetlessPropertyBinding<T> propertyBinding, T triggerValue, params Action[] actions)
        {
            if (propertyBinding == null)
                throw new ArgumentNullException("propertyBinding");

            if (actions == null)
                throw new ArgumentNullException("actions");

            foreach (var action in actions)
            {
                propertyBinding.AddTrigger(new PropertyTrigger<T>(triggerValue, action));
            }

            return propertyBinding;
        }

        public static TargetlessPropertyBinding<T> WithNotEqualTrigger<T>(this TargetlessPropertyBinding<T> propertyBinding, T triggerValue, params Action[] actions)
        {
            if (propertyBinding == null)
                throw new ArgumentNullException("propertyBinding");

            foreach (var action in actions)
            {
                propertyBinding.AddTrigger(new PropertyTrigger<T>(triggerValue, null, action));
            }

            return propertyBinding;
        }

        public static TargetlessPropertyBinding<T> WithTrigger<T>(this TargetlessPropertyBinding<T> propertyBinding, T triggerValue, Action equalAction, Action notEqualAction)
        {
            if (propertyBinding == null)
                throw new ArgumentNullException("propertyBinding");

            propertyBinding.AddTrigger(new PropertyTrigger<T>(triggerValue, equalAction, notEqualAction));
            return propertyBinding;
        }
    }
}
