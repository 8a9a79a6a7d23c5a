/*
 * Exposes an ArcGIS Draw object through the IDraw interface by forwarding each member straight to
 * it, keeping no state of its own.
 */
using System;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Symbols;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class EsriDrawWrapper : IDraw
    {
        private readonly Draw _draw;

        /// <summary>
        /// No null check is made, so a null draw fails only when a member is first used.
        /// </summary>
        public EsriDrawWrapper(Draw draw)
        {
            _draw = draw;
        }

        /// <summary>
        /// Handlers are attached to the wrapped Draw itself, so a handler is removed only when the
        /// same delegate is passed.
        /// </summary>
        public event EventHandler<DrawEventArgs> DrawComplete
        {
            add { _draw.DrawComplete += value; }
            remove { _draw.DrawComplete -= value; }
        }

        public bool IsEnabled
        {
            get { return _draw.IsEnabled; }
            set { _draw.IsEnabled = value; }
        }

        public FillSymbol FillSymbol
        {
            get { return _draw.FillSymbol; }
            set { _draw.FillSymbol = value; }
        }

        public DrawMode DrawMode
        {
            get { return _draw.DrawMode; }
            set { _draw.DrawMode = value; }
        }
    }
}
