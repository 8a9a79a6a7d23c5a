using System;
using System.Threading;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// The base type for all property based binding targets.
    /// </summary>
    /// <typeparam name="T">The type of property target.</typeparam>
    public abstract class PropertyBindingTarget<T> : IDetachableBinding
    {
        /// <summary>
        /// The timer that controls throttle behavior.
        /// </summary>
        private Timer _throttleTimer;

        /// <summary>
        /// The throttled value.
        /// </summary>
        private T _throttledValue;

        /// <summary>
        /// Initializes a new instance of the <see cref="PropertyBindingTarget{T}"/> class.
        /// </summary>
        /// <param name="bindingMode">The binding mode.</param>
        /// <param name="validateErrors">if set to <c>true</c> [validate errors].</param>
        protected PropertyBindingTarget(BindingMode bindingMode, bool validateErrors)
        {
            BindingMode = bindingMode;
            ValidateErrors = validateErrors;
        }

        /// <summary>
        /// Occurs when the binding target value should be asserted to the binding source.
        /// </summary>
        /// <remarks>This event will only fire for <see cref="BindingMode.TwoWay"/> mode targets.</remarks>
        public event EventHandler<BindingTargetValueChangedEventArgs<T>> ValueChanged;

        /// <summary>
        /// Gets the binding mode.
        /// </summary>
        /// <value>The binding mode.</value>
        public BindingMode BindingMode { get; private set; }

        /// <summary>
        /// Gets a value indicating whether to validate errors.
        /// </summary>
        /// <value><c>true</c> if validate errors; otherwise, <c>false</c>.</value>
        public bool ValidateErrors { get; private set; }

        /// <summary>
        /// Gets the value of the current property binding target.
        /// </summary>
        public T Value { get; private set; }

        /// <summary>
        /// Handles detaching the binding target from the binding object.
        /// </summary>
        public virtual void DetachBinding()
        {
            // Disposing stops the one-shot timer, so no further throttle callback is scheduled for
            // this target.
            if (_throttleTimer != null)
            {
                _throttleTimer.Dispose();
                _throttleTimer = null;
            }
        }

        /// <summary>
        /// Handles validation errors on the target.
        /// </summary>
        /// <param name="validationError">The validation error.</param>
        public abstract void HandleValidationError(string validationError);

        /// <summary>
        /// Gets the current target value.
        /// </summary>
        /// <returns>The value of the current binding target.</returns>
        protected abstract T GetCurrentTargetValue();

        /// <summary>
        /// Value is stored before the comparison, so it tracks the source even when the control
        /// already shows it. Passing force skips the equality check and always pushes the value.
        /// </summary>
        internal void SetValueFromSource(T value, bool force)
        {
            Value = value;

            // The static Equals handles null on either side, so null against null counts as equal
            // and causes no sync.
            if (!force && Equals(GetCurrentTargetValue(), value))
            {
                return;
            }

            // Off the form's thread, Invoke blocks until the form's thread has applied the value,
            // so the control is updated when this returns. On the form's thread (or before its
            // handle exists, when Invoke would throw) the value is applied directly.
            if (BindingForm != null && BindingForm.InvokeRequired)
            {
                BindingForm.Invoke(new Action(() => SyncTargetValue(value)));
            }
            else
            {
                SyncTargetValue(value);
            }
        }

        /// <summary>
        /// Value is always recorded here, but only TwoWay and OneWayToSource targets raise ValueChanged to
        /// write back into the source. OneWay targets keep the value locally.
        /// </summary>
        private void InternalSetValueFromTarget(T value)
        {
            Value = value;

            if (BindingMode != BindingMode.OneWay)
            {
                RaiseBindingTargetValueChanged(new BindingTargetValueChangedEventArgs<T>(value));
            }
        }

        internal BindingForm BindingForm { get; set; }

        internal bool Throttle { get; set; }

        internal int ThrottleTime { get; set; }

        /// <summary>
        /// Handles synchronizing the value to the target.
        /// </summary>
        /// <param name="value">The new value.</param>
        protected abstract void SyncTargetValue(T value);

        private void RaiseBindingTargetValueChanged(BindingTargetValueChangedEventArgs<T> args)
        {
            var handler = ValueChanged;

            if (handler != null)
            {
                handler(this, args);
            }
        }

        /// <summary>
        /// Sets the value from the target, throttling it if throttling is enabled.
        /// </summary>
        /// <param name="value">The new value.</param>
        protected void SetValueFromTarget(T value)
        {
            // When throttling, only the latest value is kept, and each call restarts the timer.
            // For example, with ThrottleTime 300 and edits at 0, 100 and 200 ms, a single value is
            // delivered at about 500 ms.
            if (Throttle)
            {
                _throttledValue = value;
                StartThrottle();
            }
            else
            {
                InternalSetValueFromTarget(value);
            }
        }

        private void StartThrottle()
        {
            if (_throttleTimer == null)
            {
                // A period of Timeout.Infinite makes the timer fire once per start. Change rearms
                // it.
                _throttleTimer = new Timer(WhenThrottleElapses, null, ThrottleTime, Timeout.Infinite);
            }
            else
            {
                _throttleTimer.Change(ThrottleTime, Timeout.Infinite);
            }
        }

        private void WhenThrottleElapses(object state)
        {
            // The callback runs on a thread-pool thread, so the value is marshalled to the form's
            // thread. BindingForm must be set whenever Throttle is on.
            BindingForm.Invoke(new Action(() => InternalSetValueFromTarget(_throttledValue)));
        }
    }
}
