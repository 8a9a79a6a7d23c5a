using System;
using System.Web;
using System.ComponentModel;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Extensions;

namespace ESRI.ArcGIS.Mobile.Client.Extensions.SignIn
{
    /// <summary>
    /// 
    /// </summary>
    public class SignInExtension : ProjectExtension
    {
        /// <summary>
        /// Initializes a new instance of SignInExtension
        /// </summary>
        public SignInExtension() { }

        /// <summary>
        /// 
        /// </summary>
        protected internal override void Initialize() { }

        /// <summary>
        /// 
        /// </summary>
        protected internal override void OnOwnerInitialized() { }

        /// <summary>
        /// 
        /// </summary>
        protected internal override void Uninitialize() { }

        /// <summary>
        /// 
        /// </summary>
        public string UserID { private set; get; }

        /// <summary>
        /// 
        /// </summary>
        public event EventHandler UserSignedIn;

        /// <summary>
        /// 
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
    }
}
