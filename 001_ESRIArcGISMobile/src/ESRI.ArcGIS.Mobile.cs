namespace ESRI.ArcGIS.Mobile
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using ESRI.ArcGIS.Mobile.Geometries;
    using ESRI.ArcGIS.Mobile.SpatialReferences;
    using ESRI.ArcGIS.Mobile.FeatureCaching;
    using ESRI.ArcGIS.Mobile.Sketch;

	public interface IMapEvents
	{
		// Summary:
		//     Occurs when data synchronization starts.
		event System.EventHandler DataSynchronizationStarted;
		//
		// Summary:
		//     Occurs when data synchronization finishes.
		event System.EventHandler DataSynchronizationFinished;
		//
		// Summary:
		//     Occurs when the IsValid property value changes.
		event System.EventHandler IsValidChanged;
		//
		// Summary:
		//     Occurs when the collection of layers changes.
		event System.ComponentModel.ListChangedEventHandler MapLayerCollectionChanged;
		//
		// Summary:
		//     Occurs when the Extent property value changes.
		event System.EventHandler ExtentChanged;
		//
		// Summary:
		//     Occurs when the drawing of the map layers will begin.
		event System.EventHandler LayersDrawingStarted;
		//
		// Summary:
		//     Occurs when the drawing of the map layers is completed.
		event System.EventHandler LayersDrawingCompleted;
		//
		// Summary:
		//     Occurs when the RotationAngle property value changes.
		event System.EventHandler RotationAngleChanged;
	}
	//
	// Summary:
	//     Defines the unit system used for the ScaleBar.
	public enum ScaleBarUnitSystem
	{
		//
		// Summary:
		//     The metric unit system.
		Metric = 0,
		//
		// Summary:
		//     The US Customary unit system.
		USCustomary = 1,
	}
	//
	// Summary:
	//     Specifies whether pixels or map units are used for the snap tolerance.
	public enum SnapToleranceUnits
	{
		//
		// Summary:
		//     The snap tolerance is in pixels.
		Pixel = 0,
		//
		// Summary:
		//     The snap tolerance is in map units.
		MapUnits = 1,
	}
	//
	// Summary:
	//     Specifies the text alignment.
	public enum TextAlignment
	{
		//
		// Summary:
		//     Aligns the text to the upper left.
		TopLeft = 0,
		//
		// Summary:
		//     Horizontally centers the text below the text position.
		TopCenter = 1,
		//
		// Summary:
		//     Aligns the text to the upper right.
		TopRight = 2,
		//
		// Summary:
		//     Vertically centers the text to the left of the text position.
		MiddleLeft = 3,
		//
		// Summary:
		//     Centers the text at the text position.
		MiddleCenter = 4,
		//
		// Summary:
		//     Vertically centers the text to the right of the text position.
		MiddleRight = 5,
		//
		// Summary:
		//     Aligns the text to the lower left.
		BottomLeft = 6,
		//
		// Summary:
		//     Horizontally centers the text above the text position.
		BottomCenter = 7,
		//
		// Summary:
		//     Aligns the text to the lower right.
		BottomRight = 8,
	}
    /// <summary>
    /// IMap declares both directions of conversion: ToMap turns screen pixels into map units, and
    /// ToClient turns map units into screen pixels. InvokeRequired and Invoke mirror the Windows
    /// Forms control members, so state changes coming from another thread should be marshalled
    /// through Invoke.
    /// </summary>
    public interface IMap : IMapEvents
    {
        System.Drawing.Color BackColor { get; set; }

        double Scale { get; set; }

        Unit Unit { get; }

        SpatialReference SpatialReference { get; }

        SnappingEnvironment SnappingEnvironment { get; }

        double RotationAngle { get; set; }

        bool IsValid { get; }

        MapLayerCollection MapLayers { get; }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        bool DrawingEnabled { get; }

        /// <summary>
        /// The returned IntPtr is an unmanaged handle used to cancel drawing. Its lifetime is not
        /// managed by the garbage collector.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        IntPtr GetMapDrawingCancelReference();

        Envelope Extent { get; set; }

        Envelope FullExtent { get; set; }

        /// <summary>
        /// The rotated extent can differ from Extent whenever RotationAngle is not zero.
        /// </summary>
        Envelope RotatedExtent { get; }

        Coordinate ToMap(int x, int y);
        Coordinate ToMap(System.Drawing.Point screenPoint);
        Envelope ToMap(Rectangle screenExtent);
        /// <summary>
        /// These overloads convert a length, not a position. ToMap(int) turns pixels into map
        /// units, and ToClient(double) turns map units into whole pixels, so the result is rounded
        /// to an int.
        /// </summary>
        double ToMap(int screenDistance);
        void CenterAt(Coordinate location);
        System.Drawing.Point ToClient(Coordinate mapCoordinate);
        Rectangle ToClient(Envelope extent);
        int ToClient(double mapDistance);

        bool InvokeRequired { get; }
        object Invoke(Delegate method, params object[] args);

        /// <summary>
        /// EnableDrawing and DisableDrawing return an int rather than void, which suggests they
        /// report a count or state. Pair every DisableDrawing call with an EnableDrawing call.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        int EnableDrawing();

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        int DisableDrawing();

        Rectangle[] GetRedrawRectangles();
    }
}
namespace System.Windows.Forms {
    //
    // Summary:
    //     Represents a method that will invoke a delegate.
    public delegate void MethodInvoker();
}
namespace ESRI.ArcGIS.Mobile.CatalogServices {
    /// <summary>
    /// Catalog entries are either a service or a folder that holds further entries.
    /// </summary>
    public enum ServiceInfoType {
        Service = 0,
        Folder = 1,
    }
}
namespace ESRI.ArcGIS.Mobile.CoreApi
{
    /// <summary>
    /// Anti-aliasing starts at 1, not 0, so default(AntiAliasingOption) is not a named member.
    /// Casting 0 gives an undefined value rather than None.
    /// </summary>
    internal enum AntiAliasingOption
    {
        None = 1,
        TwoByTwo = 2,
        ThreeByThree = 3,
    }
    internal enum DomainType
    {
        CodedDomain = 1,
        RangeDomain = 2,
    }
    /// <summary>
    /// Layer type codes skip 1: Feature is 0 and Annotation is 2.
    /// </summary>
    internal enum LayerType
    {
        Feature = 0,
        Annotation = 2,
    }
    /// <summary>
    /// Field type codes run from -1 to 11, then jump to 64 for DateTime. Date at 5 and DateTime at
    /// 64 are different codes, so a lookup that expects contiguous values will fail on DateTime.
    /// </summary>
    internal enum NativeFieldType
    {
        Invalid = -1,
        Int16 = 0,
        Int32 = 1,
        Single = 2,
        Double = 3,
        String = 4,
        Date = 5,
        Oid = 6,
        Geometry = 7,
        Blob = 8,
        Raster = 9,
        Guid = 10,
        GlobalID = 11,
        DateTime = 64,
    }
    /// <summary>
    /// Only Success is 0. Callers should treat any non-zero result as the open having failed.
    /// </summary>
    internal enum OpenResult
    {
        Success = 0,
        FileNotFound = 1,
        InvalidVersion = 2,
        Failure = 3,
    }
    /// <summary>
    /// Paint operation codes also start at 1, so 0 names no operation.
    /// </summary>
    internal enum PaintOpType
    {
        RectangleMarker = 1,
        EllipseMarker = 2,
        Fill = 3,
        AreaMarker = 4,
        Stroke = 5,
        LineMarker = 6,
        ImageMarker = 7,
        Text = 8,
    }
    /// <summary>
    /// Redraw codes skip 1, and RedrawType has no member for that value.
    /// </summary>
    internal enum RedrawType
    {
        Full = 0,
        FromMapLayer = 2,
        FromGraphicLayer = 3,
    }
    /// <summary>
    /// Finished and FinishedNoUpdate both end a render. Only Finished implies that updated output
    /// exists. Canceled also ends the render without finishing.
    /// </summary>
    internal enum RenderProgress
    {
        Started = 0,
        Update = 1,
        Canceled = 2,
        Finished = 3,
        FinishedNoUpdate = 4,
    }
    internal enum RendererType
    {
        Annotation = 0,
        Simple = 1,
        UniqueValue = 2,
        ClassBreak = 3,
    }
    /// <summary>
    /// Schema numbers are not in release order by name: Version12 is 12, between Version930 at 7
    /// and Version100 at 13. Compare the numeric values, not the names, when ordering schemas.
    /// </summary>
    internal static class SchemaVersion
    {
        internal const int Version930 = 7;
        internal const int Version12 = 12;
        internal const int Version100 = 13;
        internal const int Version101 = 15;
        internal const int Version101Beta2 = 16;
    }
    /// <summary>
    /// Transaction results are zero on success and negative on failure, so a caller can test for a
    /// value below zero. A new error must take an unused negative value.
    /// </summary>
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
}
namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    public enum ExceptionType
    {
        Open = 0,
        Request = 1,
        Validation = 2,
    }
}
namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
    public enum LocationType
    {
        LabelOnly = 0,
        LabelAndLocation = 1,
    }
}
namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    using System;
    using System.Data;
    using ESRI.ArcGIS.Mobile.Geometries;

    /// <summary>
    /// CreateNew and Create differ in how they handle an existing cache. OpenOrCreate covers both
    /// the missing and the present case.
    /// </summary>
    public enum CacheOpenMode
    {
        Create = 0,
        CreateNew = 1,
        Open = 2,
        OpenOrCreate = 3,
    }
    public enum CacheVersion
    {
        None = 0,
        /// <summary>
        /// Each CacheVersion member takes its value from CoreApi.SchemaVersion, so the public enum
        /// and the internal schema numbers cannot drift apart. Version101Beta2 and Version12 have
        /// no public counterpart here.
        /// </summary>
        Version930 = CoreApi.SchemaVersion.Version930,
        Version100 = CoreApi.SchemaVersion.Version100,
        Version101 = CoreApi.SchemaVersion.Version101,

        // Other names the sync and request code compares schema versions under.
        Version920 = 5,
        v105 = Version920,
        Version1000 = CoreApi.SchemaVersion.Version100,
        V1_2_0 = CoreApi.SchemaVersion.Version930,
        V1_3_0 = CoreApi.SchemaVersion.Version100,
        V1_4_0 = CoreApi.SchemaVersion.Version101
    }
    /// <summary>
    /// UnknownError is -1 and NoError is 0. Each positive code names a single kind of column
    /// validation failure.
    /// </summary>
    public enum ColumnErrorCode
    {
        UnknownError = -1,
        NoError = 0,
        NullValueNotAllowed = 1,
        InvalidType = 2,
        InvalidSubtype = 3,
        InvalidGeometry = 4,
        InvalidStringLength = 5,
        InvalidDomainValue = 6,
    }
    public enum EditOperation {
        None,
        Add,
        Delete,
        Reset,
        DeletedAttachmentsUploaded,
        NewAttachmentsUploaded
    }
    /// <summary>
    /// Edit state codes start at -1 for NotDefined, so default(EditState) is Original, not
    /// NotDefined.
    /// </summary>
    public enum EditState
    {
        NotDefined = -1,
        Original = 0,
        Current = 1,
        Deleted = 2,
        Modified = 3,
        Added = 4,
    }
    /// <summary>
    /// EditingType is a bit set. VersionEditing is 16, not 4, so a value such as Editable |
    /// GeometryEditable | VersionEditing equals 19. NonEditable is 0 and cannot be tested with
    /// HasFlag, because every value contains it.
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
    public enum FeaturesChangedType {
        None,
        FeaturesRetrieved,
        FeaturesRemoved,
        FeaturesAdded,
        FeaturesModified,
        FeaturesUpdated,
        FeaturesDeleted,
        FeaturesRolledBack,
        FeaturesCommitted,
    }
    public enum FileOperation {
        MoveFile,
        CopyFile,
    }
    public interface IDomain
    {
        bool Validate(object proposedValue);
    }
    /// <summary>
    /// Each index property gives the column position used by the IDataRecord getters. GetFid,
    /// GetGeometry, GetGlobalId and GetSubtypeCode read those same columns directly.
    /// </summary>
    public interface IFeatureDataRecord : IDataRecord
    {
        int DisplayColumnIndex { get;  }

        FeatureSource FeatureSource { get; }

        int FidColumnIndex { get; }

        int GeometryColumnIndex { get; }

        int GlobalIdColumnIndex { get; }

        EditState StoredEditState { get; }

        int SubtypeColumnIndex { get; }

        byte[] GetBlob(int i);

        int GetFid();

        Geometry GetGeometry();

        GlobalId GetGlobalId();

        int GetSubtypeCode();
    }
    /// <summary>
    /// SetValues returns an int count, as IDataRecord.GetValues does. SetGeometry takes no index
    /// because it writes to GeometryColumnIndex.
    /// </summary>
    public interface IFeatureDataRecordEdit : IFeatureDataRecord, IDataRecord
    {
        void SetBlob(int i, byte[] blob);

        void SetBoolean(int i, bool value);

        void SetByte(int i, byte value);

        void SetChar(int i, char value);

        void SetDateTime(int i, DateTime value);

        void SetDecimal(int i, decimal value);

        void SetDouble(int i, double value);

        void SetFloat(int i, float value);

        void SetGeometry(Geometry value);

        void SetGuid(int i, Guid value);

        void SetInt16(int i, short value);

        void SetInt32(int i, int value);

        void SetInt64(int i, long value);

        void SetString(int i, string value);

        void SetValue(int i, object value);

        int SetValues(object[] values);
    }
    public interface IOrientableSymbol
    {
        double Angle { get; set; }
    }
	/// <summary>
	/// Request errors follow the same rule: NoError is 0 and every failure is a distinct negative
	/// number, running from -1 to -13.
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
	//
	// Summary:
	//     Specifies a step in an ongoing web request in which the RequestProgress
	//     event has been raised.
	public enum RequestProgressStep
	{
		//
		// Summary:
		//     Specifies the start processing step of the request progress.
		StartProcessing = 1,
		//
		// Summary:
		//     Specifies the processing step of the request progress.
		Processing = 2
	}
	//
	// Summary:
	//     Defines the reason(s) for when editing of a feature failed.
	//
	//     Error code for one feature can only be one of those enums.
	public enum SaveFeatureError
	{
		//
		// Summary:
		//     The feature could not be edited by reason that is not represented by
		//     the other error codes. A description of the reason is seen in StatusReason.
		EditCouldNotBeSaved = 0,
		//
		// Summary:
		//     A feature could not be edited because the original values did not match.
		OriginalValuesDoNotMatch = 1,
		//
		// Summary:
		//     You are trying to edit a feature that does not exist anymore (e.g. another
		//     user has deleted the same feature while you were editing it).
		FeatureDoNotExistAnymore = 2,
	}
	//
	// Summary:
	//     Defines the style of a simple marker symbol.
	public enum SimpleMarkerStyle
	{
		//
		// Summary:
		//     The marker is drawn as a circle.
		Circle = 0,
		//
		// Summary:
		//     The marker is drawn as a rectangle.
		Square = 1,
	}
	//
	// Summary:
	//     Specifies the which shape to snap to.
	[Flags]
	public enum SnappingType
	{
		//
		// Summary:
		//     No snapping.
		None = 0,
		//
		// Summary:
		//     Enable snapping to vertices.
		Vertex = 1,
		//
		// Summary:
		//     Enable snapping to edges.
		Edge = 2
	}
	//
	// Summary:
	//     Specifies the protocol to use when downloading features and rasters.
	public enum WebClientProtocolType
	{
		//
		// Summary:
		//     The SOAP web service protocol.
		SoapWebService = 1,
		//
		// Summary:
		//     The high-performance binary web service protocol (default).
		BinaryWebService = 2
	}
}
namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    public enum FeatureSyncStep {
        None,
        DecomposingExtent,
        ExtentDecomposed,
        DownloadingData,
        DataCached,
    }
    /// <summary>
    /// One synchronization transport. ExecuteRequest sends the whole request stream and returns the
    /// raw response bytes. Abort stops a request that is still running. Being IDisposable, an
    /// instance should be disposed once synchronization ends.
    /// </summary>
    internal interface ISynchronizationProtocol : System.IDisposable
    {
        byte[] ExecuteRequest(System.IO.Stream requestStream);
        void Abort();
    }
    /// <summary>
    /// Request codes are sent as a single byte, so each value must stay between 0 and 255. The
    /// numbers have gaps, such as 3, 8 and 11 to 13, and the names ending in 93 sit beside newer
    /// codes. Existing values must not be renumbered, because both ends of the exchange read them.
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
        UploadFeatures = 14,
        GetFeatureCount = 15,
        DownloadAttachments = 18,
        UploadAttachmnets = 19,
    }
    public enum SyncDirection
    {
        None,
        Bidirectional,
        DownloadOnly,
        UploadOnly,
    }
    public enum SyncPhase {
        None,
        Uploading,
        Downloading,
    }
    public enum SyncState {
        Ready,
        Synchronizing,
    }
}
namespace ESRI.ArcGIS.Mobile.FeatureCaching.Transactions
{
    /// <summary>
    /// Transaction types are numbered differently from EditOperation and EditState. Convert between
    /// them by name, not by value.
    /// </summary>
    internal enum EditTransactionType
    {
        DeleteFeature = 0,
        ModifyFeature = 1,
        AddNewFeature = 2,
    }
    /// <summary>
    /// The abort argument tells the callback whether the transaction is being abandoned instead of
    /// completed.
    /// </summary>
    internal delegate void TransactionCallbackDelegate(bool abort);
}
namespace ESRI.ArcGIS.Mobile.Geometries
{
    using System;
    using System.Collections.Generic;
    using ESRI.ArcGIS.Mobile.SpatialReferences;

