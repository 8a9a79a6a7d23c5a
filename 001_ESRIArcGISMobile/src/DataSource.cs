/*
 * Defines the abstract base component for map data sources. Subclasses supply opening, closing,
 * layers, spatial reference, extents and swatch size. The base class adds the explicit interface
 * extent members, which both forward to GetExtent, and the protected methods that raise the
 * lifecycle events. OnOpened notifies public subscribers before internal ones, so internal
 * listeners run after all public handlers have returned.
 */
using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
    [System.ComponentModel.DesignerCategory("code")]
    public abstract class DataSource : System.ComponentModel.Component, ISpatialData2, IBoundable
    {        
        //
        // Events
        //
        
        public event EventHandler Opened;
        /// <summary>
        /// Raised by OnOpened only after the public Opened handlers have run.
        /// </summary>
        internal event EventHandler InternalOpened;
        public event EventHandler Closing;
        public event EventHandler Closed;

        public virtual string Namespace
        {
            get { return "http://www.geovendor.example/schemas/ArcGIS/9.3"; }
        }

        public abstract void Open();
        public abstract void Close();
        public abstract bool IsOpen { get; }

        public abstract ESRI.ArcGIS.Mobile.SpatialReferences.SpatialReference SpatialReference{get;}

        public abstract ReadOnlyLayerCollection Layers{get;}

        public abstract Envelope GetExtent();
        public abstract Envelope GetInitialExtent();

        /// <summary>
        /// Both explicit interface members forward to GetExtent, so a subclass that overrides
        /// GetExtent changes both at once.
        /// </summary>
        Envelope IBoundable.Extent
        {
            get { return GetExtent(); }
        }

        Envelope ISpatialData2.GetMaximumExtent()
        {
            return GetExtent();
        }

        public abstract Size GetRecommendedSwatchSize();

        /// <summary>
        /// Does nothing when no handler is attached; otherwise passes this instance as the sender.
        /// </summary>
        protected virtual void OnClosed(EventArgs e)
        {
            if (this.Closed != null)
            {
                this.Closed(this, e);
            }
        }

        protected virtual void OnClosing(EventArgs e)
        {
            if (this.Closing != null)
            {
                this.Closing(this, e);
            }
        }

        /// <summary>
        /// Public Opened handlers run first, then internal ones; any exception thrown by a public
        /// handler stops the internal notification.
        /// </summary>
        protected virtual void OnOpened(EventArgs e)
		{
            if (this.Opened != null)
			{
				this.Opened(this, e);
			}            
            if (InternalOpened != null)
            {
                InternalOpened(this, e);
            }            
		}
    }
}
