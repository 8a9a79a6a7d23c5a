/*
 * Internal codes for renderer kinds: annotation, simple, unique value and class break.
 */
namespace ESRI.ArcGIS.Mobile
{
    #region RendererType

    internal enum RendererType
    {
        Annotation = 0,
        Simple = 1,
        UniqueValue = 2,
        ClassBreak = 3
    }

    #endregion
}
