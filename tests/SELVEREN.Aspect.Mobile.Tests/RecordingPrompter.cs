/*
 * Every prompt, whatever its buttons, appends its message to Messages and returns Answer; captions
 * are dropped.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using SELVEREN.MvvmLight.CF.Extra;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>Answers the program's prompts with a fixed result and keeps their messages.</summary>
    internal sealed class RecordingPrompter : IUserPrompter
    {
        /// <summary>
        /// Messages in the order the prompts were shown; tests compare this list with an exact
        /// array.
        /// </summary>
        public readonly List<string> Messages = new List<string>();

        /// <summary>
        /// Returned by every prompt that has a result; it stays OK unless a test changes it.
        /// </summary>
        public DialogResult Answer = DialogResult.OK;

        private DialogResult Record(string message)
        {
            Messages.Add(message);
            return Answer;
        }

        public DialogResult ShowAbortRetryIgnorePrompt(string message, string caption) { return Record(message); }

        public DialogResult ShowOkCancelPrompt(string message, string caption) { return Record(message); }

        public void ShowOkPrompt(string message, string caption) { Record(message); }

        public DialogResult ShowRetryCancelPrompt(string message, string caption) { return Record(message); }

        public DialogResult ShowYesNoCancelPrompt(string message, string caption) { return Record(message); }

        public DialogResult ShowYesNoPrompt(string message, string caption) { return Record(message); }
    }
}
