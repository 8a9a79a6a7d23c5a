/*
 * Turns an arbitrary event into command execution. The constructor wraps a private callback into
 * the event's delegate type and subscribes it. From then on, each raised event stores its
 * arguments and runs the command with a parameter computed from them. CanExecute queries apply the
 * same parameter function to the last arguments seen, and the result goes to a caller-supplied
 * callback, such as one that sets a control's Enabled. DetachBinding unsubscribes the stored
 * delegate before releasing the command.
 */
using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding {
    public class EventToCommandBinding<TDelegate, TEventArgs, TParam> : CommandBinding<TParam> {
        private readonly Action<bool> _canExecuteChangedHandler;
        private readonly Action<TDelegate> _detachHandler;
        /// <summary>
        /// The exact delegate instance that was attached, kept so the same instance can be handed
        /// to the detach action.
        /// </summary>
        private readonly TDelegate _handler;
        private readonly Func<TEventArgs, TParam> _parameterFunc;
        /// <summary>
        /// Holds default(TEventArgs) until the first event fires, so parameterFunc must cope with
        /// that value during early CanExecute queries.
        /// </summary>
        private TEventArgs _lastArgs;

        public EventToCommandBinding(Func<Action<TEventArgs>, TDelegate> handlerConverter,
                                     Action<TDelegate> attachHandler,
                                     Action<TDelegate> detachHandler,
                                     Action<bool> canExecuteChangedHandler,
                                     Func<TEventArgs, TParam> parameterFunc) {
            if (attachHandler == null) {
                throw new ArgumentNullException("attachHandler");
            }
            if (detachHandler == null) {
                throw new ArgumentNullException("detachHandler");
            }
            if (canExecuteChangedHandler == null) {
                throw new ArgumentNullException("canExecuteChangedHandler");
            }
            if (parameterFunc == null) {
                throw new ArgumentNullException("parameterFunc");
            }
            _detachHandler = detachHandler;
            _canExecuteChangedHandler = canExecuteChangedHandler;
            _parameterFunc = parameterFunc;
            // The method group resolves to the private one-argument ExecuteCommand overload, which
            // matches Action<TEventArgs>. All fields are assigned before attaching, so an event
            // raised immediately finds them ready.
            _handler = handlerConverter(ExecuteCommand);
            attachHandler(_handler);
        }

        public EventToCommandBinding(Func<Action<TEventArgs>, TDelegate> handlerConverter, 
            Action<TDelegate> attachHandler, Action<TDelegate> detachHandler,
            Func<TEventArgs, TParam> parameterFunc) : this(
                handlerConverter, attachHandler,
                detachHandler, Stubs<bool>.NoOp,
                parameterFunc) {}

        public override void DetachBinding() {
            _detachHandler(_handler);
            base.DetachBinding();
        }

        protected override TParam GetParameter() {
            return _parameterFunc(_lastArgs);
        }

        protected override void HandleCanExecuteChanged(bool canExecute) {
            if (_canExecuteChangedHandler != null) {
                _canExecuteChangedHandler(canExecute);
            }
        }

        private void ExecuteCommand(TEventArgs eventArgs) {
            _lastArgs = eventArgs;
            ExecuteCommand();
        }
    }
}
