/*
 * Base for agents that synchronize data through a map document connection. It exposes a state,
 * cancellation, a validity check and a StateChanged event, and each subclass supplies Synchronize.
 */
using System;


namespace ESRI.ArcGIS.Mobile.MobileServices
{
	public abstract class SyncAgent
	{
		public virtual MapDocumentConnection MapDocumentConnection
		{
            set { ; }
		}

        public SyncState State
        {
            set { ; }
        }

        public bool Canceled
        {
            get { return false; }
        }

		public virtual bool IsValid
		{
            get { return false; }
		}

		/// <summary>
		/// Each subclass performs the work and returns the results of one run.
		/// </summary>
		public abstract SyncResults Synchronize();

		protected virtual void OnStateChanged() { ; }
		public event EventHandler StateChanged
		{
			add { ; }
			remove { ; }
		}

        public void Cancel() { ; }
	}
}
