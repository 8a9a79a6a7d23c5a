using System;
using System.Windows.Forms;
using System.Drawing;

using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.WinForms
{
  /// <summary>
  /// 	<para>
  /// 		PanMapAction is an instance of MapAction that facilitates panning
  /// 		the map on a mouse drag.  To use this class, create an instance and
  /// 		set the Map property to a valid map.
  /// 	</para>
  /// </summary>
  public class PanMapAction : MapAction
  {
    /// <summary>
    /// This value is a reference to an Arg1 value indicating that the map
    /// is being panned.
    /// </summary>
    public const Int32 Panning = 1100;

    /// <summary>
    /// Holds the last mouse position. Each move pans by the change since the previous move, not
    /// since mouse down. With anchor (100,100) and the mouse at (110,95), the map pans by (10,-5)
    /// and the anchor becomes (110,95).
    /// </summary>
    private Point _anchor;

    /// <summary>
    /// Constructor.
    /// </summary>
    public PanMapAction()
    {
      _anchor = new Point();
    }

    /// <summary>
    /// Method that's called in the Map.OnMouseDown event.
    /// </summary>
    /// <param name="e">
    /// Arguments to the OnMouseDown event containing a valid location where the
    /// mouse has been pressed down along with what buttons are currently pressed and
    /// what modifiers have been engaged (i.e shift, ctrl, etc.)
    /// </param>
    protected override void OnMapMouseDown(MapMouseEventArgs e)
    {
      // do not handle the event if the map isn't initialized or if the left button isn't pressed
      if (!((IIMap)Map).IsInitialized || e.Button != System.Windows.Forms.MouseButtons.Left)
        return;

      // set the flag indicating that we're panning
      ActionInProgress = true;

      // set the panning anchor
      _anchor.X = e.X;
      _anchor.Y = e.Y;

      // inform the map we're about to start panning
      NativeMethods.Map_SetPanMode(Map.NativeMapHandle, true);

      // Raised only after native pan mode is on.
      OnStatusChanged(Panning);
    }

    /// <summary>
    /// Method that's called in the Map.OnMouseMove event.
    /// </summary>
    /// <param name="e">
    /// Arguments to the OnMouseMove event containing a valid location where the
    /// mouse has been pressed down along with what buttons are currently pressed and
    /// what modifiers have been engaged (i.e shift, ctrl, etc.)
    /// </param>
    protected override void OnMapMouseMove(MapMouseEventArgs e)
    {
      // do not handle the event if the map isn't initialized or if the action is not in progress
      if (!((IIMap)Map).IsInitialized || !ActionInProgress)
        return;

      // pan the map by the distance of the mouse
      Map.Pan((e.X - _anchor.X), (e.Y - _anchor.Y));

      // save the new panning anchor
      _anchor.X = e.X;
      _anchor.Y = e.Y;
    }

    /// <summary>
    /// Method that's called in the Map.OnMouseUp event.
    /// </summary>
    /// <param name="e">
    /// Arguments to the OnMouseUp event containing a valid location where the
    /// mouse has been pressed down along with what buttons are currently pressed and
    /// what modifiers have been engaged (i.e shift, ctrl, etc.)
    /// </param>
    protected override void OnMapMouseUp(MapMouseEventArgs e)
    {
      // do not handle the event if the map isn't initialized or if the action is not in progress
      if (!((IIMap)Map).IsInitialized || !ActionInProgress)
        return;

      // reset the flag indicating we're finished panning
      ActionInProgress = false;

      // inform the map we're done panning
      NativeMethods.Map_SetPanMode(Map.NativeMapHandle, false);

      // Raised only after native pan mode is off.
      OnStatusChanged(Completed);
    }

    /// <summary>
    /// Method that's called in the Map.OnKeyDown event.
    /// </summary>
    /// <param name="e">
    /// Arguments to the OnKeyDown event containing a valid object describing
    /// which keys were pressed.
    /// </param>
    protected override void OnMapKeyDown(KeyEventArgs e)
    {
      // check which key was pressed...
      switch (e.KeyCode)
      {
          // a key-press of an arrow moves the map...
        case Keys.Up:
          // Arrow keys pan by half the client height or width. Up gives a positive y offset and
          // Down a negative one.
          Map.Pan(0, Map.ClientRectangle.Height >> 1);
          break;
        case Keys.Down:
          // Unary minus binds tighter than >>, and a right shift of a negative number rounds down.
          // With height 401, Up pans 200 but Down pans -201.
          Map.Pan(0, -Map.ClientRectangle.Height >> 1);
          break;
        case Keys.Left:
          Map.Pan(Map.ClientRectangle.Width >> 1, 0);
          break;
        case Keys.Right:
          Map.Pan(-Map.ClientRectangle.Width >> 1, 0);
          break;
      }
    }

    ///<summary>
    ///Cancels, immediately, this action.
    ///</summary>
    public override void Cancel()
    {
      try
      {
        // Cleared first, so the action is no longer in progress even when the method returns early
        // or throws.
        ActionInProgress = false;
        // Without a map or a valid native handle there is no pan mode to reset.
        if (Map == null || Map.NativeMapHandle.IsInvalid)
          return;

        NativeMethods.Map_SetPanMode(Map.NativeMapHandle, false);
        Map.Invalidate();
      }
      finally
      {
        // Runs even if the native call throws.
        base.Cancel();
      }
    }

    /// <summary>
    /// String that represents the class.
    /// </summary>
    /// <returns></returns>
    public override String ToString()
    {
      return "PanMapAction";
    }
  }
}
