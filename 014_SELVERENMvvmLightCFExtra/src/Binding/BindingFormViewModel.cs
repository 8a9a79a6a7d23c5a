using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Windows.Forms;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// Represents a view model that can be attached to a <see cref="BindingForm"/> instance.
    /// </summary>
    public class BindingFormViewModel : ViewModelBase
    {
        /// <summary>
        /// The command that cancels the current form.
        /// </summary>
        private ICommand _cancelCommand;

        /// <summary>
        /// The command that closes the current form.
        /// </summary>
        private ICommand _closeCommand;

        /// <summary>
        /// Initializes a new instance of the <see cref="BindingFormViewModel"/> class.
        /// </summary>
        public BindingFormViewModel()
        {
            // Defaults to true for every instance.
            CleanupOnDetach = true;
        }

        /// <summary>
        /// Gets the cancel command.
        /// </summary>
        /// <value>The cancel command.</value>
        public ICommand CancelCommand
        {
            // Created on first access and cached, so every caller gets the same command instance.
            get { return _cancelCommand ?? (_cancelCommand = new RelayCommand(CancelForm)); }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [cleanup on detach].
        /// </summary>
        /// <value><c>true</c> if [cleanup on detach]; otherwise, <c>false</c>.</value>
        public bool CleanupOnDetach { get; set; }

        /// <summary>
        /// Gets the close command.
        /// </summary>
        /// <value>The close command.</value>
        public ICommand CloseCommand
        {
            // Created on first access and cached. It closes with DialogResult.OK.
            get { return _closeCommand ?? (_closeCommand = new RelayCommand(CloseForm)); }
        }

        /// <summary>
        /// Gets the parent form.
        /// </summary>
        public BindingForm ParentForm { get; set; }

        /// <summary>
        /// Cancels the form by closing it with a result of <see cref="DialogResult.Cancel"/>.
        /// </summary>
        /// <exception cref="InvalidOperationException">Thrown if attempting to call this method before ParentForm has been set.</exception>
        public virtual void CancelForm()
        {
            // CancelForm is virtual and CancelCommand binds to it, so an override also runs when
            // the command executes.
            CloseForm(DialogResult.Cancel);
        }

        /// <summary>
        /// Begins asynchronously executing the specified method on the parent binding form's thread.
        /// </summary>
        /// <param name="method">The method to execute using the a parent's thread.</param>
        /// <returns>An <see cref="T:System.IAsyncResult"/> interface that represents the result of the asynchronous operation.</returns>
        /// <exception cref="InvalidOperationException">Thrown if attempting to call this method before ParentForm has been set.</exception>
        public object BeginInvokeOnParent(Delegate method)
        {
            // Every Invoke helper throws when no parent is attached rather than running the
            // delegate on the calling thread.
            if (ParentForm == null)
            {
                throw new InvalidOperationException("There is no attached parent.");
            }

            // Queues the delegate on the form's thread and returns without waiting for it to run.
            return ParentForm.BeginInvoke(method);
        }

        /// <summary>
        /// Begins asynchronously executing the specified method on the parent binding form's thread.
        /// </summary>
        /// <param name="method">The method to execute using the a parent's thread.</param>
        /// <param name="args">An array of objects to pass as arguments to the specified method.</param>
        /// <returns>An <see cref="T:System.IAsyncResult"/> interface that represents the result of the asynchronous operation.</returns>
        /// <exception cref="InvalidOperationException">Thrown if attempting to call this method before ParentForm has been set.</exception>
        public object BeginInvokeOnParent(Delegate method, object[] args)
        {
            if (ParentForm == null)
            {
                throw new InvalidOperationException("There is no attached parent.");
            }

            return ParentForm.BeginInvoke(method, args);
        }

        /// <summary>
        /// Closes this instance of the view.
        /// </summary>
        public void CloseForm()
        {
            CloseForm(DialogResult.OK);
        }

        /// <summary>
        /// Closes the form with the specified result.
        /// </summary>
        /// <param name="result">The result.</param>
        /// <exception cref="InvalidOperationException">Thrown if attempting to call this method before ParentForm has been set.</exception>
        public void CloseForm(DialogResult result)
        {
            // Both CloseForm overloads and CancelForm end here, so all of them require ParentForm.
            if (ParentForm == null)
            {
                throw new InvalidOperationException("There is no attached parent.");
            }

            // The order is focus, then result, then Close. DialogResult is set before Close so a
            // ShowDialog caller receives it.
            ParentForm.Focus();
            ParentForm.DialogResult = result;
            ParentForm.Close();
        }

        /// <summary>
        /// Gets a wait cursor helper object that is disposed at end of scope.
        /// </summary>
        /// <returns>A <see cref="WaitCursor"/> instance.</returns>
        public WaitCursor GetWaitCursor()
        {
            // Returns a new instance each call. The cursor changes only after Enable, and the
            // caller must Dispose it to restore the default cursor.
            return new WaitCursor();
        }

        /// <summary>
        /// Hides the input panel.
        /// </summary>
        public void HideInputPanel()
        {
            // With no parent this is silently a no-op, unlike the close and invoke methods, which
            // throw.
            if (ParentForm != null)
            {
                ParentForm.HideSip();
            }
        }

        /// <summary>
        /// Synchronously invokes the specfied method on the parent binding form's thread.
        /// </summary>
        /// <param name="method">The method to execute using the a parent's thread.</param>
        /// <returns>The return value from the delegate being invoked or <b>null</b> if the delegate has no return value.</returns>
        /// <exception cref="InvalidOperationException">Thrown if attempting to call this method before ParentForm has been set.</exception>
        public object InvokeOnParent(Delegate method)
        {
            if (ParentForm == null)
            {
                throw new InvalidOperationException("There is no attached parent.");
            }

            // Blocks until the delegate finishes on the form's thread and returns its result.
            return ParentForm.Invoke(method);
        }

        /// <summary>
        /// Synchronously invokes the specfied method on the parent binding form's thread.
        /// </summary>
        /// <param name="method">The method to execute using the a parent's thread.</param>
        /// <param name="args">An array of objects to pass as arguments to the given method.</param>
        /// <returns>The return value from the delegate being invoked or <b>null</b> if the delegate has no return value.</returns>
        /// <exception cref="InvalidOperationException">Thrown if attempting to call this method before ParentForm has been set.</exception>
        public object InvokeOnParent(Delegate method, object[] args)
        {
            if (ParentForm == null)
            {
                throw new InvalidOperationException("There is no attached parent.");
            }

            return ParentForm.Invoke(method, args);
        }

        /// <summary>
        /// Shows the input panel.
        /// </summary>
        public void ShowInputPanel()
        {
            // With no parent this is silently a no-op.
            if (ParentForm != null)
            {
                ParentForm.ShowSip();
            }
        }

        /// <summary>
        /// Revalidates this instance for any new binding errors. This is shorthand for this.ParentForm.ValidateBindings();.
        /// </summary>
        protected void Revalidate()
        {
            // There is no parent check, so calling this before ParentForm is set throws
            // NullReferenceException.
            ParentForm.ValidateBindings();
        }
    }
}
