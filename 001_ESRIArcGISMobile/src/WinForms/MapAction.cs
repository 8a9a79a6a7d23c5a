/*
 * Base class for a mode of map interaction. SetMap attaches the action to a map. Internal On*
 * methods then pass mouse, key and double-click input to protected virtual hooks that subclasses
 * override. Status ids reach listeners through StatusChanged as the action is activated,
 * deactivated, canceled or completed. Only when built with raisePaintEvent true does the action
 * subscribe to the map's MapPaint and forward it to the protected OnMapPaint hook. Switching maps
 * calls OnSetMap and then Cancel while Map still holds the old map, so subclasses can clear state
 * tied to it.
 */
using System;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    public abstract class MapAction : IDisposable
    {
        /// <summary>
        /// Status ids passed to StatusChanged; subclasses define further ids of their own, as
        /// ZoomInMapAction does with 1300.
        /// </summary>
        public const int Activating = 1000;
        public const int Deactivating = 1001;
        public const int Activated = 1002;
        public const int Deactivated = 1003;
        public const int Canceled = 1004;
        public const int Completed = 1005;

        private bool _active;
        /// <summary>
        /// Set only by the constructor; it decides whether SetMap subscribes to MapPaint and
        /// whether OnMapPaint forwards it.
        /// </summary>
        private bool _raisePaintEvent;

        public event EventHandler<MapActionStatusChangedEventArgs> StatusChanged;

        protected MapAction()
        {
        }

        protected MapAction(bool raisePaintEvent)
            : this()
        {
            _raisePaintEvent = raisePaintEvent;
        }

        /// <summary>
        /// Assigning the same map returns at once, so no Cancel and no Canceled status. The old
        /// map's MapPaint handler is removed before Map changes, so the old map no longer calls
        /// into this action.
        /// </summary>
        internal void SetMap(Map map)
        {
            if (Map == map)
            {
                return;
            }

            OnSetMap(map);

            Cancel();

            if (Map != null && _raisePaintEvent)
            {
                Map.MapPaint -= OnMapPaint;
            }

            Map = map;

            if (Map != null && _raisePaintEvent)
            {
                Map.MapPaint += OnMapPaint;
            }
        }

        public Map Map { get; private set; }

        private void OnMapPaint(object sender, MapPaintEventArgs e)
        {
            if (_raisePaintEvent)
            {
                OnMapPaint(e);
            }
        }

        protected virtual void OnSetMap(Map map)
        {
        }

        public bool ActionInProgress { get; protected set; }

        public bool Active
        {
            get { return _active; }
            // Assigning the current value raises nothing. Otherwise Activating or Deactivating is
            // raised before the field changes and Activated or Deactivated after it. A
            // deactivation also clears ActionInProgress, after OnActiveChanged has run.
            internal set
            {
                if (value == _active)
                {
                    return;
                }

                OnActiveChanging(value);

                _active = value;

                OnActiveChanged(value);

                if (!_active && ActionInProgress)
                {
                    ActionInProgress = false;
                }
            }
        }

        protected virtual void OnActiveChanging(bool active)
        {
            OnStatusChanged(active ? Activating : Deactivating);
        }

        protected virtual void OnActiveChanged(bool active)
        {
            OnStatusChanged(active ? Activated : Deactivated);
        }

        internal void OnDoubleClick(EventArgs e)
        {
            OnMapDoubleClick(e);
        }

        internal void OnMouseMove(MapMouseEventArgs e)
        {
            OnMapMouseMove(e);
        }

        internal void OnMouseUp(MapMouseEventArgs e)
        {
            OnMapMouseUp(e);
        }

        internal void OnMouseDown(MapMouseEventArgs e)
        {
            OnMapMouseDown(e);
        }

        internal void OnKeyDown(KeyEventArgs e)
        {
            OnMapKeyDown(e);
        }

        internal void OnKeyUp(KeyEventArgs e)
        {
            OnMapKeyUp(e);
        }

        internal void OnKeyPress(KeyPressEventArgs e)
        {
            OnMapKeyPress(e);
        }

        protected virtual void OnMapDoubleClick(EventArgs e)
        { }

        protected virtual void OnMapMouseMove(MapMouseEventArgs e)
        {
        }

        protected virtual void OnMapMouseUp(MapMouseEventArgs e)
        {
        }

        protected virtual void OnMapMouseDown(MapMouseEventArgs e)
        {
        }

        protected virtual void OnMapKeyDown(KeyEventArgs e)
        {
        }

        protected virtual void OnMapKeyUp(KeyEventArgs e)
        {
        }

        protected virtual void OnMapKeyPress(KeyPressEventArgs e)
        {
        }

        protected virtual void OnMapPaint(MapPaintEventArgs e)
        {
        }

        /// <summary>
        /// The base version only raises Canceled; overrides reset their own drag state first and
        /// call this last.
        /// </summary>
        public virtual void Cancel()
        {
            OnStatusChanged(Canceled);
        }

        /// <summary>
        /// The id is wrapped in MapActionStatusChangedEventArgs; with no subscribers nothing is
        /// raised.
        /// </summary>
        protected void OnStatusChanged(int statusId)
        {
            if (StatusChanged != null)
            {
                StatusChanged(this, new MapActionStatusChangedEventArgs(statusId));
            }
        }

        /// <summary>
        /// The base class holds nothing to release; overrides free their own pens and brushes and
        /// then call this.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
