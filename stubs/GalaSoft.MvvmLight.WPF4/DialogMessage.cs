// Stand-in for MVVM Light 4's WPF DialogMessage, which the served MVVM Light 5 no longer has: a
// message asking the view to show a message box and to hand the user's answer to a callback.
using System;
using System.Windows;
using GalaSoft.MvvmLight.Messaging;

namespace GalaSoft.MvvmLight.Messaging
{
    public class DialogMessage : GenericMessage<string>
    {
        public DialogMessage(string content, Action<MessageBoxResult> callback)
            : base(content)
        {
            Callback = callback;
        }

        public MessageBoxButton Button { get; set; }

        public Action<MessageBoxResult> Callback { get; private set; }

        public string Caption { get; set; }

        /// <summary>Hands the user's answer to the callback, if there is one.</summary>
        public void ProcessCallback(MessageBoxResult result)
        {
            if (Callback != null)
            {
                Callback(result);
            }
        }
    }
}
