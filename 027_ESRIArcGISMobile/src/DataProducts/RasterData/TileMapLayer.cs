using System;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    /// Represents a TileMapLayer. A TileMapLayer gets the necessary tiles from the TileCache. It does not directly interact with the Cache Storage format, and any change in storage formats should not change the TileMapLayer. A TileCache object corresponds to an ArcGIS Server Cache directory, but with some optimizations for faster start up.
    /// </summary>
    public abstract class TileMapLayer : MapLayer
    {
        /// <summary>
		/// The minimal non overzoomed rendering scale.
		/// </summary>
        public double MinimumRenderScale
        {
            set {  }
        }
        /// <summary>
		/// The maximal non overzoomed rendering scale.
		/// </summary>
        public double MaximumRenderScale
        {
            set {  }
        }

        /// <summary>
        /// Goes with MaximumRenderScale; going by the name, it flags that the maximum scale was set
        /// by the user.
        /// </summary>
        public bool MaximumRenderScaleUserOverride
        {
            set {  }
        }

        public TileCacheInfo TileCacheInfo
        {
            get { return null; }
        }

        public event EventHandler<TileMapLayerErrorEventArgs> TileRequestError
        {
            add {  }
            remove {  }
        }

        public event EventHandler<EventArgs> TileCacheOpened
        {
            add {  }
            remove {  }
        }

        public event EventHandler<EventArgs> TileCacheClosed
        {
            add {  }
            remove {  }
        }

        public void Open()
        {
            ;
        }

        public void Close()
        {
            ;
        }

        /// <summary>
        /// Virtual so service-backed layers can extend it; TileServiceMapLayer calls this base
        /// version.
        /// </summary>
        public virtual void ResumeOnError()
        {
            ;
        }

        /// <summary>
        /// Runs when the layer is about to move from oldMap to another map.
        /// </summary>
        protected override void OnMapChanging(IMap oldMap)
        {
            ;
        }

        protected internal override void Draw(Display display)
        {
            ;
        }

        protected override void Dispose(bool disposing)
        {
            ;
        }
    }
}
