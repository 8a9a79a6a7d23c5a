/*
 * Provides a base view model that shows one lightbox at a time. It can be asked to do so by a
 * derived class or by a LightboxMessage sent through the default MVVM Light messenger.
 * ShowLightbox builds the lightbox through LightboxFactory, subscribes to its view model's
 * HideRequested event and publishes its view through LightboxContent. When the lightbox asks to
 * hide, the OnLightboxHide hook runs first and HideLightbox then clears the state. The messenger
 * registration made in the constructor lasts until Cleanup.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Views;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class LightboxHostViewModelBase : ViewModelBase
    {
        private ILightboxView _lightboxContent;
        private readonly LightboxHost _lightboxHost;

        /// <summary>
        /// Event data for LightboxContentChanged; IsVisible is true whenever the new content is
        /// non-null.
        /// </summary>
        protected class LightboxContentChangedArgs : EventArgs
        {
            private readonly bool _isVisible;
            private readonly object _lightboxContent;

            public LightboxContentChangedArgs(bool isVisible, object lightboxContent)
            {
                _isVisible = isVisible;
                _lightboxContent = lightboxContent;
            }

            public bool IsVisible
            {
                get { return _isVisible; }
            }

            /// <summary>
            /// Uses an as-cast, so content that is not a WPF Control comes back as null even when
            /// IsVisible is true.
            /// </summary>
            public Control LightboxContent
            {
                get { return _lightboxContent as Control; }
            }
        }

        /// <summary>
        /// Gets or sets the current lightbox being displayed; can be null
        /// </summary>
        public Lightbox CurrentLightbox
        {
            get;
            protected set;
        }

        /// <summary>
        /// Initializes a new instance of the LightboxHostViewModelBase class.
        /// </summary>
        public LightboxHostViewModelBase(LightboxHost lightboxHost)
        {
            _lightboxHost = lightboxHost;
            // Registers this instance for every LightboxMessage; Cleanup removes the registration.
            Messenger.Default.Register<LightboxMessage>(this, OnLightboxMessageReceived);
        }

        public override void Cleanup()
        {
            base.Cleanup();
            Messenger.Default.Unregister<LightboxMessage>(this);
        }

        private void OnLightboxMessageReceived(LightboxMessage msg)
        {
            // Hosts ignore messages aimed at another host; a message marked Generic is shown by
            // every registered host.
            if (msg.Host == _lightboxHost || msg.Host == LightboxHost.Generic)
            {
                ShowLightbox(msg.Lightbox, msg.Bundle);
            }
        }

        public ILightboxView LightboxContent
        {

            get
            {
                return _lightboxContent;
            }
            set
            {
                var lightboxContent = _lightboxContent;
                _lightboxContent = value;
                // The protected event fires only when the reference actually changes, but both
                // property notifications are raised on every set, including null to null.
                if (lightboxContent != _lightboxContent && LightboxContentChanged != null)
                {
                    LightboxContentChanged(this,
                                           new LightboxContentChangedArgs(
                                               _lightboxContent != null, _lightboxContent));
                }
                RaisePropertyChanged("LightboxContent");
                RaisePropertyChanged("IsLightboxVisible");
            }
        }

        public bool IsLightboxVisible
        {
            get
            {
                return LightboxContent != null;
            }
        }

        /// <summary>
        /// Derived classes use this to react to the lightbox appearing or disappearing, for example
        /// by disabling other controls.
        /// </summary>
        protected event EventHandler<LightboxContentChangedArgs> LightboxContentChanged;

        protected void ShowLightbox(Lightboxes lightbox)
        {
            ShowLightbox(lightbox, null);
        }

        protected void ShowLightbox(Lightboxes lightbox, Dictionary<string, object> bundle)
        {
            // Detaches from the lightbox being replaced, so a later hide request from it can no
            // longer close the new one.
            if (CurrentLightbox != null) CurrentLightbox.ViewModel.HideRequested -= OnLightboxHideRequested;
            CurrentLightbox = LightboxFactory.GetLightbox(lightbox, bundle);
            CurrentLightbox.ViewModel.HideRequested += OnLightboxHideRequested;
            LightboxContent = CurrentLightbox.View;
        }

        private void OnLightboxHideRequested(object sender, LightboxHideEventArgs e)
        {
            // The hook runs before HideLightbox, so CurrentLightbox still refers to the lightbox
            // being closed while overrides execute.
            OnLightboxHide(CurrentLightbox, e);
            HideLightbox();
        }

        protected virtual void OnLightboxHide(Lightbox lightboxBeingHidden, LightboxHideEventArgs lightboxHideEventArgs)
        {
        }

        protected void HideLightbox()
        {
            // Unsubscribes before the references are cleared, so a hidden lightbox raising
            // HideRequested again has no effect.
            if (CurrentLightbox != null)
            {
                CurrentLightbox.ViewModel.HideRequested -= OnLightboxHideRequested;
            }
            LightboxContent = null;
            CurrentLightbox = null;
        }
    }
}
