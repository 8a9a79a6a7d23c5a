namespace ESRI.ArcGIS.Mobile.MapActions {
	using System;
	using System.ComponentModel;
    using System.Windows.Forms;

	/// <summary>
	/// Handles actions related to a <see cref="Map"/> object.
	/// </summary>
    [DesignerCategory("code")]
	public abstract class MapAction : Component {

		#region Constants

		/// <summary>
		/// Event identifier corresponding to the <see cref="MapAction"/> being activated.
		/// </summary>
		public const int Activating = 0x3e8;

		/// <summary>
		/// Event identifier corresponding to the <see cref="MapAction"/> being deactivated.
		/// </summary>
		public const int Deactivating = 0x3e9;

		/// <summary>
		/// Event identifier corresponding to the <see cref="MapAction"/> being activated.
		/// </summary>
		public const int Activated = 0x3ea;

		/// <summary>
		/// Event identifier corresponding to the <see cref="MapAction"/> being deactivated.
		/// </summary>
		public const int Deactivated = 0x3eb;

		/// <summary>
        /// Event identifier corresponding to the <see cref="MapAction"/> being Canceled.
		/// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
		[Obsolete("Use Canceled instead.")]
		public const int Cancelled = 0x3ec;

		/// <summary>
		/// Event identifier corresponding to the <see cref="MapAction"/> being Canceled.
		/// </summary>
		public const int Canceled = 0x3ec;

		/// <summary>
		/// Event identifier corresponding to the <see cref="MapAction"/> being completed.
		/// </summary>
		public const int Completed = 0x3ed;

		#endregion

		private bool m_active;
		/// <summary>
		/// Fixed at construction. It decides whether SetMap hooks the map's Paint event and whether
		/// OnPaint forwards to OnMapPaint.
		/// </summary>
		private bool m_raisePaintEvent;

		#region MapActionStatusChanged Event

		/// <summary>
		/// Indicates the <see cref="MapAction"/> state has changed.
		/// </summary>
		public event EventHandler<MapActionStatusChangedEventArgs> StatusChanged;

		#endregion

		/// <summary/>
		protected MapAction() {
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="MapAction">MapAction</see> class.
		/// </summary>
		/// <param name="raisePaintEvent">
		/// Indicates whether the MapAction should raise <see cref="MapAction.OnMapPaint"/> events.
		/// </param>
		protected MapAction(bool raisePaintEvent)
			: this() {
			m_raisePaintEvent = raisePaintEvent;
		}

        /// <summary>
        /// Swaps the map this action listens to. Assigning the same map does nothing, so no
        /// Canceled status is raised.
        /// </summary>
        internal void SetMap(Map map)
        {
            if (Map == map)
                return;

            // Runs before Map changes, so overrides see the old map in Map and the new one in the
            // parameter.
            OnSetMap(map);

            // Any action in progress on the old map is cancelled before the switch.
            Cancel();

            // Paint is unhooked from the old map and hooked to the new one only when paint events
            // were requested, so the handler is never attached twice.
            if (Map != null && m_raisePaintEvent)
                Map.Paint -= OnPaint;

            Map = map;

            if (Map != null && m_raisePaintEvent)
                Map.Paint += OnPaint;
        }

        /// <summary>
		/// Gets the <see cref="Map"/> that this object is associated with.
		/// </summary>
        public Map Map { get; private set; }

        private void OnPaint(object sender, MapPaintEventArgs e)
        {
            // Checks the flag again, so OnMapPaint is not called when the action was built without
            // paint events.
            if (m_raisePaintEvent)
                OnMapPaint(e);
        }

        /// <summary>
		/// Raises the <see cref="MapAction.SetMap"/> method.
		/// </summary>
		/// <param name="map">A <see cref="Map"/> object.</param>
		protected virtual void OnSetMap(Map map) {
		}

		/// <summary>
		/// Indicates if an action is in progress.
		/// </summary>
		/// <remarks>
		/// This property should be set to <see langword="true"/> when the current action starts and <see langword="false"/> when it completes.
		/// </remarks>
		public bool ActionInProgress { get; protected set; }

		/// <summary>
		/// Specifies the active state of the MapAction.
		/// </summary>
		public bool Active {
			get { return m_active; }
            internal set {
                // Setting the current value raises no status events.
                if (value == m_active)
                    return;

                // The order is Activating, then storing the value, then Activated, so
                // OnActiveChanged overrides already read the new Active value.
                OnActiveChanging(value);
                m_active = value;
                OnActiveChanged(value);
                // Cleared after OnActiveChanged, so Deactivated handlers still see the action as
                // in progress.
                if (!m_active && ActionInProgress)
                    ActionInProgress = false;
            }
		}

		/// <summary>
		/// Raises the <see cref="MapAction.Active"/> setter prior to its execution.
		/// </summary>
		/// <param name="active">A boolean indicating the prospective value of <see cref="MapAction.Active"/>.</param>
		protected virtual void OnActiveChanging(bool active) {
			// Overrides must call the base method, or StatusChanged never receives Activating and
			// Deactivating.
			this.OnStatusChanged(active ? MapAction.Activating : MapAction.Deactivating);
		}

		/// <summary>
		/// Raises the <see cref="MapAction.Active"/> setter after its execution.
		/// </summary>
		/// <param name="active">A boolean indicating the new value of <see cref="MapAction.Active"/>.</param>
		protected virtual void OnActiveChanged(bool active) {
			// Overrides must call the base method, or StatusChanged never receives Activated and
			// Deactivated.
			this.OnStatusChanged(active ? MapAction.Activated : MapAction.Deactivated);
		}

        /// <summary>
        /// Handles the <see cref="Map.DoubleClick"/> event.
        /// </summary>
        /// <param name="e">
        /// A <see cref="EventArgs">EventArgs</see> object.
        /// </param>
        internal void OnDoubleClick(EventArgs e)
        {
            // These internal entry points only forward to the protected virtual handlers, which do
            // nothing unless overridden.
            OnMapDoubleClick(e);
        }

        /// <summary>
        /// Handles the <see cref="Map.MouseMove"/> event.
        /// </summary>
        /// <param name="e">
        /// A <see cref="MapMouseEventArgs">MapMouseEventArgs</see> object.
        /// </param>
        internal void OnMouseMove(MapMouseEventArgs e)
        {
            OnMapMouseMove(e);
        }	

		/// <summary>
		/// Handles the <see cref="Map.MouseUp"/> event.
		/// </summary>
		/// <param name="e">
		/// A <see cref="MapMouseEventArgs">MapMouseEventArgs</see> object.
		/// </param>
        internal void OnMouseUp(MapMouseEventArgs e)
        {
            OnMapMouseUp(e);
        }
	
		/// <summary>
		/// Handles the <see cref="Map.MouseDown"/> event.
		/// </summary>
		/// <param name="e">
		/// A <see cref="MapMouseEventArgs">MapMouseEventArgs</see> object.
		/// </param>
        internal void OnMouseDown(MapMouseEventArgs e)
        {
            OnMapMouseDown(e);
        }

        /// <summary>
        /// Handles the <see cref="Map.KeyDown"/> event.
        /// </summary>
        /// <param name="e">
        /// A <see cref="KeyEventArgs"/> object.
        /// </param>
        internal void OnKeyDown(KeyEventArgs e)
        {
            OnMapKeyDown(e);
        }

        /// <summary>
        /// Handles the <see cref="Map.KeyUp"/> event.
        /// </summary>
        /// <param name="e">
        /// A <see cref="KeyEventArgs"/> object.
        /// </param>
        internal void OnKeyUp(KeyEventArgs e)
        {
            OnMapKeyUp(e);
        }


        /// <summary>
        /// Handles the <see cref="Map.KeyPress"/> event.
        /// </summary>
        /// <param name="e">
        /// A <see cref="KeyPressEventArgs"/> object.
        /// </param>
        internal void OnKeyPress(KeyPressEventArgs e)
        {
            OnMapKeyPress(e);
        }

        /// <summary>
        /// Raises the <see cref="Map.DoubleClick"/> event.
        /// </summary>
        /// <param name="e">
        /// <see cref="EventArgs">EventArgs</see> object.
        /// </param>
        protected virtual void OnMapDoubleClick(EventArgs e)
        {
        }

        /// <summary>
        /// Raises the <see cref="Map.MouseMove"/> event.
        /// </summary>
        /// <param name="e">
        /// <see cref="MapMouseEventArgs">MapMouseEventArgs</see> object.
        /// </param>
        protected virtual void OnMapMouseMove(MapMouseEventArgs e)
        {
        }

        /// <summary>
        /// Raises the <see cref="Map.MouseUp"/> event.
        /// </summary>
        /// <param name="e">
        /// <see cref="MapMouseEventArgs">MapMouseEventArgs</see> object.
        /// </param>
        protected virtual void OnMapMouseUp(MapMouseEventArgs e)
        {
        }

        /// <summary>
        /// Raises the <see cref="Map.MouseDown"/> event.
        /// </summary>
        /// <param name="e">
        /// <see cref="MapMouseEventArgs">MapMouseEventArgs</see> object.
        /// </param>
        protected virtual void OnMapMouseDown(MapMouseEventArgs e)
        {
        }

        /// <summary>
        /// Handles the <see cref="Map.KeyDown"/> event.
        /// </summary>
        /// <param name="e">
        /// A <see cref="KeyEventArgs"/> object.
        /// </param>
        protected virtual void OnMapKeyDown(KeyEventArgs e)
        {
        }

        /// <summary>
        /// Handles the <see cref="Map.KeyUp"/> event.
        /// </summary>
        /// <param name="e">
        /// A <see cref="KeyEventArgs"/> object.
        /// </param>
        protected virtual void OnMapKeyUp(KeyEventArgs e)
        {
        }


        /// <summary>
        /// Handles the <see cref="Map.KeyPress"/> event.
        /// </summary>
        /// <param name="e">
        /// A <see cref="KeyPressEventArgs"/> object.
        /// </param>
        protected virtual void OnMapKeyPress(KeyPressEventArgs e)
        {
        }

        /// <summary>
        /// Handles the Map's Paint event at times appropriate for the specific MapAction.
        /// </summary>
        /// <param name="e">a valid <see cref="MapPaintEventArgs"/> object</param>
        protected virtual void OnMapPaint(MapPaintEventArgs e)
        {
        }

		/// <summary>
		/// Cancels the current action.
		/// </summary>
		public virtual void Cancel() {
			// Overrides should call the base so Canceled still reaches StatusChanged; SetMap calls
			// Cancel on every map change.
			OnStatusChanged(MapAction.Canceled);
		}

		#region Event Handling Methods

		/// <summary>
		/// Raises the <see cref="MapAction.StatusChanged"/> event.
		/// </summary>
		/// <param name="statusId">
		/// Identifier representing the event that caused the status to change.
		/// </param>
		protected void OnStatusChanged(int statusId) {
			// No event arguments are created when nobody listens.
			if (this.StatusChanged != null) {
				this.StatusChanged(this, new MapActionStatusChangedEventArgs(statusId));
			}
		}

		#endregion

	}
}
