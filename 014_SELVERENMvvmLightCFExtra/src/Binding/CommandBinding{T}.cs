/*
 * Adds a command parameter of type T. The parameter is read from a delegate on every CanExecute
 * and Execute call, so it reflects whatever the delegate returns at that moment.
 */
using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding {
    public abstract class CommandBinding<T> : CommandBinding {
        private readonly Func<T> _parameterFunc;

        /// <summary>
        /// Leaves the parameter delegate null, so a subclass that uses this constructor must
        /// override GetParameter.
        /// </summary>
        internal CommandBinding() { }

        protected CommandBinding(Func<T> parameterFunc) {
            if (parameterFunc == null) {
                throw new ArgumentNullException("parameterFunc");
            }
            _parameterFunc = parameterFunc;
        }

        public override void InvalidateCanExecute() {
            // Unlike the base version, nothing is reported when no command is registered, so the
            // previous UI state is left as it is.
            if (Command != null) {
                T parameter = GetParameter();
                bool canExecute = Command.CanExecute(parameter);
                CheckCanExecute(canExecute);
            }
        }

        protected override void ExecuteCommand() {
            if (Command != null) {
                Command.Execute(GetParameter());
            }
        }

        protected virtual T GetParameter() {
            return _parameterFunc();
        }
    }
}