    /// <summary>
    /// Buffer cap styles start at 1, so default(BufferStyle) is not a named style.
    /// </summary>
    internal enum BufferStyle
    {
        CapRound = 1,
        CapButt = 2,
        CapSquare = 3,
    }
	//
	// Summary:
	//     Defines the values used for the CoordinatesChangedEventArgs.ChangeType event.
	public enum CoordinatesChangedType
	{
		//
		// Summary:
		//     A Reset event occurred.
		Reset = 0,
		//
		// Summary:
		//     A Cleared event occurred.
		Cleared = 1,
		//
		// Summary:
		//     A Reversed event occurred.
		Reversed = 2,
		//
		// Summary:
		//     A range of coordinates was added.
		RangeCoordinatesAdded = 3,
		//
		// Summary:
		//     A coordinate was added.
		CoordinateAdded = 4,
		//
		// Summary:
		//     A coordinate was moved.
		CoordinateMoved = 5,
		//
		// Summary:
		//     A coordinate was changed.
		CoordinateChanged = 6,
		//
		// Summary:
		//     A coordinate was deleted.
		CoordinateDeleted = 7,
		//
		// Summary:
		//     A range of coordinates was removed.
		RangeCoordinatesRemoved = 8
	}
    //
    // Summary:
    //     Defines the values used to describe the geometric relationship between
    //     two geometries.
    public enum GeometricRelationshipType
    {
        //
        // Summary:
        //     Any geometric relationship.
        Any = 0,
        //
        // Summary:
        //     The boundary and interior of the first geometry must intersect anywhere
        //     with the boundary or interior or both of the other geometry.
        Intersect = 1,
        //
        // Summary:
        //     The boundary and interior of the first geometry must touch the boundary
        //     or interior or both of the other geometry.
        Touch = 4,
        //
        // Summary:
        //     The interior of the first geometry must overlap the interior of the
        //     other geometry and both must have the same dimension.
        Overlap = 5,
        //
        // Summary:
        //     The interior of the first geometry must cross the interior of the other
        //     geometry and the intersection must be a dimension lower than the maximum
        //     dimension of both geometrie.
        Cross = 6,
        //
        // Summary:
        //     The interior and boundary of the first geometry must not intersect anywhere
        //     with the exterior of the other geometry.
        Within = 7,
        //
        // Summary:
        //     The interior and boundary of the other geometry must not intersect anywhere
        //     with the exterior of the first.
        Contain = 8,
        //
        // Summary:
        //     The interior and boundary of the first geometry must not intersect anywhere
        //     with the interior and boundary of the other geometry.
        Disjoint = 10,
        //
        // Summary:
        //     The envelopes of the geometries intersect.
        Envelop = 2,
        //
        // Summary:
        //     A relationship given as a 9-intersection model pattern.
        Custom = 9,
        Relation = Custom
    }
	//
	// Summary:
	//     Defines the values used for the GeometryChangedEventArgs.ChangeType event.
	public enum GeometryChangedType
	{
		//
		// Summary:
		//     A part was added.
		PartAdded = 0,
		//
		// Summary:
		//     A part was deleted.
		PartDeleted = 2,
		//
		// Summary:
		//     A part was reset.
		PartReset = 3,
		//
		// Summary:
		//     A part was reversed.
		PartReversed = 4,
		//
		// Summary:
		//     A range of one or more coordinates was added.
		RangeCoordinatesAdded = 5,
		//
		// Summary:
		//     A coordinate was added.
		CoordinateAdded = 6,
		//
		// Summary:
		//     A coordinate was changed.
		CoordinateChanged = 8,
		//
		// Summary:
		//     A coordinate was deleted.
		CoordinateDeleted = 9,
		//
		// Summary:
		//     The geometry was cleared.
		Cleared = 10,
		//
		// Summary:
		//     Range of coordinates removed
		RangeCoordinatesRemoved = 11
	}
	//
	// Summary:
	//     Defines the simple geometry dimension. It also defines two special values
	//     - True and False - that must be returned by methods such as Within when
	//     exported geometry is not a standard geometry but specifies a standard geometry.
	public enum GeometryDimension
	{
		//
		// Summary:
		//     Any dimension. For internal use only.
		Any = -3,
		//
		// Summary:
		//     True. For internal use only.
		True = -2,
		//
		// Summary:
		//     False. For internal use only.
		False = -1,
		//
		// Summary:
		//     A geometry of dimension 0.
		Point = 0,
		//
		// Summary:
		//     A geometry of dimension 1.
		Line = 1,
		//
		// Summary:
		//     A geometry of dimension 2.
		Area = 2
	}
    /// <summary>
    /// Parallel is -1 so it stays apart from the On, Left and Right sides, which run from 0 to 2.
    /// </summary>
    internal enum GeometryPosition
    {
        On = 0,
        Left = 1,
        Right = 2,
        Parallel = -1,
    }
    public enum GeometryType
    {
        Null = 0,
        Point = 1,
        Multipoint = 2,
        Polyline = 3,
        Polygon = 4,
        Envelope = 5,
    }
    /// <summary>
    /// The relation test runs on the two aldeVio geometries passed in, not on the instance
    /// it is called on.
    /// </summary>
    internal interface IBorgGeometry
    {
        bool Relate(aldeVio.Geometry inputGeometry1, aldeVio.Geometry inputGeometry2, GeometricRelationshipType relationship);
    }
	//
	// Summary:
	//     Defines an interface for a geometry that has bounding its extents.
	public interface IBoundable
	{
		//
		// Summary:
		//     Getting the extent of this bounding instance.
		Envelope Extent { get; }
	}
    /// <summary>
    /// Every geometry can be bounded through IBoundable.Extent and is XML-serializable through
    /// IXmlSerializable. ConvertGeometry gives the aldeVio form that IBorgGeometry.Relate
    /// accepts.
    /// </summary>
    public interface IGeometry : IBoundable, System.Xml.Serialization.IXmlSerializable
    {
        GeometryType GeometryType { get; }

