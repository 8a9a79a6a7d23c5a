using System.Collections.Generic;
using GalaSoft.MvvmLight.Messaging;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// The constructor is private, so lightboxes are requested only through the static ShowLightbox
    /// methods, which send through the default MVVM Light messenger.
    /// </summary>
    public class LightboxMessage
    {
        private LightboxMessage(Lightboxes lightbox, Dictionary<string, object> bundle, LightboxHost host)
        {
            Lightbox = lightbox;
            Host = host;
            Bundle = bundle;
        }

        /// <summary>
        /// The host of which this lightbox is meant for; lightbox recipients should check this to see if they need to worry about displaying the lightbox
        /// </summary>
        public LightboxHost Host
        {
            get;
            private set;
        }

        public Lightboxes Lightbox
        {
            get;
            private set;
        }

        /// <summary>
        /// The bundle can be null; it is passed unchanged to LightboxFactory.GetLightbox.
        /// </summary>
        public Dictionary<string, object> Bundle
        {
            get;
            private set;
        }

        public static void ShowLightbox(LightboxMessage lightboxMessage)
        {
            Messenger.Default.Send(lightboxMessage);
        }

        /// <summary>
        /// With no host given, the message goes to Generic, which every live host accepts.
        /// </summary>
        public static void ShowLightbox(Lightboxes lightbox, Dictionary<string, object> bundle)
        {
            Messenger.Default.Send(new LightboxMessage(lightbox, bundle, LightboxHost.Generic));
        }

        public static void ShowLightbox(Lightboxes lightbox, Dictionary<string, object> bundle, LightboxHost host)
        {
            Messenger.Default.Send(new LightboxMessage(lightbox, bundle, host));
        }
    }
}
