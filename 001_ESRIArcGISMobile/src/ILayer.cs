using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Security;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Represents an interface of a Layer.
    /// </summary>
    public interface ILayer
    {
        /// <summary>
        /// Occurs when such data changes has been made.  
        /// This event is not raised when there is an edit session and a rollback has been performed.
        /// To catch this situation catch the ExecuteCompleted event of an Synchronizetransaction.
        /// </summary>
        event EventHandler<DataChangedEventArgs> DataChanged;

        /// <summary>
        /// Occurs when this datasource closes.
        /// </summary>
        event EventHandler Closing;

        /// <summary>
        /// Gets the name of the current layer.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets a <see cref="DataSource"/> associated with this layer.
        /// </summary>
        DataSource DataSource
        {
            // Read-only, so the interface offers no way to move a layer to another DataSource.
            // DataSourceCollection matches map layers to sources by reference identity on their
            // layer's DataSource.
            get; 
        }

        /// <summary>
        /// Gets an envelope representing the extent of the current layer.
        /// </summary>
        /// <returns>An <see cref="Envelope"/> object representing the maximum extents of the current layer.</returns>
        Envelope GetExtent();

        /// <summary>
        /// Gets the list of <see cref="Renderer"/>s defined for this layer.           /// </summary>
        IList<Renderer> Renderers { get; }

        /// <summary>
        /// Gets a value between 0 and 127 indicating a layer's transparency in a map,
        /// with 0 being opaque, and 127 completely transparent.
        /// </summary>
        Int16 Transparency { get; }

        /// <summary>
        /// Makes a <see cref="MapLayer"/> associated with this <see cref="Layer"/>.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never), System.Obsolete]
        MapLayer MakeMapLayer();
    }
}
