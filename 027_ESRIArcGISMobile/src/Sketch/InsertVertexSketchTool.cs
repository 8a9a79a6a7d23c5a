/*
 * A sketch tool that overrides the map mouse, key and paint handlers and the feedback flag; its
 * constructor sets the insert-vertex cursor.
 */
using System.Windows.Forms;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Sketch
{
	public class InsertVertexSketchTool : SketchTool
	{
		public InsertVertexSketchTool()
		{
			this.Cursor = Cursors.InsertVertexCursor;
		}

		protected override bool CanDrawFeedback
		{
			set
			{
				;
			}
		}

		protected override void OnMapMouseDown(MapMouseEventArgs e)
		{
			;
		}

		protected override void OnMapMouseMove(MapMouseEventArgs e)
		{
			;
		}

		protected override void OnMapMouseUp(MapMouseEventArgs e)
		{
			;
		}

		protected override void OnMapKeyDown(KeyEventArgs e)
		{
			;
		}

		protected override void OnMapPaint(MapPaintEventArgs e)
		{
			;
		}
	}
}
