using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using ESRI.ArcGIS.Mobile.CoreApi;


namespace ESRI.ArcGIS.Mobile
{
	/// <summary>
	/// Represents a map layer containing a client-side-only graphic that can be drawn on top of other data layers.
	/// </summary>
	/// <remarks>
	/// Examples of <see cref="ESRI.ArcGIS.Mobile.MapGraphicLayer"/> objects are graphics that are drawn in response to user input, 
	/// or other graphics that are part of the client-side presentation of a mobile service.
	/// </remarks>
	[DesignerCategory("code")]
	public abstract class MapGraphicLayer : Component, INotifyPropertyChanged
	{
		private string m_layerName;
		private Map m_map;
		private bool m_visible = true;
		
		#region Constructor
	
		/// <summary>
		/// Initializes an instance of
		/// a <see cref="ESRI.ArcGIS.Mobile.MapGraphicLayer"/>.
		/// </summary>
		/// <param name="layerName"><see cref="ESRI.ArcGIS.Mobile.MapGraphicLayer.LayerName"/>.</param>
		protected MapGraphicLayer(string layerName)
		{
			LayerName = layerName;
		}

		protected MapGraphicLayer()
		{
		}

		#endregion
	
		#region Protected Methods

		/// <summary>
		/// Retrieves the <see cref="ESRI.ArcGIS.Mobile.MapLayerHandle"/> 
		/// representing an external map layer object.
		/// </summary>
		internal MapLayerHandle NativeHandle
		{
			get { return m_nativeHandle; }
			set
			{
				// Assigning the same handle is skipped, so a handle still in use is never closed.
				if (ReferenceEquals(m_nativeHandle, value))
					return;

				m_nativeHandle.Close();
				m_nativeHandle = value;
			}
		}

		/// <summary>
		/// Raises the <see cref="DataChanged"/> event.
		/// </summary>
		/// <param name="args">Arguments of the event.</param>
		protected void OnDataChanged(DataChangedEventArgs args)
		{
			if (DataChanged == null)
				return;

			DataChanged(this, args);
		}

		/// <summary>
		/// Raises the <see cref="PropertyChanged"/> event.
		/// </summary>
		/// <param name="propertyName">Name of the property.</param>
		protected void OnPropertyChanged(string propertyName)
		{
			if (PropertyChanged == null)
				return;

			PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
		}

		#endregion

		#region Public Members

		/// <summary>
		/// Gets or sets a display name for the layer.
		/// </summary>
		public string LayerName
		{
			get { return m_layerName; }
			set
			{
				m_layerName = value;
				OnPropertyChanged("LayerName");
			}
		}

		/// <summary>
		/// Handles MapChange event.
		/// </summary>
		/// <param name="map">An instance of Map class.</param>
		protected virtual void OnMapChanging(Map map)
		{
			// The current native layer is always closed first. With a null map the layer is left
			// detached.
			NativeHandle.Close();
			if (map == null)
				return;

			// The delegate is created once and kept in a field, so it stays referenced for as long
			// as native code may call it.
			if (m_drawHandler == null)
				m_drawHandler = new NativeMethods.ExternalMapLayerDrawHandler(OnDraw);
			
			NativeHandle = NativeMethods.ExternalMapLayer_Create(((IIMap)map).NativeMap.Handle, m_drawHandler);
		}

		/// <summary>
		/// Gets the containing map.
		/// </summary>
		public Map Map
		{
			get { return m_map; }
			internal set
			{
				
				// Runs before m_map changes, so overrides see the old map through Map and the new
				// one through the parameter.
				OnMapChanging(value);
				m_map = value;
			}
		}


		/// <summary>
		/// Gets or sets a a value indicating whether the layer elements are visible.
		/// </summary>
		public virtual bool Visible
		{
			get { return m_visible; }
			set
			{
				m_visible = value;
				OnPropertyChanged("Visible");
			}
		}

        /// <summary>
        /// Starts as an empty handle, so Close in OnMapChanging works before any map has been
        /// assigned.
        /// </summary>
        private MapLayerHandle m_nativeHandle = new MapLayerHandle();

        /// <summary>
        /// Draws the layer content on the given display.
        /// </summary>
        protected internal abstract void Draw(Display display);

        private NativeMethods.ExternalMapLayerDrawHandler m_drawHandler;
        private bool OnDraw(IntPtr canvasHandle)
        {
            // A Display is created for each native draw callback and disposed when it returns.
            using (Display display = new Display(this.Map, canvasHandle))
            {
                this.Draw(display);

                return true;
            }
        }


	
		#endregion
	


		#region Events

		/// <summary>
		/// Occurs when the data of the layer changes.
		/// </summary>
		public event EventHandler<DataChangedEventArgs> DataChanged;

		/// <summary>
		/// Occurs when a property value changes.
		/// </summary>
		public event PropertyChangedEventHandler PropertyChanged;

		#endregion

	}
}
