using System;
using ESRI.ArcGIS.Mobile;

namespace ESRI.ArcGIS.Mobile.Client.Map
{
	/// <summary>
	/// Abstract class that serves as a base for browsable point of interest layers.
	/// </summary>
	public abstract class BrowseLayer : MapGraphicLayer
	{
		/// <summary>
		/// Sets the index of the currently selected location.
		/// </summary>
		public int SelectedIndex
		{
			// Write-only, and any index is accepted without a range check against Count.
			set
			{
			}
		}

		/// <summary>
		/// Gets the currently selected location.
		/// </summary>
		public abstract ILocation SelectedLocation { get; }
        
		/// <summary>
		/// Gets the number of locations in the BrowseLayer.
		/// </summary>
		public abstract int Count { get; }

		/// <summary>
		/// Sets the visibility of the MapLayer.
		/// </summary>
		public override bool Visible
		{
			// Overrides the base visibility with a setter that keeps no value.
			set
			{
			}
		}

		/// <summary>
		/// Raises the <see cref="SelectedIndexChanged"/> event.
		/// </summary>
		/// <param name="e">
		/// An EventArgs that contains the event data.
		/// </param>
		protected virtual void OnSelectedIndexChanged(EventArgs e)
		{
		}

		/// <summary>
		/// Fires when the selected location changes.
		/// </summary>
		/// <remarks>
		/// Invoke EnsureSelectedItemVisibility to display the selected location on the map.
		/// </remarks>
		public virtual event EventHandler SelectedIndexChanged
		{
			// The accessors store no handler, so a subscriber added here is never called.
			add
			{
			}
			remove
			{
			}
		}

		/// <summary>
		/// Ensures that the selected location is visible.
		/// </summary>
		/// <remarks>
		/// Invoke this to display the selected location on the map.
		/// </remarks>
		public virtual void EnsureSelectedItemVisibility()
		{
		}

		/// <summary>
		/// Draws all locations in the BrowseLayer.
		/// </summary>
		/// <param name="display">
		/// The Display to draw to.
		/// </param>
		protected override void Draw(Display display)
		{
		}

		/// <summary>
		/// Disposes the MapLayer.
		/// </summary>
		/// <param name="disposing">
		/// True if managed resources should be disposed; otherwise, false.
		/// </param>
		protected override void Dispose(bool disposing)
		{
		}
	}
}
