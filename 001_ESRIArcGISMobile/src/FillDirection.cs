namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// <P>Defines the order in which a <see cref="T:ESRI.ArcGIS.Mobile.MobileServices.RenderBehavior"></see>
    /// fills a geometry.</P>
    /// </summary>
    public enum FillDirection
    {
        /// <summary>
        /// <P>Fill from left to right.</P>
        /// </summary>
        LeftToRight = 0,
        /// <summary>
        /// <P>Fill from top to bottom.</P>
        /// </summary>
        TopToBottom = 1
    }
}
