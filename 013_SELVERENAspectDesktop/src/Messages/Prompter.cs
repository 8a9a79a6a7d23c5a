/*
 * Static helpers that show a modal WPF MessageBox with a fixed button set for each method family,
 * optionally with an icon or a caption. Overloads without a caption use Resources.ProductName as
 * the title. The OK-only helpers return nothing. The other families return the user's
 * MessageBoxResult and preselect the non-committing answer as the default button: Cancel for
 * OK/Cancel and Yes/No/Cancel, and No for Yes/No.
 */
#region

using System.Windows;
using SELVEREN.Aspect.Properties;

#endregion

namespace SELVEREN.Aspect.Desktop.Messages
{
    /// <summary>
    /// Each of the four families has four overloads: message only, message with icon, message with
    /// caption, and message with caption and icon; the ones without an icon show none.
    /// </summary>
    public static class Prompter
    {
        /// <summary>
        /// Returns nothing because an OK-only box has one outcome; the call blocks until the box is
        /// dismissed.
        /// </summary>
        public static void ShowOkPrompt(string message)
        {
            MessageBox.Show(message, Resources.ProductName, MessageBoxButton.OK);
        }

        public static void ShowOkPrompt(string message, MessageBoxImage messageBoxImage)
        {
            MessageBox.Show(message, Resources.ProductName, MessageBoxButton.OK, messageBoxImage);
        }

        /// <summary>
        /// A caption argument replaces the product-name title entirely rather than adding to it.
        /// </summary>
        public static void ShowOkPrompt(string message, string caption)
        {
            MessageBox.Show(message, caption, MessageBoxButton.OK);
        }

        public static void ShowOkPrompt(string message, string caption, MessageBoxImage messageBoxImage)
        {
            MessageBox.Show(message, caption, MessageBoxButton.OK, messageBoxImage);
        }

        /// <summary>
        /// Cancel is passed as the default result, so pressing Enter without moving focus answers
        /// Cancel rather than OK.
        /// </summary>
        public static MessageBoxResult ShowOkCancelPrompt(string message)
        {
            return MessageBox.Show(message, Resources.ProductName, MessageBoxButton.OKCancel,
                MessageBoxImage.None, MessageBoxResult.Cancel);
        }

        public static MessageBoxResult ShowOkCancelPrompt(string message, MessageBoxImage messageBoxImage)
        {
            return MessageBox.Show(message, Resources.ProductName, MessageBoxButton.OKCancel, messageBoxImage,
                MessageBoxResult.Cancel);
        }

        public static MessageBoxResult ShowOkCancelPrompt(string message, string caption)
        {
            return MessageBox.Show(message, caption, MessageBoxButton.OKCancel, MessageBoxImage.None,
                MessageBoxResult.Cancel);
        }

        public static MessageBoxResult ShowOkCancelPrompt(string message, string caption, MessageBoxImage messageBoxImage)
        {
            return MessageBox.Show(message, caption, MessageBoxButton.OKCancel, messageBoxImage,
                MessageBoxResult.Cancel);
        }

        /// <summary>
        /// No is the default result, so a plain Enter press returns No rather than Yes.
        /// </summary>
        public static MessageBoxResult ShowYesNoPrompt(string message)
        {
            return MessageBox.Show(message, Resources.ProductName, MessageBoxButton.YesNo, MessageBoxImage.None,
                MessageBoxResult.No);
        }

        public static MessageBoxResult ShowYesNoPrompt(string message, MessageBoxImage messageBoxImage)
        {
            return MessageBox.Show(message, Resources.ProductName, MessageBoxButton.YesNo, messageBoxImage,
                MessageBoxResult.No);
        }

        public static MessageBoxResult ShowYesNoPrompt(string message, string caption)
        {
            return MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.None, MessageBoxResult.No);
        }

        public static MessageBoxResult ShowYesNoPrompt(string message, string caption, MessageBoxImage messageBoxImage)
        {
            return MessageBox.Show(message, caption, MessageBoxButton.YesNo, messageBoxImage, MessageBoxResult.No);
        }

        /// <summary>
        /// The result can be Yes, No or Cancel, and Enter alone gives Cancel.
        /// </summary>
        public static MessageBoxResult ShowYesNoCancelPrompt(string message)
        {
            return MessageBox.Show(message, Resources.ProductName, MessageBoxButton.YesNoCancel, MessageBoxImage.None,
                MessageBoxResult.Cancel);
        }

        public static MessageBoxResult ShowYesNoCancelPrompt(string message, MessageBoxImage messageBoxImage)
        {
            return MessageBox.Show(message, Resources.ProductName, MessageBoxButton.YesNoCancel, messageBoxImage,
                MessageBoxResult.Cancel);
        }

        public static MessageBoxResult ShowYesNoCancelPrompt(string message, string caption)
        {
            return MessageBox.Show(message, caption, MessageBoxButton.YesNoCancel, MessageBoxImage.None,
                MessageBoxResult.Cancel);
        }

        public static MessageBoxResult ShowYesNoCancelPrompt(string message, string caption,
            MessageBoxImage messageBoxImage)
        {
            return MessageBox.Show(message, caption, MessageBoxButton.YesNoCancel, messageBoxImage,
                MessageBoxResult.Cancel);
        }
    }
}
