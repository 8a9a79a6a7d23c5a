/*
 * Shows a message in a lightbox. The host calls OnLightboxLoad with a bundle, usually one built by
 * GetLightboxBundle, and that sets Message and raises a change notification for bound views.
 * CloseCommand raises HideRequested so that the host can close the lightbox. A null bundle falls
 * back to DefaultMessage.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Properties;
using SELVEREN.Common;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class FreeVersionMessageViewModel : ViewModelBase, ILightbox
    {
        #region Fields

        private const string MESSAGE_KEY = "Message";
        /// <summary>
        /// This is public, static and not readonly, so any code can replace the text shown for a
        /// null bundle. It is built once, with the product name from the resources.
        /// </summary>
        public static string DefaultMessage = string.Format("Feature not available in the free version of {0}. " +
                                       "To use this feature contact sales@vendor.example or call 555-010-0100.", Resources.ProductName);
        private string _message;
        private ICommand _closeCommand;

        #endregion

        #region Public Event Handlers

        public event EventHandler<LightboxHideEventArgs> HideRequested;

        #endregion

        #region ILightbox Members

        public void OnLightboxLoad(Dictionary<string, object> bundle)
        {
            if (bundle == null)
            {
                Message = DefaultMessage;
                return;
            }
            
            object valueObject; 
            // If the key is missing, valueObject stays null.
            bundle.TryGetValue(MESSAGE_KEY, out valueObject);

            // A missing key or a value that is not a string sets Message to null, not to
            // DefaultMessage.
            Message = valueObject as string; 
        }

        #endregion

        #region Public Properties
        
        public string Message
        {
            get
            {
                return _message;
            }

            set
            {
                _message = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName<string>(() => Message));
            }
        }

        /// <summary>
        /// Gets the CloseCommand.
        /// </summary>
        /// <value>A command that when enabled will close the window.</value>
        public ICommand CloseCommand
        {
            get
            {
                // The command is created on the first get and cached, so every later get returns
                // the same instance.
                return _closeCommand ?? (_closeCommand = new RelayCommand(Hide));
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Hides this instance.
        /// </summary>
        private void Hide()
        {
            // With no subscribers the event is null, and invoking it directly would throw a
            // NullReferenceException.
            if (HideRequested != null)
                HideRequested(this, LightboxHideEventArgs.Empty);
        }

        /// <summary>
        /// The bundle uses the same MESSAGE_KEY that OnLightboxLoad reads, so the two stay in step.
        /// </summary>
        public static Dictionary<string, object> GetLightboxBundle(string message)
        {
            return new Dictionary<string, object>
                {
                    { MESSAGE_KEY, message } 
                };
        }

        #endregion
    }
}
