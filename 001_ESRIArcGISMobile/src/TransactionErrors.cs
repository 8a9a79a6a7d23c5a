/*
 * Internal transaction result codes: zero is success, and each failure is a distinct negative
 * number from -1 to -7.
 */
namespace ESRI.ArcGIS.Mobile
{
    #region EventEnums

    internal enum TransactionErrors
    {
        NoError = 0,
        WrittingError = -1,
        NewFeatureAlreadyExists = -2,
        InvalidFIDForNewFeature = -3,
        FeatureIsDeleted = -4,
        InvalidDataStructure = -5,
        InvalidFIDForOriginalFeature = -6,
        FeatureAlreadyExists = -7,
    }

    #endregion
}
