namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// <P>Used to identify errors in the setting of a <see cref="T:ESRI.ArcGIS.Mobile.Data.DataColumn"></see> values.</P>
    /// </summary>
    public enum ColumnErrorCode
    {
        /// <summary>
        /// <P>Unknown Error.</P>
        /// </summary>
        UnknownError    = -1,
        /// <summary>
        /// <P>No error has occurred.</P>
        /// </summary>
        NoError             = 0,
        /// <summary>
        /// <P>A value has been specified for a column that is not nullable.</P>
        /// </summary>
        NullValueNotAllowed = 1,
        /// <summary>
        /// <P>A value is not a valid <see cref="T:ESRI.ArcGIS.Mobile.DataType"></see>   for the column.</P>
        /// </summary>
        InvalidType         = 2,
        /// <summary>
        /// <P>A value is not a valid Subtype for the field.</P>
        /// </summary>
        InvalidSubtype      = 3,
        /// <summary>
        /// <P>A value is not a valid geometry.</P>
        /// </summary>
        InvalidGeometry     = 4,
        /// <summary>
        /// <P>A value is too long.</P>
        /// </summary>
        InvalidStringLength = 5,
        /// <summary>
        /// <P>A value is not in the <see cref="T:ESRI.ArcGIS.Mobile.Domain"></see>.</P>
        /// </summary>
        InvalidDomainValue = 6,
    }
}
