/*
 * Request that closes a named version of a workspace on the server through the request's server
 * connection. ExecuteAsync checks for cancellation before and after reporting the start step, then
 * makes the server call. Every path raises completion, and a thrown exception is passed to
 * completion rather than escaping. OnCancel aborts the server connection.
 */
using System;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// A Request object for closing a version on the server.
    /// </summary>
    [Obsolete]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class CloseVersionRequest : Request
    {
        #region Constructor

        internal CloseVersionRequest(MobileService mobileService, 
            Workspace workspace, string versionName, CloseVersionActions closeAction, 
            object userState)
            : base(mobileService, mobileService.RequestManager, userState)
        {
            m_closeAction = closeAction;
            // Holds a new Workspace built from the given one rather than the caller's object.
            m_workspace = new Workspace(workspace);
            m_versionName = versionName;
        }

        internal override void ExecuteAsync()
        {
            // The timer starts before the cancel check, so canceled requests are timed too.
            Statistics.StartTimer();
            if (Canceled)
            {
                OnRequestCompleted();
                return;
            }
            
            OnRequestProgressChanged(RequestProgressStep.StartProcessing, null);

            try
            {
                // A second check catches a cancel that arrives while progress is being reported.
                if (Canceled)
                {
                    OnRequestCompleted();
                    return;
                }

                // do the work
                ServerConnection.CloseVersion(m_workspace, m_closeAction, m_versionName);

                OnRequestCompleted();
            }
            catch (Exception error)
            {
                // Server errors end the request through the error overload of completion.
                OnRequestCompleted(error);
            }
        }

        internal override void OnCancel()
        {
            ServerConnection.Abort();
        }

        private CloseVersionActions m_closeAction;
        private Workspace m_workspace;
        private string m_versionName;
        #endregion

        #region Properties
        /// <summary>
        /// Gets the workspace of the request.
        /// </summary>
        public Workspace Workspace
        {
            get { return m_workspace; }
        }

        /// <summary>
        /// Gets the versionName of the request.
        /// </summary>
        public string VersionName
        {
            get { return m_versionName; }
        }

        /// <summary>
        /// Gets the close action of the request.
        /// </summary>
        public CloseVersionActions CloseAction
        {
            get { return m_closeAction; }
        }
        #endregion
    }
}
