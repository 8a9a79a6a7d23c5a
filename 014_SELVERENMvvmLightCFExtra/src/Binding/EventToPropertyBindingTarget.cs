using System;
using System.Windows.Forms;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// A property target that uses event properties like delegates and methods.
    /// </summary>
    /// <typeparam name="TDelegate">The delegate type.</typeparam>
    /// <typeparam name="TProperty">The property type.</typeparam>
    public class EventToPropertyBindingTarget<TDelegate, TProperty> : PropertyBindingTarget<TProperty>
    {
        /// <summary>
        /// The delegate used to detach notifications.
        /// </summary>
        private readonly Action<TDelegate> _detacher;

        /// <summary>
        /// The delegate that handles notification events.
        /// </summary>
        private readonly TDelegate _handler;

        /// <summary>
        /// The in-flight value setter function.
        /// </summary>
        private readonly Action<TProperty> _synchronizer;

        /// <summary>
        /// The property target's value extractor.
        /// </summary>
        private readonly Func<TProperty> _currentValueGetter;

        /// <summary>
        /// The validation handler if set.
        /// </summary>
        private readonly Action<string> _validationHandler;

        /// <summary>
        /// Initializes a new instance of the <see cref="EventToPropertyBindingTarget{TDelegate, TProperty}" /> class.
        /// </summary>
        /// <param name="handlerCreator">The delegate creator that is used for callbacks.</param>
        /// <param name="attacher">The delegate attacher that is used for callbacks.</param>
        /// <param name="detacher">The delegate detacher that is used for callbacks.</param>
        /// <param name="currentValueGetter">The delegate that is used to get the current value of the source.</param>
        /// <param name="synchronizer">The delegate that is used to synchronize the target value to the source.</param>
        /// <param name="validationHandler">The delegate that is used to handle validation errors.</param>
        /// <param name="bindingMode">The binding mode.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if (attacher == null) || (detacher == null) || (currentValueGetter == null) || (synchronizer == null).</exception>
        public EventToPropertyBindingTarget(Func<Action<TProperty>, TDelegate> handlerCreator, Action<TDelegate> attacher, Action<TDelegate> detacher, Func<TProperty> currentValueGetter, Action<TProperty> synchronizer, Action<string> validationHandler, BindingMode bindingMode)
          : base(bindingMode, validationHandler != null)
        {
            // The four delegates are required. validationHandler may be null, and the base turns
            // on ValidateErrors only when one is given.
            if (attacher == null)
            {
                throw new ArgumentNullException("attacher");
            }

            if (detacher == null)
            {
                throw new ArgumentNullException("detacher");
            }

            if (currentValueGetter == null)
            {
                throw new ArgumentNullException("currentValueGetter");
            }

            if (synchronizer == null)
            {
                throw new ArgumentNullException("synchronizer");
            }

            _detacher = detacher;
            _currentValueGetter = currentValueGetter;
            _synchronizer = synchronizer;
            _validationHandler = validationHandler;
            // The handler is built around SetValueFromTarget, so control events pass through
            // throttling and the TwoWay check. This exact instance is kept so that detaching
            // removes the same delegate that was attached.
            _handler = handlerCreator(SetValueFromTarget);

            // Attaching happens last, after every field is assigned, so an event raised at once
            // finds the getter, synchronizer and handler ready.
            attacher(_handler);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="EventToPropertyBindingTarget{TDelegate, TProperty}" /> class.
        /// </summary>
        /// <param name="handlerCreator">The delegate creator that is used for callbacks.</param>
        /// <param name="attacher">The delegate attacher that is used for callbacks.</param>
        /// <param name="detacher">The delegate detacher that is used for callbacks.</param>
        /// <param name="currentValueGetter">The delegate that is used to get the current value of the source.</param>
        /// <param name="synchronizer">The delegate that is used to synchronize the target value to the source.</param>
        /// <param name="bindingMode">The binding mode.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if (attacher == null) || (detacher == null) || (currentValueGetter == null) || (synchronizer == null).</exception>
        public EventToPropertyBindingTarget(Func<Action<TProperty>, TDelegate> handlerCreator, Action<TDelegate> attacher, Action<TDelegate> detacher, Func<TProperty> currentValueGetter, Action<TProperty> synchronizer, BindingMode bindingMode)
          : this(handlerCreator, attacher, detacher, currentValueGetter, synchronizer, null, bindingMode)
        {
        }

        /// <summary>
        /// Handles detaching the binding target from the binding object.
        /// </summary>
        public override void DetachBinding()
        {
            // Event removal matches by delegate, so the stored handler instance is passed rather
            // than a newly created one.
            _detacher(_handler);
        }

        /// <summary>
        /// Handles validation errors on the target.
        /// </summary>
        /// <param name="validationError">The validation error.</param>
        public override void HandleValidationError(string validationError)
        {
            // With no handler given at construction, validation errors are ignored.
            if (_validationHandler != null)
            {
                _validationHandler(validationError);
            }
        }

        /// <summary>
        /// Gets the current target value from the property target's value getter.
        /// </summary>
        /// <returns>The value of the current property binding target.</returns>
        protected override TProperty GetCurrentTargetValue()
        {
            // SetValueFromSource calls this to skip syncing when the control already holds the
            // source value.
            return _currentValueGetter();
        }

        /// <summary>
        /// Sets the given value on the property target's value setter.
        /// </summary>
        /// <param name="value">The new value.</param>
        protected override void SyncTargetValue(TProperty value)
        {
            // When a BindingForm is set, this runs on the form's thread through Invoke.
            _synchronizer(value);
        }
    }
}
