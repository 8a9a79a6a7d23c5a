/*
 * Map action that pans the map. A left-button drag offsets the background image live and applies
 * one Pan on release, while arrow keys pan by half the client size. Mouse down sets
 * ActionInProgress and suspends painting; mouse up or Cancel clears both.
 */
using System.Drawing;
using System.Windows.Forms;

using ESRI.ArcGIS.Mobile;


namespace ESRI.ArcGIS.Mobile.MapActions
{
	#region BuiltIn MapActions
	class BuiltInMapAction : MapAction
	{
        public const int Navigate = 1100;
		private Point m_anchor = new Point();
		private Point m_last = new Point();

		public BuiltInMapAction()
		{
   
		}

		protected override void OnMapMouseDown(MapMouseEventArgs e)
		{ 
			if (!((IIMap)Map).IsInitialized || e.Button != MouseButtons.Left) 
				return;

			ActionInProgress = true;		

			Map.SuspendOnPaint = true;

			m_anchor.X = m_last.X = e.X;
			m_anchor.Y = m_last.Y = e.Y;

            this.OnStatusChanged(BuiltInMapAction.Navigate);
		}

		protected override void OnMapMouseMove(MapMouseEventArgs e)
		{
			if ( !((IIMap)Map).IsInitialized || !ActionInProgress ) 
				return;

			m_last.X = e.X;
			m_last.Y = e.Y;

			// The offset is measured from the anchor, not the previous move: a drag from (10,10)
			// to (30,25) shifts the image by (20,15).
			Map.OffsetBackgroundImage( m_last.X - m_anchor.X, m_last.Y - m_anchor.Y );
		}

		protected override void OnMapMouseUp(MapMouseEventArgs e)
		{
			if ( !((IIMap)Map).IsInitialized || !ActionInProgress )
				return;

			// Equal points mean a click without movement, so no Pan is issued, but painting still
			// resumes.
			if ( m_anchor != m_last)
				Map.Pan( m_last.X - m_anchor.X, m_last.Y - m_anchor.Y );

			Map.SuspendOnPaint = false;

			ActionInProgress = false;

			this.OnStatusChanged(BuiltInMapAction.Completed);

		}

		protected override void OnMapKeyDown(KeyEventArgs e)
		{
			switch ( e.KeyCode ) 
			{
				case Keys.Up:
					Map.Pan( 0, Map.ClientRectangle.Height >> 1);
					break;
				case Keys.Down:
					// Unary minus applies before the shift, so a height of 481 gives -481 >> 1 =
					// -241.
					Map.Pan( 0, - Map.ClientRectangle.Height >> 1);
					break;
				case Keys.Left:
					Map.Pan( Map.ClientRectangle.Width >> 1, 0);
					break;
				case Keys.Right:
					Map.Pan( - Map.ClientRectangle.Width >> 1, 0);
					break;
				default:
					break;
			}
		}

		public override void Cancel()
		{
			try 
			{
				ActionInProgress = false;
                if (Map == null)
                {
                    return;
                }
                Map.SuspendOnPaint = false;
                Map.Invalidate();
			}
			finally
			{
				base.Cancel();
			}
		}

		public override string ToString()
		{
			return "BuiltInMapAction";
		}
	}
#endregion


}