        GeometryDimension BoundaryDimension { get; }

        GeometryDimension Dimension { get; }

        bool IsEmpty { get; }

        bool IsGeometryCollection { get; }

        double Distance(IGeometry other);

        IList<CoordinateCollection> Parts { get; }

        byte[] ExportToEsriShape();

        /// <summary>
        /// The spatial reference argument describes the coordinates this geometry is currently in.
        /// </summary>
        byte[] ExportToWgs84EsriShape(SpatialReference spatialReference);

        bool EquivalentTo(IGeometry other);

        bool Relate(IGeometry geometry, GeometricRelationshipType relationship);

        bool Intersects(IGeometry geometry);

        bool Disjoint(IGeometry geometry);

        bool Crosses(IGeometry geometry);

        bool Touches(IGeometry geometry);

        bool Within(IGeometry geometry);

        void Clear();

        IGeometry Clone();

        /// <summary>
        /// The result is the geometry type consumed by IBorgGeometry.Relate.
        /// </summary>
        aldeVio.Geometry ConvertGeometry();
    }
    /// <summary>
    /// This interface builds a geometry one coordinate at a time around a cursor. CurrentPartIndex
    /// chooses the part and CurrentCoordinateIndex chooses the position within it. Insert,
    /// InsertAfter, Delete and Move all act relative to that cursor, so set the indexes before
    /// calling them.
    /// </summary>
    public interface IGeometryConstruction
    {
        event EventHandler<GeometryChangedEventArgs> GeometryChanged;

