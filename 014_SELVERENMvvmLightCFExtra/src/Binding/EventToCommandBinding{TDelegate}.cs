using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// A command binding that is attached to an event.
    /// </summary>
    /// <typeparam name="TDelegate">The delegate type.</typeparam>
    public class EventToCommandBinding<TDelegate> : CommandBinding
    {
        /// <summary>
        /// The delegate that handles detaching the event from the command.
        /// </summary>
        private readonly Action<TDelegate> _detachHandler;

        /// <summary>
        /// The event handler that is attached to the command.
        /// </summary>
        private readonly TDelegate _handler;

        /// <summary>
        /// The command can execute changed handler if set.
        /// </summary>
        private readonly Action<bool> _canExecuteChangedHandler;

        /// <summary>
        /// Initializes a new instance of the <see cref="EventToCommandBinding{TDelegate}"/> class.
        /// </summary>
        /// <param name="createHandlerFunc">The function used to create the event handler.</param>
        /// <param name="attachHandler">The action that attaches the handler to the command source.</param>
        /// <param name="detachHandler">The action that detaches the handler from the command source.</param>
        /// <param name="canExecuteChangedHandler">The event handler when the command can execute changes.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if (createHandlerFunc == null) || (attachHandler == null) || (detachHandler == null).</exception>
        public EventToCommandBinding(Func<Action, TDelegate> createHandlerFunc, Action<TDelegate> attachHandler, Action<TDelegate> detachHandler, Action<bool> canExecuteChangedHandler)
        {
            // The three handler delegates are required, while canExecuteChangedHandler is
            // optional.
            if (createHandlerFunc == null)
            {
                throw new ArgumentNullException("createHandlerFunc");
            }

            if (attachHandler == null)
            {
                throw new ArgumentNullException("attachHandler");
            }

            if (detachHandler == null)
            {
                throw new ArgumentNullException("detachHandler");
            }

            _detachHandler = detachHandler;
            _canExecuteChangedHandler = canExecuteChangedHandler;
            // The event handler wraps ExecuteCommand, so raising the event calls ExecuteCommand.
            // The instance is stored for detaching.
            _handler = createHandlerFunc(ExecuteCommand);

            // Attaching happens last, after the detach delegate and the optional can-execute
            // handler are stored.
            attachHandler(_handler);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="EventToCommandBinding{TDelegate}" /> class.
        /// </summary>
        /// <param name="createHandlerFunc">The function used to create the event handler.</param>
        /// <param name="attachHandler">The action that attaches the handler to the command source.</param>
        /// <param name="detachHandler">The action that detaches the handler from the command source.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if (createHandlerFunc == null) || (attachHandler == null) || (detachHandler == null).</exception>
        public EventToCommandBinding(Func<Action, TDelegate> createHandlerFunc, Action<TDelegate> attachHandler, Action<TDelegate> detachHandler)
          : this(createHandlerFunc, attachHandler, detachHandler, null)
        {
        }

        /// <summary>
        /// Handles detaching the binding target from the binding object.
        /// </summary>
        public override void DetachBinding()
        {
            // The exact attached instance is removed first, then the base cleanup runs.
            _detachHandler(_handler);
            base.DetachBinding();
        }

        /// <summary>
        /// Handles the command's can execute changed event.
        /// </summary>
        /// <param name="canExecute">if set to <c>true</c> [can execute].</param>
        protected override void HandleCanExecuteChanged(bool canExecute)
        {
            // Without a handler, can-execute changes are ignored and the control is not updated.
            if (_canExecuteChangedHandler != null)
            {
                _canExecuteChangedHandler(canExecute);
            }
        }
    }
}
