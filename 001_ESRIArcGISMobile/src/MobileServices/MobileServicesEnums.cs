/*
 * Public and internal enums for the mobile services layer: cache open modes and schema versions,
 * close-version actions, edit states and editing rights, sync steps, directions, phases and
 * states, server request codes, request and save errors, and the web client protocol. Every value
 * is explicit, so each number stays fixed if members are reordered.
 */
using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    #region CacheOpenMode

    public enum CacheOpenMode
    {
        Create = 0,
        CreateNew = 1,
        Open = 2,
        OpenOrCreate = 3
    }

    #endregion

    #region CacheVersion

    /// <summary>
    /// None is 0 and the numbered versions rise in declaration order, so ordered comparisons hold;
    /// for example, Version931 (8) is less than Version100Beta1 (12).
    /// </summary>
    public enum CacheVersion
    {
        None = 0,
        Version920 = 5,
        Version921 = 6,
        Version930 = 7,
        Version931 = 8,
        Version100Beta1 = 12,
        Version100Beta2 = 13,
        Version100 = 14,

        // Other names the same versions are compared under: 9.2 and 9.3 schemas, the 9.2 beta
        // that caches report as 7, and schema numbers 12, 13 and 14 with their minor revisions.
        Version_9_2 = Version920,
        Version9_3 = Version930,
        Version_9_3 = Version930,
        /// <summary>
        /// Equals 7 like Version930 and its aliases, so a cache reporting 7 matches all of these
        /// names, and Enum.ToString on 7 may return any one of them.
        /// </summary>
        Version920Beta1KnownToTheWorldAsCacheVersion7 = 7,
        Version12_3 = Version100Beta1,
        Version13_0 = Version100Beta2,
        Version14_5 = Version100
    }

    #endregion

    #region CloseVersionActions

    public enum CloseVersionActions
    {
        ReconcilePostVersion = 0,
        AbandonVersion = 2
    }

    #endregion

    #region EditState

    public enum EditState
    {
        NotDefined = -1,
        Original = 0,
        Current = 1,
        Deleted = 2,
        Modified = 3,
        Added = 4
    }

    #endregion

    #region EditingType

    /// <summary>
    /// Bits combine with OR: Editable | GeometryEditable is 3, and adding VersionEditing gives 19;
    /// test bits with &amp;, since HasFlag(NonEditable) is true for any value because NonEditable
    /// is 0.
    /// </summary>
    [Flags]
    internal enum EditingType
    {
        NonEditable = 0,
        Editable = 1,
        GeometryEditable = 2,
        VersionEditing = 16,
        // The flags as the schema code reads them: attribute and geometry editing.
        Attributes = Editable,
        Geometry = GeometryEditable,
    }

    #endregion

    #region FeatureLayerSyncStep

    public enum FeatureLayerSyncStep
    {
        None = 0,
        DecomposingExtent = 1,
        ExtentDecomposed = 2,
        DownloadingData = 3,
        DataCached = 4
    }

    #endregion

    #region FeaturesChangedType

    public enum FeaturesChangedType
    {
        None = 0,
        FeaturesRetrieved = 1,
        FeaturesRemoved = 2,
        FeaturesAdded = 3,
        FeaturesModified = 4,
        FeaturesUpdated = 5,
        FeaturesDeleted = 6,
        FeaturesRolledBack = 7,
        FeaturesCommitted = 8
    }

    #endregion

    #region RequestErrorCode

    /// <summary>
    /// NoError is 0 and every error is negative, from -1 to -13, so any value below zero means
    /// failure.
    /// </summary>
    public enum RequestErrorCode
    {
        NoError = 0,
        FatalServerError = -1,
        ChecksumError = -2,
        InvalidLayer = -3,
        InvalidWorkspace = -4,
        NonVersionedWorkspace = -5,
        VersionAlreadyExists = -6,
        InvalidParentVersion = -7,
        CannotCreateVersion = -8,
        InvalidChildVersion = -9,
        CannotStartEditing = -10,
        UnsupportedClientVersion = -11,
        SaveEditsFatalError = -12,
        VersionNotFound = -13
    }

    #endregion

    #region RequestProgressStep

    public enum RequestProgressStep
    {
        /// <summary>
        /// Starts at 1, so a default RequestProgressStep (0) has no name.
        /// </summary>
        StartProcessing = 1,
        Processing = 2
    }

    #endregion

    #region SaveFeatureError

    public enum SaveFeatureError
    {
        EditCouldNotBeSaved = 0,
        OriginalValuesDoNotMatch = 1,
        FeatureDoNotExistAnymore = 2
    }

    #endregion

    #region ServerRequestCode

    /// <summary>
    /// Byte-backed request code; each code ending in 93 has a counterpart 8 higher, for example
    /// CreateVersion93 at 4 and CreateVersion at 12, while 3, 8, 11, 16 and 17 have no name.
    /// </summary>
    internal enum ServerRequestCode : byte
    {
        GetSchema = 0,
        GetFeatures93 = 1,
        GetRasterTiles93 = 2,
        CreateVersion93 = 4,
        CloseVersion93 = 5,
        SaveFeatures93 = 6,
        GetFeatureCount93 = 7,
        DownloadFeatures = 9,
        GetRasterTiles = 10,
        CreateVersion = 12,
        CloseVersion = 13,
        UploadFeatures = 14,
        GetFeatureCount = 15,
        DownloadAttachments = 18
    }

    #endregion

    #region SyncDirection

    public enum SyncDirection
    {
        None = 0,
        Bidirectional = 1,
        DownloadOnly = 2,
        UploadOnly = 3
    }

    #endregion

    #region SyncPhase

    public enum SyncPhase
    {
        None = 0,
        Uploading = 1,
        Downloading = 2
    }

    #endregion

    #region SyncState

    public enum SyncState
    {
        Ready = 0,
        Synchronizing = 1
    }

    #endregion

    #region WebClientProtocolType

    /// <summary>
    /// Starts at 1, so a default WebClientProtocolType (0) has no name.
    /// </summary>
    public enum WebClientProtocolType
    {
        SoapWebService = 1,
        BinaryWebService = 2
    }

    #endregion
}