        event EventHandler CurrentPartIndexChanged;

        event EventHandler CurrentCoordinateIndexChanged;

        IList<CoordinateCollection> Parts { get; }
        
        bool IsValid { get; }

        int CurrentPartIndex { get; set; }

        int CurrentCoordinateIndex { get; set; }

        CoordinateCollection CurrentPart { get; }

        /// <summary>
        /// AddCoordinate appends, while InsertCoordinate and InsertCoordinateAfter place the new
        /// coordinate relative to CurrentCoordinateIndex.
        /// </summary>
        void AddCoordinate(Coordinate coordinate);

        void AddCoordinates(CoordinateCollection coordinates);

        void InsertCoordinate(Coordinate coordinate);

        void InsertCoordinates(CoordinateCollection coordinates);

        void InsertCoordinateAfter(Coordinate coordinate);

        void InsertCoordinatesAfter(CoordinateCollection coordinates);

        void DeleteCurrentCoordinate();

        void MoveCurrentCoordinate(Coordinate coordinate);
    }
    /// <summary>
    /// Collinearity is kept apart from Intersection because overlapping collinear segments share a
    /// run of points, not one point.
    /// </summary>
    internal enum IntersectionType
    {
        NoIntersection = 0,
        Intersection = 1,
        Collinearity = 2,
    }
    /// <summary>
    /// Shape type codes are not grouped by suffix. For example PointZ is 9, PointZM is 11 and
    /// PointM is 21. Map between types through the named members, not by adding offsets. TypeLast
    /// at 55 sits one above the highest General type code.
    /// </summary>
    internal enum ShapeType
    {
        Null = 0,
        Point = 1,
        PointM = 21,
        PointZM = 11,
        PointZ = 9,
        Multipoint = 8,
        MultipointM = 28,
        MultipointZM = 18,
        MultipointZ = 20,
        Polyline = 3,
        PolylineM = 23,
        PolylineZM = 13,
        PolylineZ = 10,
        Polygon = 5,
        PolygonM = 25,
        PolygonZM = 15,
        PolygonZ = 19,
        MultiPatchM = 31,
        MultiPatch = 32,
        GeneralPolyline = 50,
        GeneralPolygon = 51,
        GeneralPoint = 52,
        GeneralMultipoint = 53,
        GeneralMultiPatch = 54,
        TypeLast = 55,
    }
    /// <summary>
    /// Rank values decide the order of sweep-line events that occur at the same position: Insert at
    /// 0 comes before Delete at 1.
    /// </summary>
    internal enum SweepLineEventRanks
    {
        Insert = 0,
        Delete = 1,
    }
	//
	// Summary:
	//     Defines the topological location within a geometry.
	public enum TopologyLocation
	{
		//
		// Summary:
		//     The specified point does not fall within the specified geometry.
		Null = -1,
		//
		// Summary:
		//     The interior of the specified geometry.
		Interior = 0,
		//
		// Summary:
		//     The boundary of the specified geometry.
		Boundary = 1,
		//
		// Summary:
		//     The exterior of the specified geometry.
		Exterior = 2
	}
}
namespace ESRI.ArcGIS.Mobile.Gps {
    using System;

