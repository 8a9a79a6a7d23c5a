using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// Event arguments for the binding target value changed event.
    /// </summary>
    /// <typeparam name="T">The type of value contained in the event.</typeparam>
    public class BindingTargetValueChangedEventArgs<T> : EventArgs
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="BindingTargetValueChangedEventArgs{T}"/> class.
        /// </summary>
        public BindingTargetValueChangedEventArgs(T value)
        {
            // Holds the value read from the control. PropertyBinding writes it into the source
            // only when it differs.
            Value = value;
        }

        /// <summary>
        /// Gets the value in this event.
        /// </summary>
        public T Value { get; private set; }
    }
}
