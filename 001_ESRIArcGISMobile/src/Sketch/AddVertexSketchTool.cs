using System;
using System.Drawing;
using System.Windows.Forms;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Sketch;

namespace ESRI.ArcGIS.Mobile.Sketch
{
	/// <summary>
	/// A custom sketch tool which is used for inserting vertices in an existing polyline or polygon sketch.
	/// </summary>
	/// <remarks>
	/// <para>Use the left mouse-down or Enter key to add a vertex after the last vertex. 
	/// Using the snapping environment lets you set your vertex on a snap target. 
	/// To cancel the added vertex, press Esc.</para>
	/// <para>Turn off Feedback to better visualize what a mouse-down will or won't do. When Feedback is off a vertex will only be added on a left mouse-down or Enter if the sketch's CurrentCoordinate property is set.  
	/// Set the sketch's AnchorIndex to specify which segment the new vertex should be inserted after.</para>
	/// <para>After you have set the map's Cursor property to this tool, provide the user with a method of canceling the tool and setting the Cursor back to the standard cursor.  
	/// A good way to do this is to override your MapControl's OnKeyUp method and detect the user pressing the Esc key.  
	/// At that point also call Reset in order to clear the feedback</para>
	/// </remarks>
	public class AddVertexSketchTool : SketchTool
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="AddVertexSketchTool"/> class.
		/// </summary>
		public AddVertexSketchTool()
			: base(Mobile.Properties.Resources.AddVertexSketchTool)
		{
			// Snapping is on by default, so feedback coordinates can land on snap targets.
			UseSnappingEnvironment = true;
		}

		private void AddVertex()
		{
			// Without a sketch geometry or a non-empty feedback coordinate, nothing is inserted
			// and no status change is raised.
			if (SketchGraphicLayer == null || SketchGraphicLayer.Geometry == null)
				return;
			if (FeedbackCoordinate == null || FeedbackCoordinate.IsEmpty)
				return;

			SketchGraphicLayer.Geometry.InsertCoordinateAfter(FeedbackCoordinate);
			// Completed is raised after every single vertex insert.
			OnStatusChanged(Completed);
		}

		#region Control events

		private bool m_isMouseDown;
		private bool m_isDoubleClick;
		private System.Drawing.Point m_lastMousePoint;

		/// <summary>
		/// Called when (any) mouse button is pressed down over the map control presenting this sketch.
		/// </summary>
		/// <remarks>
		/// This method provides a local implementation of the <b>MouseDown</b> event.  A parallel <b>OnMapMouseDown</b> method is also exposed, however this works at the map and not the client level (see documentation for details).
		/// </remarks>
		/// <param name="e">Parameters associated with the event.</param>
		protected override void OnMapMouseDown(MapMouseEventArgs e) //override
		{
			if (!IsValid || SketchGraphicLayer.Geometry == null)
				return;

			// Only the left button arms a click. The vertex is added on the matching mouse up, not
			// here.
			if (e.Button != MouseButtons.Left)
				return;

			m_isMouseDown = true;
			m_isDoubleClick = false;

			FeedbackCoordinate = e.MapCoordinate;
			InvalidateMap();
		}

		/// <summary>
		/// Called when the mouse pointer is moved over the map control presenting this sketch.
		/// </summary>
		/// <remarks>
		/// This method provides a local implementation of the <b>MouseMove</b> event.  A parallel <b>OnMapMouseMove</b> method is also exposed, however this works at the map and not the client level (see documentation for details).
		/// </remarks>
		/// <param name="e">Parameters associated with the event.</param>
		protected override void OnMapMouseMove(MapMouseEventArgs e) //override
		{
			if (!IsValid)
				return;

			// The feedback follows the pointer even with no button pressed, so the painted preview
			// shows where a click will insert.
			FeedbackCoordinate = e.MapCoordinate;
			m_lastMousePoint.X = e.X;
			m_lastMousePoint.Y = e.Y;

			InvalidateMap();
		}

		/// <summary>
		/// Called when any mouse button is released over the map control presenting this sketch.
		/// </summary>
		/// <remarks>
		/// This method provides a local implementation of the <b>MouseUp</b> event.  A parallel <b>OnMapMouseUp</b> method is also exposed, however this works at the map and not the client level (see documentation for details).
		/// </remarks>
		/// <param name="e">Parameters associated with the event.</param>
		protected override void OnMapMouseUp(MapMouseEventArgs e) //override
		{
			if (!IsValid || SketchGraphicLayer.Geometry == null)
				return;

			// A mouse up without a preceding left mouse down on this tool is ignored. This covers
			// a press that started elsewhere.
			if ((!m_isMouseDown) || (e.Button != MouseButtons.Left))
				return;

			if (m_isDoubleClick)
				return;

			OnEnterOrClick();

			m_isMouseDown = false;
		}
		
