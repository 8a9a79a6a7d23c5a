/*
 * Declares modal prompts, one per button set. Each takes a message and a caption, and every prompt
 * except ShowOkPrompt returns a DialogResult.
 */
using System.Windows.Forms;

namespace SELVEREN.MvvmLight.CF.Extra
{
    public interface IUserPrompter
    {
        DialogResult ShowAbortRetryIgnorePrompt(string message, string caption);

        DialogResult ShowOkCancelPrompt(string message, string caption);

        void ShowOkPrompt(string message, string caption);

        DialogResult ShowRetryCancelPrompt(string message, string caption);

        DialogResult ShowYesNoCancelPrompt(string message, string caption);

        DialogResult ShowYesNoPrompt(string message, string caption);
    }
}