    //
    // Summary:
    //     Identifies the type of satellites that are tracking the GPS receiver.
    public enum Constellation {
        //
        // Summary:
        //     The satellites tracking the GPS receiver are GPS satellites.
        GPS = 0,
        //
        // Summary:
        //     The satellites tracking the GPS receiver are SBAS satellites.
        SBAS = 1,
        //
        // Summary:
        //     The satellites tracking the GPS receiver are GLONASS satellites.
        GLONASS = 2
    }
	//
	// Summary:
	//     Specifies the baud rate used by a device.
	public enum GpsBaudRate
	{
		/// <summary>
		/// Each member's value is the baud rate itself, so a cast to int gives the rate directly.
		/// </summary>
		BaudRate1200 = 1200,
		BaudRate2400 = 2400,
		BaudRate4800 = 4800,
		BaudRate9600 = 9600,
		BaudRate14400 = 14400,
		BaudRate19200 = 19200,
		BaudRate38400 = 38400,
		BaudRate56000 = 56000,
		BaudRate57600 = 57600,
		BaudRate115200 = 115200
	}
    //
    // Summary:
    //     Enumeration that specifies which data value has changed.
    [Flags]
    public enum GpsChangeType {
        //
        // Summary:
        //     No change has been made in the GPS data.
        NoChange = 0,
        //
        // Summary:
        //     A change has been made to the position data.
        Position = 1,
        //
        // Summary:
        //     A change has been made to the altitude data.
        Altitude = 2,
        //
        // Summary:
        //     The course or speed or both have changed.
        CourseOrSpeed = 4,
        //
        // Summary:
        //     The number of satellites being used in determining the position fix
        //     has changed.
        Satellites = 8,
        //
        // Summary:
        //     The overall quality of the position fix has changed.
        Quality = 16,
        //
        // Summary:
        //     The GPS recevier’s position fix status has changed.
        FixStatus = 32
    }
    //
    // Summary:
    //     Enumeration that specifies the current position fix status of the GPS
    //     receiver.
    public enum GpsFixStatus {
        //
        // Summary:
        //     The current status of the GPS receiver is invalid.
        Invalid = 0,
        //
        // Summary:
        //     The GPS receiver has no position fix; the same value as Invalid.
        NoFix = Invalid,
        //
        // Summary:
        //     The GPS receiver has a valid GPS position fix.
        GpsFix = 1,
        //
        // Summary:
        //     The GPS receiver has a current connection to and is being controlled
        //     by a differential GPS (DGPS) nearby base station.
        DGpsFix = 2,
        //
        // Summary:
        //     The GPS receiver has received a valid GPS position fix from the most
        //     recent synchronized GPS pulse.
        PpsFix = 3,
        //
        // Summary:
        //     The GPS receiver has a real-time kinematic (RTK) position fix.
        RealTimeKinematic = 4,
        //
        // Summary:
        //     The GPS receiver has a float real-time kinematic (RTK) position fix.
        FloatRealTimeKinematic = 5,
        //
        // Summary:
        //     The GPS receiver’s position has been estimated.
        Estimated = 6,
        //
        // Summary:
        //     The position is being determined by hand instead of a GPS receiver.
        ManualInputMode = 7,
        //
        // Summary:
        //     The GPS receiver is in simulation or test mode and is not processing
        //     GPS information.
        SimulationMode = 8
    }
    //
    // Summary:
    //     An enumeration used to control how the interval between GPS track points
    //     recorded is determined.
    public enum GpsStreamingMode {
        //
        // Summary:
        //     The interval between track points should be based on a timed interval.
        Time = 0,
        //
        // Summary:
        //     The interval between track points should be based on a distance interval,
        //     measured in either meters (metric) or feet (imperial).
        Distance = 1
    }
	//
	// Summary:
    //     Specifies the position used when rendering the GPS track satellite display.
	public enum GpsTrackSatelliteDisplayPosition {
		//
		// Summary:
		//     Do not display the satellite display.
		None = 0,
		//
		// Summary:
		//     Specifies that the bottom left corner should be used as the satellite
		//     display's anchor point.
		BottomLeft = 1,
		//
		// Summary:
		//     Specifies that the bottom right corner should be used as the satellite
		//     display's anchor point.
		BottomRight = 2,
		//
		// Summary:
		//     Specifies that the center should be used as the satellite display’s
		//     anchor point.
		Center = 3,
		//
		// Summary:
		//     Specifies that the top left corner should be used as the satellite
		//     display’s anchor point.
		TopLeft = 4,
		//
		// Summary:
		//     Specifies that the top right corner should be used as the satellite
		//     display’s anchor point.
		TopRight = 5
	}
	//
	// Summary:
	//     Specifies the offset direction for a lateral offset operation being performed.
	public enum LateralOffsetDirection
	{
		//
		// Summary:
		//     Offset to right.
		Right = 0,
		//
		// Summary:
		//     Offset to left.
		Left = 1
	}
	//
	// Summary:
	//     Defines the types of NMEA sentences.
	public enum NmeaSentenceType
	{
		//
		// Summary:
		//     Unknow NMEA sentence type.
		Unknown = 0,
		//
		// Summary:
		//     Global Positioning System Fixed Data, i.e. latitude, longitude, elevation
		//     message.
		GlobalPositioning = 1,
		//
		// Summary:
		//     Recommended (Minimum) Specific GPS/TRANSIT Data.
		RecommendedMinimum = 2,
		//
		// Summary:
		//     GPS Satellite Status, i.e. quality and accuracy of the GPS signal.
		SatelliteStatus = 3,
		//
		// Summary:
		//     Satellites in View, i.e. sends the whereabouts of the GPS satellites.
		SatellitesInView = 4,
		//
		// Summary:
		//     Track Made good and Ground Speed.
		Tracking = 5
	}
}
namespace ESRI.ArcGIS.Mobile.SpatialReferences {
    //
    // Summary:
    //     Defines the conversion mode used in the conversion from a projected coordinate
    //     system to a Geographic Area Reference System (GARS) string.
    public enum GarsConversionMode
    {
        //
        // Summary:
        //     The string represents the position of the lower left corner for the
        //     cell.
        LowerLeft = 0,
        //
        // Summary:
        //     The string represents the position of the center of the cell.
        Center = 1
    }
	//
	// Summary:
	//     Defines transformation methods for performing a datum transformation. A
	//     datum is a geodetic reference through which there are multiple mathematical
	//     ways to perform the conversion between geographic and projected coordinate
	//     systems.
	public enum GeoTransformationType
	{
		//
		// Summary:
		//     The transformation is not supported.
		NotSupported = 0,
		//
		// Summary:
		//     Direct transformation.
		Direct = 1,
		//
		// Summary:
		//     Molodensky transformation with standard deviations from 0-5 meters.
		MolodenskyBadekas = 2,
		//
		// Summary:
		//     Molodensky transformation with standard deviations from 5-20 meters.
		MolodenskyAbridged = 3,
		//
		// Summary:
		//     Molodensky transformation for standard deviations greater than 20 meters.
		Molodensky = 4,
		//
		// Summary:
		//     Geocentric translation method (no rotational parameters).
		GeocentricTranslation = 5,
		//
		// Summary:
		//     Coordinate frame transformation
		CoordinateFrame = 6,
		//
		// Summary:
		//     Position vector transformation
		PositionVector = 7,
		//
		// Summary:
		//     Transforms by the longitude rotation method.
		LongitudeRotation = 8,
		//
		// Summary:
		//     Bursa Wolf Transformation Method
		BursaWolf = 9
	}
	//
	// Summary:
	//     Defines the conversion mode between a projected coordinate system and a
	//     Military Grid Reference System (MGRS) string.
	public enum MgrsConversionMode
	{
		//
		// Summary:
		//     A conversion mode determined when converting a string to a coordinate
		//     system.
		Automatic = 0,
		//
		// Summary:
		//     A conversion mode using the United States National Grid.
		USNG = 1,
		//
		// Summary:
		//     A conversion mode for new style MRGS.
		NewStyle = 2,
		//
		// Summary:
		//     A conversion mode for old style MRGS.
		OldStyle = 3,
		//
		// Summary:
		//     A conversion mode for new style MRGS with definition for Zone 01.
		NewWith180InZone01 = 11,
		//
		// Summary:
		//     A conversion mode for old style MRGS  with definition for Zone 01.
		OldWith180InZone01 = 12
	}
    // Summary:
    //     Use this enum to determine in what direction the transformation was performed.
    internal enum TransformationDirection
    {
        /// <summary>
        /// The names keep the underlying library's style. Value 0 is the forward direction, from
        /// system 1 to system 2.
        /// </summary>
        PE_TRANSFORM_1_TO_2 = 0,
        PE_TRANSFORM_2_TO_1 = 1
    }
	//
	// Summary:
	//     Defines the Universal Transverse Mercator (UTM) conversion mode.
	public enum UtmConversionMode
	{
		//
		// Summary:
		//     The default UTM mode.
		Default = 0,
		//
		// Summary:
		//     The UTM is a sequence of two sequences (a two-digit sequence and four
		//     alphanumeric characters), separated by a space.
		AddSpaces = 1,
		//
		// Summary:
		//     Indicates whether north or south is used in UTM.
		UseNorthSouth = 2
	}
}
namespace ESRI.ArcGIS.Mobile.WinForms
{
    using System;