		/// <summary>
		/// Called when the control is drawn at the client level.
		/// </summary>
		/// <remarks>
		/// This method provides a local implementation of the MapControl's <b>MapPaint</b> event.  A parallel <b>OnMapPaint</b> method is also exposed, however this works at the map and not the client level (see documentation for details).
		/// </remarks>
		/// <param name="e">Parameters associated with the event.</param>
		protected override void OnMapPaint(MapPaintEventArgs e) //override
		{
			// Nothing is painted until the map is initialized and this tool is active.
			if (!((IIMap)Map).IsInitialized || !Active)
				return;

			// The tolerance circle is drawn only when snapping is used and the snapping
			// environment asks to show the radius.
			DrawFeedback(e.Display, UseSnappingEnvironment && SnappingEnvironment.ShowToleranceRadius, true);
		}

		/// <summary>
		/// Called when a keyboard key is pressed down.
		/// </summary>
		/// <remarks>
		/// This method provides a local implementation of the <b>KeyDown</b> event.
		/// </remarks>
		/// <param name="e">Parameters associated with the event.</param>
		protected override void OnMapKeyDown(KeyEventArgs e)
		{
			if (!IsValid)
				return;

			// Enter inserts at the current feedback coordinate and does not use or change the
			// mouse-down state. Other keys, including Esc, go to the base tool.
			if (e.KeyCode == Keys.Return)
			{
				OnEnterOrClick();
				return;
			}

			base.OnMapKeyDown(e);
		}

		private void OnEnterOrClick()
		{
			AddVertex();
			//For points, after the vertex is added, reset the last coord/current anchor so draw will not re-add a vertex
			if (SketchGraphicLayer.Geometry != null && SketchGraphicLayer.Geometry.GeometryType == GeometryType.Point)
				ResetFeedbackCoordinate();
		}
		#endregion

		/// <summary>
		/// Get the first anchor coordinate for this sketch.
		/// </summary>
		/// <returns>First anchor coordinates for this sketch or <b>NULL</b> if one cannot be provided.</returns>
		protected override Coordinate GetFirstAnchorCoordinate() //override
		{
			//This is a multipart sketch so don't provide an anchor point
			if (Geometry.GeometryType == GeometryType.Multipoint || Geometry.GeometryType == GeometryType.Point)
				return null;

			if (Geometry.CurrentPart == null || Geometry.CurrentPart.Count == 0)
				return null;

			// A negative current index is replaced with the last index of the current part. For
			// example, a part of 4 coordinates gets index 3. This changes the sketch geometry
			// itself, not just the value returned.
			if (Geometry.CurrentCoordinateIndex < 0)
				Geometry.CurrentCoordinateIndex = Geometry.CurrentPart.Count - 1;

			int index = Geometry.CurrentCoordinateIndex;
			if (index < 0)
				return null;

			return Geometry.CurrentPart[index];
		}

		/// <summary>
		/// Get the second anchor coordinate for this sketch.
		/// </summary>
		/// <returns>Second anchor coordinates for this sketch or <b>NULL</b> if one cannot be provided.</returns>
		protected override Coordinate GetSecondAnchorCoordinate() //override
		{
			if (Geometry.CurrentPart == null || Geometry.CurrentPart.Count == 0)
				return null;

			// Unlike GetFirstAnchorCoordinate, a negative index here is not replaced, and null is
			// returned.
			if (Geometry.CurrentCoordinateIndex < 0)
				return null;

			switch (Geometry.GeometryType)
			{
				case GeometryType.Polygon:
					if (Geometry.CurrentCoordinateIndex == Geometry.CurrentPart.Count - 1)
						return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex];
					if (Geometry.CurrentCoordinateIndex + 1 < Geometry.CurrentPart.Count)
						return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex + 1];
					return null;
				case GeometryType.Polyline:
					// At the last vertex of a polyline there is no following coordinate, so only
					// the first anchor is available.
					if (Geometry.CurrentCoordinateIndex + 1 < Geometry.CurrentPart.Count)
						return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex + 1];
					return null;
			}

			// Points, multipoints and any other geometry type have no second anchor.
			return null;
		}
	}
}
