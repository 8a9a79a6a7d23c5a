using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// A property binding that uses a specific target implementation.
    /// </summary>
    /// <typeparam name="T">The type of the binding property.</typeparam>
    public class PropertyBinding<T> : IBinding<T>
    {
        /// <summary>
        /// Gets the binding context that the library uses to resolve binding properties.
        /// </summary>
        private readonly object _bindingContext;

        /// <summary>
        /// Gets the name of the binding property.
        /// </summary>
        private readonly string _bindingPropertyName;

        /// <summary>
        /// Gets the binding <see cref="PropertyInfo"/>.
        /// </summary>
        private readonly PropertyInfo _contextPropertyInfo;

        /// <summary>
        /// Gets the property binding target that provides inbetween types conversion logic.
        /// </summary>
        private readonly PropertyBindingTarget<T> _propertyBindingTarget;

        /// <summary>
        /// Gets a value indicating whether the binding context is an <see cref="INotifyPropertyChanged"/> enabled type.
        /// </summary>
        private readonly INotifyPropertyChanged _propertyChangedContext;

        /// <summary>
        /// Gets a value indicating whether the binding context supports validation.
        /// </summary>
        private readonly IDataErrorInfo _validationContext;

        /// <summary>
        /// Both trigger lists are readonly and created here, so they are never null, only emptied
        /// on detach.
        /// </summary>
        private readonly List<MultiPropertyTrigger> _multiTriggers = new List<MultiPropertyTrigger>();

        private readonly List<PropertyTrigger<T>> _triggers = new List<PropertyTrigger<T>>();

        /// <summary>
        /// Occurs when the binding's value changes.
        /// </summary>
        public event EventHandler<BindingChangedEventArgs> BindingChanged;

        /// <summary>
        /// Gets the binding id, a unique identifier for this binding.
        /// </summary>
        public Guid BindingId { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="PropertyBinding{T}" /> class.
        /// </summary>
        /// <param name="binding">The binding object.</param>
        /// <param name="bindingPropertyName">Name of the binding property.</param>
        /// <param name="propertyBindingTarget">The property binding target.</param>
        /// <exception cref="ArgumentNullException">Thrown if (binding == null) || (bindingPropertyName == null) || (propertyBindingTarget == null).</exception>
        /// <exception cref="ArgumentException">Thrown if bindingPropertyName is not found on the binding object.</exception>
        public PropertyBinding(object binding, string bindingPropertyName, PropertyBindingTarget<T> propertyBindingTarget)
        {
            // Checks run in order: binding, then target, then name. An empty name throws
            // ArgumentNullException.
            if (binding == null)
            {
                throw new ArgumentNullException("binding");
            }

            if (propertyBindingTarget == null)
            {
                throw new ArgumentNullException("propertyBindingTarget");
            }

            if (string.IsNullOrEmpty(bindingPropertyName))
            {
                throw new ArgumentNullException("bindingPropertyName");
            }

            _bindingContext = binding;

            Type objType = binding.GetType();

            _contextPropertyInfo = objType.GetProperty(bindingPropertyName);

            if (_contextPropertyInfo == null)
            {
                throw new ArgumentException("The specified binding property name does not exist on the binding object.", "bindingPropertyName");
            }

            BindingId = Guid.NewGuid();

            if (binding is INotifyPropertyChanged)
            {
                _propertyChangedContext = binding as INotifyPropertyChanged;
                _propertyChangedContext.PropertyChanged += OnPropertyChanged;
            }

            // Without IDataErrorInfo on the context, Validate and change-time validation do
            // nothing.
            if (binding is IDataErrorInfo)
            {
                _validationContext = binding as IDataErrorInfo;
            }

            _bindingPropertyName = bindingPropertyName;
            _propertyBindingTarget = propertyBindingTarget;

            // Only TwoWay and OneWayToSource targets are subscribed. DetachBinding tests the same
            // mode, so it removes exactly what was added.
            if (_propertyBindingTarget.BindingMode != BindingMode.OneWay)
            {
                _propertyBindingTarget.ValueChanged += OnPropertyBindingTargetValueChanged;
            }

            // The first push is forced so the control shows the source even when the equality
            // check would skip it; a OneWayToSource control is never set from the source.
            // Validation runs afterwards, so errors appear against the synced value.
            if (_propertyBindingTarget.BindingMode != BindingMode.OneWayToSource)
                SyncCurrentPropertyValue(true);
            Validate();
        }

        /// <summary>
        /// Gets the binding target.
        /// </summary>
        internal PropertyBindingTarget<T> Target
        {
            get { return _propertyBindingTarget; }
        }

        /// <summary>
        /// Detaches the underlying property from the binding.
        /// </summary>
        public virtual void DetachBinding()
        {
            if (_propertyChangedContext != null)
            {
                _propertyChangedContext.PropertyChanged -= OnPropertyChanged;
            }

            if (_propertyBindingTarget != null && _propertyBindingTarget.BindingMode != BindingMode.OneWay)
            {
                _propertyBindingTarget.ValueChanged -= OnPropertyBindingTargetValueChanged;
            }

            if (_triggers != null)
            {
                _triggers.Clear();
            }

            if (_multiTriggers != null)
            {
                _multiTriggers.Clear();
            }
        }

        /// <summary>
        /// Adds a registered trigger and runs it on the current property value.
        /// </summary>
        /// <param name="propertyTrigger">The property trigger.</param>
        /// <exception cref="ArgumentNullException">Thrown if (propertyTrigger == null).</exception>
        public void AddTrigger(PropertyTrigger<T> propertyTrigger)
        {
            if (propertyTrigger == null)
            {
                throw new ArgumentNullException("propertyTrigger");
            }

            _triggers.Add(propertyTrigger);

            propertyTrigger.RunTriggerOnValue(GetPropertyValue());
        }

        /// <summary>
        /// Adds a registered multi trigger and runs it on the current property value.
        /// </summary>
        /// <param name="multiTrigger">The multi trigger.</param>
        /// <param name="value">The value.</param>
        /// <exception cref="ArgumentNullException">Thrown if (multiTrigger == null).</exception>
        public void AddTrigger(MultiPropertyTrigger multiTrigger, object value)
        {
            if (multiTrigger == null)
            {
                throw new ArgumentNullException("multiTrigger");
            }

            multiTrigger.RegisterTrigger(BindingId, value);
            _multiTriggers.Add(multiTrigger);
            multiTrigger.RunTriggerOnValue(BindingId, GetPropertyValue());
        }

        /// <summary>
        /// Asserts the source's validation by requesting and parsing the validation error
        /// as specified by the IDataErrorInfo interface.
        /// </summary>
        public void Validate()
        {
            // All three conditions must hold. ValidateErrors comes from the target, for example
            // from whether a validation handler was supplied.
            if (_propertyBindingTarget != null && _validationContext != null && _propertyBindingTarget.ValidateErrors)
            {
                InternalValidate();
            }
        }

        private T GetPropertyValue()
        {
            // Unlike TargetlessPropertyBinding, a failed cast or null unboxing throws here rather
            // than yielding default(T).
            return (T)_contextPropertyInfo.GetValue(_bindingContext, null);
        }

        private void InternalValidate()
        {
            try
            {
                // An empty error string is passed on as null, meaning no error. Any exception from
                // the indexer is reported through its message instead.
                string validationError = _validationContext[_bindingPropertyName];
                _propertyBindingTarget.HandleValidationError(!string.IsNullOrEmpty(validationError) ? validationError : null);
            }
            catch (Exception ex)
            {
                _propertyBindingTarget.HandleValidationError(ex.Message);
            }
        }

        private void OnPropertyBindingTargetValueChanged(object sender, BindingTargetValueChangedEventArgs<T> e)
        {
            // Comparing first means an unchanged value never reaches the source setter or any
            // change notification it raises.
            T contextValue = (T)_contextPropertyInfo.GetValue(_bindingContext, null);

            if (!Equals(contextValue, e.Value))
            {
                // If the setter raises PropertyChanged, OnPropertyChanged syncs back without
                // force. The control already holds this value, so SetValueFromSource stops at its
                // equality check.
                _contextPropertyInfo.SetValue(_bindingContext, e.Value, null);
            }
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only a name match is handled. A null or empty PropertyName does not match and is
            // ignored.
            if (_bindingPropertyName.Equals(e.PropertyName))
            {
                var propertyValue = GetPropertyValue();

                // The sync is not forced, so a control already showing the value is left
                // untouched.
                if (_propertyBindingTarget.BindingMode != BindingMode.OneWayToSource)
                    SyncPropertyValue(propertyValue, false);

                // Validation runs after the control is synced and before triggers and
                // BindingChanged, so listeners see the current error state.
                if (_validationContext != null && _propertyBindingTarget.ValidateErrors)
                {
                    InternalValidate();
                }

                foreach (var trigger in _triggers)
                {
                    trigger.RunTriggerOnValue(propertyValue);
                }

                foreach (var multiTrigger in _multiTriggers)
                {
                    multiTrigger.RunTriggerOnValue(BindingId, propertyValue);
                }

                RaiseBindingChanged(new BindingChangedEventArgs(propertyValue));
            }
        }

        private void RaiseBindingChanged(BindingChangedEventArgs args)
        {
            var handler = BindingChanged;

            if (handler != null)
            {
                handler(this, args);
            }
        }

        /// <summary>
        /// Reads the source and pushes it to the target. Only the constructor passes force as true.
        /// </summary>
        private void SyncCurrentPropertyValue(bool force)
        {
            T propertyValue = GetPropertyValue();
            SyncPropertyValue(propertyValue, force);
        }

        private void SyncPropertyValue(T value, bool force)
        {
            _propertyBindingTarget.SetValueFromSource(value, force);
        }
    }
}
