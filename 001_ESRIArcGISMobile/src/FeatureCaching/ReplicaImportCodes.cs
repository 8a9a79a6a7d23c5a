namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// What the native import reports it did with a feature or attachment.
    /// </summary>
    internal enum esriOperationType
    {
        esriOperationTypeAdd = 0,
        esriOperationTypeUpdate = 1,
        esriOperationTypeDelete = 2,
        esriOperationTypeError = 3,
    }

    /// <summary>
    /// Which way an imported change went.
    /// </summary>
    internal enum esriImportSync
    {
        esriImportSyncDownloaded = 0,
        esriImportSyncUploaded = 1,
    }

    /// <summary>
    /// The error an import step reports; none is 0.
    /// </summary>
    internal enum esriImportError
    {
        esriImportErrorNone = 0,
        esriImportError_Attachment_DownloadError = 1,
        esriImportError_Attachment_UploadError = 2,
    }

    /// <summary>
    /// Field types as a feature service numbers them.
    /// </summary>
    internal enum esriFieldType
    {
        esriFieldTypeSmallInteger = 0,
        esriFieldTypeInteger = 1,
        esriFieldTypeSingle = 2,
        esriFieldTypeDouble = 3,
        esriFieldTypeString = 4,
        esriFieldTypeDate = 5,
        esriFieldTypeOID = 6,
        esriFieldTypeGeometry = 7,
        esriFieldTypeBlob = 8,
        esriFieldTypeRaster = 9,
        esriFieldTypeGUID = 10,
        esriFieldTypeGlobalID = 11,
        esriFieldTypeXML = 12,
    }
}
