/*
 * Connects one ICommand to a UI element. It listens to the command's CanExecuteChanged, asks the
 * command whether it can run, and passes the answer first to the subclass's
 * HandleCanExecuteChanged and then to each registered PropertyTrigger<bool?>. When the call comes
 * from another thread and a form is set, both steps run on the form's UI thread. Until
 * RegisterCommand is called, InvalidateCanExecute reports false and ExecuteCommand does nothing.
 * DetachBinding unsubscribes from the command and drops the triggers.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using GalaSoft.MvvmLight.Command;

namespace SELVEREN.MvvmLight.CF.Extra.Binding {

    public abstract class CommandBinding : IDetachableBinding {

        /// <summary>
        /// Triggers run in the order they were added, after the subclass handler. Each receives the
        /// result as a non-null bool?, so a trigger whose target is null never matches.
        /// </summary>
        private readonly List<PropertyTrigger<bool?>> _triggers = new List<PropertyTrigger<bool?>>();

        public ICommand Command {
            get; private set;
        }

        internal BindingForm BindingForm {
            get; set;
        }

        public virtual void DetachBinding() {
            DetachCommand();
            if (_triggers != null) {
                _triggers.Clear();
            }
        }

        /// <summary>
        /// With no command registered the state is reported as false, so subclasses and triggers
        /// see "cannot execute".
        /// </summary>
        public virtual void InvalidateCanExecute() {
            if (Command != null) {
                bool canExecute = Command.CanExecute(null);
                CheckCanExecute(canExecute);
            } else {
                CheckCanExecute(false);
            }
        }

        public void AddTrigger(PropertyTrigger<bool?> propertyTrigger) {
            if (propertyTrigger == null) {
                throw new ArgumentNullException("propertyTrigger");
            }
            _triggers.Add(propertyTrigger);
            // The state is re-evaluated right away, so the new trigger and every existing one fire
            // with the current state instead of waiting for the next change.
            InvalidateCanExecute();
        }

        public void RegisterCommand(ICommand command) {
            if (command == null) {
                throw new ArgumentNullException("command");
            }
            // The previous command's subscription is removed first; otherwise the old command
            // would keep invalidating this binding. Registration does not re-evaluate by itself;
            // the state updates on the next CanExecuteChanged or an explicit InvalidateCanExecute
            // call.
            DetachCommand();
            Command = command;
            Command.CanExecuteChanged += OnCommandCanExecuteChanged;
        }

        protected virtual void CheckCanExecute(bool canExecuteNow) {
            // The requery thread calls this path, so control updates are marshalled to the form's
            // UI thread. Triggers are marshalled along with them.
            if (BindingForm != null && BindingForm.InvokeRequired) {
                BindingForm.BeginInvoke(new Action(() => {
                    HandleCanExecuteChanged(canExecuteNow);
                    RunTriggers(canExecuteNow);
                }));
            } else {
                HandleCanExecuteChanged(canExecuteNow);
                RunTriggers(canExecuteNow);
            }
        }

        private void RunTriggers(bool canExecuteNow) {
            foreach (PropertyTrigger<bool?> pt in _triggers) {
                pt.RunTriggerOnValue(canExecuteNow);
            }
        }

        protected abstract void HandleCanExecuteChanged(bool canExecute);

        protected virtual void ExecuteCommand() {
            if (Command != null) {
                Command.Execute(null);
            }
        }

        private void DetachCommand() {
            if (Command != null) {
                Command.CanExecuteChanged -= OnCommandCanExecuteChanged;
                Command = null;
            }
        }

        /// <summary>
        /// Sender and args are ignored and the command is queried again. CheckCanExecute handles
        /// the case where the event was raised off the UI thread.
        /// </summary>
        private void OnCommandCanExecuteChanged(object sender, EventArgs e) {
            InvalidateCanExecute();
        }
    }
}
