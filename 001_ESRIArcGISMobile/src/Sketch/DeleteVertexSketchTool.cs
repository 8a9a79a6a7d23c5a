/*
 * Deletes the sketch vertex nearest the feedback coordinate when the left mouse button is released
 * or Enter is pressed. Mouse moves update the feedback coordinate, snap to the nearest vertex and
 * repaint the map, and Escape resets the feedback coordinate. A deletion sets the geometry's
 * current part and coordinate, deletes that coordinate, clears both indices and reports the sketch
 * as completed.
 */
using System;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Sketch
{
	/// <summary>
	/// A SketchTool used to delete a selected vertex just like deleting a feature
	/// </summary>
	/// 
    [CLSCompliant(false)]
    public class DeleteVertexSketchTool : SketchTool
	{
		/// <summary>
		/// Set by an accepted left-button press and cleared after the matching release, so a
		/// release with no press on this tool deletes nothing.
		/// </summary>
		private bool m_isMouseDown = false;

		/// <summary>
		/// Initializes a new instance of the DeleteVertexSketchTool class.
		/// </summary>
		public DeleteVertexSketchTool()
			: base(Properties.Resources.DeleteVertexSketchTool)
		{
		}

		private void OnEnterOrClick()
		{
			int partIndex = -1;
			int vertexIndex = -1;

			SnapToNearestVertex(this.FeedbackCoordinate, ref partIndex, ref vertexIndex);

			// Snapping leaves an index at -1 when no vertex was found, and then nothing is
			// deleted.
			if ((partIndex < 0) || (vertexIndex < 0))
				return;

			this.DeleteVertex(partIndex, vertexIndex);
		}

		protected override void OnMapKeyDown(KeyEventArgs e)
		{
			if (!this.IsValid) return;

			if (e.KeyCode == Keys.Escape)
			{
				this.CancelSketch();
				return;
			}

			if (e.KeyCode == Keys.Enter)
			{
				OnEnterOrClick();
				return;
			}

			// Keys other than Escape and Enter go to the base handler, and then the feedback is
			// snapped again; the indices it finds are discarded.
			base.OnMapKeyDown(e);

			int partIndex = -1;
			int vertexIndex = -1;

			SnapToNearestVertex(this.FeedbackCoordinate, ref partIndex, ref vertexIndex);
		}

		protected override void OnMapMouseDown(MapMouseEventArgs e)
		{
			if (!this.IsValid || (this.SketchGraphicLayer.Geometry == null))
				return;

			if (e.Button != MouseButtons.Left)
				return;

			m_isMouseDown = true;
			// Only the coordinate is recorded here; the deletion waits for the release.
			this.FeedbackCoordinate = e.MapCoordinate;
		}

		protected override void OnMapMouseMove(MapMouseEventArgs e)
		{
			if (!this.IsValid)
				return;

			this.FeedbackCoordinate = e.MapCoordinate;

			int partIndex = -1;
			int vertexIndex = -1;

			SnapToNearestVertex(this.FeedbackCoordinate, ref partIndex, ref vertexIndex);
			
			// Repaints so that the feedback drawn in OnMapPaint follows the pointer.
			InvalidateMap();
		}

		protected override void OnMapMouseUp(MapMouseEventArgs e)
		{
			if (!this.IsValid || (this.SketchGraphicLayer.Geometry == null))
				return;

			if (!m_isMouseDown)
				return;

			if (e.Button != MouseButtons.Left)
				return;

			// only when mouse up will determine remove what
			this.OnEnterOrClick();

			m_isMouseDown = false;
		}

		protected override void OnMapPaint(MapPaintEventArgs e)
		{
			if (!((IIMap)this.Map).IsInitialized || !this.Active)
				return;

			// The tolerance radius is drawn only when snapping is in use and the snapping
			// environment asks for it.
			this.DrawFeedback(e.Display, this.UseSnappingEnvironment && this.SnappingEnvironment.ShowToleranceRadius, false);
		}

		private void DeleteVertex(int partIndex, int vertexIndex)
		{
			if (this.SketchGraphicLayer.Geometry == null)
				return;

			this.SketchGraphicLayer.Geometry.CurrentPartIndex = partIndex;
			this.SketchGraphicLayer.Geometry.CurrentCoordinateIndex = vertexIndex;

			this.SketchGraphicLayer.Geometry.DeleteCurrentCoordinate();

			// Resetting both indices to -1 leaves no current vertex selected after the deletion.
			this.SketchGraphicLayer.Geometry.CurrentPartIndex = -1;
			this.SketchGraphicLayer.Geometry.CurrentCoordinateIndex = -1;

			this.OnStatusChanged(Completed);
		}

        internal void CancelSketch()
        {
            this.ResetFeedbackCoordinate();
        }

		/// <summary>
		/// Both anchor coordinates are null for this tool.
		/// </summary>
		protected override Coordinate GetFirstAnchorCoordinate()
		{
			return null;
		}

		protected override Coordinate GetSecondAnchorCoordinate()
		{
			return null;
		}
	}
}
