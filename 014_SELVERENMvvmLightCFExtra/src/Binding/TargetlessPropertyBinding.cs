using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// A property binding that was created without an explicit binding target.
    /// </summary>
    /// <typeparam name="T">The type of the binding property.</typeparam>
    public class TargetlessPropertyBinding<T> : IBinding<T>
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
        /// Gets a value indicating whether the binding context is an <see cref="INotifyPropertyChanged"/> enabled type.
        /// </summary>
        private readonly INotifyPropertyChanged _propertyChangedContext;

        /// <summary>
        /// Both trigger lists are readonly and created at construction, so they are never null,
        /// only emptied.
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
        /// Initializes a new instance of the <see cref="TargetlessPropertyBinding{T}"/> class.
        /// </summary>
        /// <param name="binding">The binding object.</param>
        /// <param name="bindingPropertyName">Name of the binding property.</param>
        /// <exception cref="ArgumentNullException">Thrown if (binding == null) || (bindingPropertyName == null).</exception>
        /// <exception cref="ArgumentException">Thrown if bindingPropertyName is not found on the binding object.</exception>
        public TargetlessPropertyBinding(object binding, string bindingPropertyName)
        {
            // An empty property name is rejected with ArgumentNullException, the same as a null
            // one.
            if (binding == null)
            {
                throw new ArgumentNullException("binding");
            }

            if (string.IsNullOrEmpty(bindingPropertyName))
            {
                throw new ArgumentNullException("bindingPropertyName");
            }

            _bindingContext = binding;

            Type objType = binding.GetType();

            // The property is looked up on the runtime type of the context, so members declared on
            // a derived view model are found.
            _contextPropertyInfo = objType.GetProperty(bindingPropertyName);

            if (_contextPropertyInfo == null)
            {
                throw new ArgumentException("The specified binding property name does not exist on the binding object.", "bindingPropertyName");
            }

            // A fresh id per binding keys this binding's entry inside a shared
            // MultiPropertyTrigger.
            BindingId = Guid.NewGuid();

            // A context that does not implement INotifyPropertyChanged gets no updates: triggers
            // run once when added and never again.
            if (binding is INotifyPropertyChanged)
            {
                _propertyChangedContext = binding as INotifyPropertyChanged;
                _propertyChangedContext.PropertyChanged += OnPropertyChanged;
            }

            _bindingPropertyName = bindingPropertyName;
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

            // The trigger runs immediately on the current value, so its state matches the source
            // before any change occurs.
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

            // The id is registered before the trigger is run for it, so RunTriggerOnValue receives
            // a known id.
            multiTrigger.RegisterTrigger(BindingId, value);
            _multiTriggers.Add(multiTrigger);
            multiTrigger.RunTriggerOnValue(BindingId, GetPropertyValue());
        }

        /// <summary>
        /// Detaches the underlying property from the binding.
        /// </summary>
        public void DetachBinding()
        {
            if (_propertyChangedContext != null)
            {
                _propertyChangedContext.PropertyChanged -= OnPropertyChanged;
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
        /// This method has no effect on this binding type.
        /// </summary>
        public void Validate()
        {
        }

        /// <summary>
        /// Cast failures return default(T) instead of throwing. Unboxing a null value into a
        /// value-type T throws NullReferenceException, which is also mapped: a null read with T =
        /// int gives 0. Exceptions raised by the getter itself are not caught.
        /// </summary>
        private T GetPropertyValue()
        {
            if (_contextPropertyInfo == null || _bindingContext == null)
            {
                return default(T);
            }

            T result;

            try
            {
                result = (T)_contextPropertyInfo.GetValue(_bindingContext, null);
            }
            catch (InvalidCastException)
            {
                result = default(T);
            }
            catch (NullReferenceException)
            {
                result = default(T);
            }

            return result;
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only a name match refreshes. A null or empty PropertyName, often used for "all
            // properties changed", does not match and is ignored.
            if (_bindingPropertyName.Equals(e.PropertyName))
            {
                T propertyValue = GetPropertyValue();

                // Order is single triggers, then multi triggers, then BindingChanged, all fed the
                // same value read once.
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

        /// <summary>
        /// The delegate is copied first, so an unsubscribe between the check and the call cannot
        /// leave a null handler.
        /// </summary>
        private void RaiseBindingChanged(BindingChangedEventArgs args)
        {
            var handler = BindingChanged;

            if (handler != null)
            {
                handler(this, args);
            }
        }
    }
}
