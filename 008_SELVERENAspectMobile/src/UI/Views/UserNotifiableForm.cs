/*
 * Implements IUserNotifiable on top of MobileFormView by passing each message and caption straight
 * to MessageBox.Show, which is modal, and returning the DialogResult the user picks. Apart from
 * the OK-only prompt, each prompt shows the question icon and differs only in its button set and
 * default button.
 */
using System.Windows.Forms;
using MVCSharpCF.Mobile;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// Base class for mobile view forms and implements IUserNotifiable
    /// </summary>
    public class UserNotifiableForm : MobileFormView, IUserNotifiable
    {
        #region IUserNotifiable Members

        /// <summary>
        /// Returns nothing, so a caller cannot tell how the box was closed. It only informs and
        /// uses the default icon.
        /// </summary>
        public void ShowOkPrompt(string message, string caption)
        {
            MessageBox.Show(message, caption);
        }

        public DialogResult ShowYesNoPrompt(string message, string caption)
        {
            // Button1 makes the first listed button, here Yes, the preselected choice. The
            // OK/Cancel and Retry/Cancel prompts follow the same rule.
            return MessageBox.Show(message, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
        }

        public DialogResult ShowYesNoCancelPrompt(string message, string caption)
        {
            return MessageBox.Show(message, caption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
        }

        public DialogResult ShowOkCancelPrompt(string message, string caption)
        {
            return MessageBox.Show(message, caption, MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
        }

        public DialogResult ShowRetryCancelPrompt(string message, string caption)
        {
            return MessageBox.Show(message, caption, MessageBoxButtons.RetryCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
        }

        public DialogResult ShowAbortRetryIgnorePrompt(string message, string caption)
        {
            // Unlike the other prompts, Button2 preselects Retry rather than Abort.
            return MessageBox.Show(message, caption, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
        }

        #endregion

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // UserNotifiableForm
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
            this.ClientSize = new System.Drawing.Size(240, 294);
            this.Name = "UserNotifiableForm";
            this.ResumeLayout(false);

        }
    }
}
