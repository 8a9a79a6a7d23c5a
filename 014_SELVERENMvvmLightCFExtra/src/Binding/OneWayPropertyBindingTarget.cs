using System;
using System.Reflection;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// A property binding that has a mode of BindingMode.OneWay.
    /// </summary>
    /// <typeparam name="T">The type of the binding property.</typeparam>
    public class OneWayPropertyBindingTarget<T> : PropertyBindingTarget<T>
    {
        /// <summary>
        /// The property is resolved once in the constructor and reused for every read and write.
        /// </summary>
        private readonly PropertyInfo _propertyInfo;

        private readonly object _target;

        /// <summary>
        /// Initializes a new instance of the <see cref="OneWayPropertyBindingTarget{T}"/> class.
        /// </summary>
        /// <param name="target">The target to bind the property to.</param>
        /// <param name="propertyName">Name of the property.</param>
        /// <exception cref="ArgumentNullException">Thrown if propertyName == null.</exception>
        /// <exception cref="ArgumentException">Thrown if target.GetType().GetProperty(propertyName) returns null;</exception>
        public OneWayPropertyBindingTarget(object target, string propertyName)
          : base(BindingMode.OneWay, false)
        {
            // Only propertyName is checked. A null target fails in GetType with
            // NullReferenceException.
            if (propertyName == null)
            {
                throw new ArgumentNullException("propertyName");
            }

            // A public instance property is looked up on the runtime type of the target.
            _propertyInfo = target.GetType().GetProperty(propertyName);

            if (_propertyInfo == null)
            {
                throw new ArgumentException("The property does not exist on the target.", "propertyName");
            }

            _target = target;
        }

        /// <summary>
        /// This method has no effect for this binding type.
        /// </summary>
        public override void DetachBinding()
        {
        }

        /// <summary>
        /// This method has no effect for this binding type.
        /// </summary>
        public override void HandleValidationError(string validationError)
        {
        }

        /// <summary>
        /// Gets the current value of the property target.
        /// </summary>
        /// <returns>The value of the current binding target.</returns>
        protected override T GetCurrentTargetValue()
        {
            // The cast requires the boxed value to unbox to T exactly. For example, an int
            // property read with T = long throws InvalidCastException.
            return (T)_propertyInfo.GetValue(_target, null);
        }

        /// <summary>
        /// Synchronizes the target value to the reflected property.
        /// </summary>
        /// <param name="value">The new value.</param>
        protected override void SyncTargetValue(T value)
        {
            // Sets the property through reflection, so the property must have a setter that
            // accepts T.
            _propertyInfo.SetValue(_target, value, null);
        }
    }
}
