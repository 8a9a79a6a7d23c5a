/*
 * Public display options: the shape points are painted as, where a scale bar sits, and where its
 * unit label sits, each member numbered explicitly from zero.
 */
namespace ESRI.ArcGIS.Mobile
{
    #region PointPaintStyle

    public enum PointPaintStyle
    {
        Circle = 0,
        Square = 1
    }

    #endregion

    #region ScaleBarDisplayPosition

    public enum ScaleBarDisplayPosition
    {
        BottomCenter = 0,
        BottomLeft = 1,
        BottomRight = 2,
        TopCenter = 3,
        TopLeft = 4,
        TopRight = 5
    }

    #endregion

    #region ScaleBarUnitLabelPosition

    public enum ScaleBarUnitLabelPosition
    {
        Above = 0,
        Center = 1,
        Below = 2
    }

    #endregion
}
