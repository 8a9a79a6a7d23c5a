/*
 * Implements IUserPrompter with MessageBox.Show. Each method picks a button set, shows a question
 * icon and returns the user's DialogResult. The exception is ShowOkPrompt, which shows a plain
 * message and returns nothing. Default gives a shared instance that is created on first use and
 * reused afterwards.
 */
using System.Windows.Forms;

namespace SELVEREN.MvvmLight.CF.Extra {
    public class MessageBoxPrompter :IUserPrompter {

        private static MessageBoxPrompter _prompter;


        public static MessageBoxPrompter Default {
            get { return _prompter ?? (_prompter = new MessageBoxPrompter()); }
        }

        public DialogResult ShowAbortRetryIgnorePrompt(string message, string caption) {
            // Button2 makes Retry, the middle button, the default, so pressing Enter retries
            // rather than aborts.
            return MessageBox.Show(message, caption, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Question,
                                   MessageBoxDefaultButton.Button2);
        }

        public DialogResult ShowOkCancelPrompt(string message, string caption) {
            // Button1 makes OK the default button.
            return MessageBox.Show(message, caption, MessageBoxButtons.OKCancel, MessageBoxIcon.Question,
                         MessageBoxDefaultButton.Button1);
        }

        public void ShowOkPrompt(string message, string caption) {
            // Uses the two-argument overload, which shows only an OK button; the result is
            // discarded.
            MessageBox.Show(message, caption);
        }

        public DialogResult ShowRetryCancelPrompt(string message, string caption) {
            return MessageBox.Show(message, caption, MessageBoxButtons.RetryCancel, MessageBoxIcon.Question,
                         MessageBoxDefaultButton.Button1);
        }

        public DialogResult ShowYesNoCancelPrompt(string message, string caption) {
            // Button1 makes Yes the default, so pressing Enter answers Yes.
            return MessageBox.Show(message, caption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question,
                         MessageBoxDefaultButton.Button1);
        }

        public DialogResult ShowYesNoPrompt(string message, string caption) {
            return MessageBox.Show(message, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                         MessageBoxDefaultButton.Button1);
        }
    }
}