	//
	// Summary:
	//     Defines the map-related events for a map control on Windows Forms.
	public interface IMapWinFormsEvents
	{
		//
		// Summary:
		//     Occurs when a part of the control is paiting.
		event EventHandler<MapPaintEventArgs> Paint;
		//
		// Summary:
		//     Occurs when a MapAction will be changed.
		event EventHandler MapActionChanging;
		//
		// Summary:
		//     Occurs when a MapAction has been changed.
		event EventHandler MapActionChanged;
		//
		// Summary:
		//     Occurs when the mouse pointer is over the control and a mouse button
        //     is pressed.
		event EventHandler<MapMouseEventArgs> MouseDown;
		//
		// Summary:
		//     Occurs when the mouse pointer is over the control and a mouse button
        //     is released.
		event EventHandler<MapMouseEventArgs> MouseUp;
		//
		// Summary:
		//     Occurs when the mouse pointer is moved over the control.
		event EventHandler<MapMouseEventArgs> MouseMove;
	}
	//
	// Summary:
	//     Defines the position of the scale bar.
	public enum ScaleBarDisplayPosition
	{
		//
		// Summary:
		//     The scale bar is not visible.
		None = 0,
		//
		// Summary:
		//     Position the scale bar in the bottom center.
		BottomCenter = 1,
		//
		// Summary:
		//     Position the scale bar in the bottom left.
		BottomLeft = 2,
		//
		// Summary:
		//     Position the scale bar in the bottom right.
		BottomRight = 3,
		//
		// Summary:
		//     Position the scale bar in the top center.
		TopCenter = 4,
		//
		// Summary:
		//     Position the scale bar in the top left.
		TopLeft = 5,
		//
		// Summary:
		//     Position the scale bar in the top right.
		TopRight = 6
	}
	//
	// Summary:
	//     Defines the vertical position of the labels on a scale bar.
	public enum ScaleBarLabelPosition
	{
		//
		// Summary:
		//     Position the labels above the scale bar's rectangle.
		Above = 0,
		//
		// Summary:
		//     Position the labels inside the center of the scale bar's rectangle.
		Center = 1,
		//
		// Summary:
		//     Position the labels below the scale bar's rectangle.
		Below = 2
	}
	//
	// Summary:
	//     Defines the type of selection.
	public enum SelectionType
	{
		//
		// Summary:
		//     The selection extent is the interactively created extent defined by
		//     the mouse down and mouse up operations.
		Envelope = 0,
		//
		// Summary:
		//     The selection extent is based on a click location and the SelectionTolerance.
		Point = 1,
		//
		// Summary:
		//     The selection results be the features from an interactively created
		//     polygon.
		Polygon = 2
	}
}
