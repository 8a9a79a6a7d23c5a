using System.Windows.Forms;
using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract for the display of alert boxes, for use by views
    /// an by controllers.  A view displays these, but the controller must
    /// notify the view to call the methods.
    /// </summary>
    public interface IUserNotifiable : IView
    {
        /// <summary>
        /// Shows an alert message box with a single OK button.
        /// </summary>
        /// <param name="message">The message to display.</param>
        /// <param name="caption">The caption of the message box.</param>
        void ShowOkPrompt(string message, string caption);

        /// <summary>
        /// Shows an alert message box with Yes and No buttons.
        /// </summary>
        /// <param name="message">The message to display.</param>
        /// <param name="caption">The caption of the message box.</param>
        /// <returns>The <see cref="DialogResult"/> of the selection 
        /// by the user.</returns>
        DialogResult ShowYesNoPrompt(string message, string caption);

        /// <summary>
        /// Shows an alert message box with Yes, No, and Cancel buttons.
        /// </summary>
        /// <param name="message">The message to display.</param>
        /// <param name="caption">The caption of the message box.</param>
        /// <returns>The <see cref="DialogResult"/> of the selection 
        /// by the user.</returns>
        DialogResult ShowYesNoCancelPrompt(string message, string caption);

        /// <summary>
        /// Shows an alert message box with OK and Cancel buttons.
        /// </summary>
        /// <param name="message">The message to display.</param>
        /// <param name="caption">The caption of the message box.</param>
        /// <returns>The <see cref="DialogResult"/> of the selection 
        /// by the user.</returns>
        DialogResult ShowOkCancelPrompt(string message, string caption);

        /// <summary>
        /// Shows an alert message box with Retry and Cancel buttons.
        /// </summary>
        /// <param name="message">The message to display.</param>
        /// <param name="caption">The caption of the message box.</param>
        /// <returns>The <see cref="DialogResult"/> of the selection 
        /// by the user.</returns>
        DialogResult ShowRetryCancelPrompt(string message, string caption);

        /// <summary>
        /// Shows an alert message box with Abort, Retry and Ignore buttons.
        /// </summary>
        /// <param name="message">The message to display.</param>
        /// <param name="caption">The caption of the message box.</param>
        /// <returns>The <see cref="DialogResult"/> of the selection 
        /// by the user.</returns>
        DialogResult ShowAbortRetryIgnorePrompt(string message, string caption);
    }
}
