/*
 * Wraps the base delete-vertex sketch tool's key-down and mouse-up handlers. An
 * ArgumentOutOfRangeException thrown by either base handler is caught and dropped, while every
 * other exception still reaches the caller.
 */
using System;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.WinForms;
using System.Windows.Forms;
using DeleteVertexSketchTool = ESRI.ArcGIS.Mobile.WinForms.DeleteVertexSketchTool;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    public class DeleteVertexSketchToolEx : DeleteVertexSketchTool
    {
        protected override void OnMapKeyDown(KeyEventArgs e)
        {
            try
            {
                base.OnMapKeyDown(e);
            }
            catch (ArgumentOutOfRangeException)
            {
            }
        }

        /// <summary>
        /// The mouse-up handler follows the key-down pattern, so releasing the mouse and pressing a
        /// key behave the same when the base tool throws this exception.
        /// </summary>
        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            try
            {
                base.OnMapMouseUp(e);
            }
            catch (ArgumentOutOfRangeException)
            {
            }
        }
    }
}
