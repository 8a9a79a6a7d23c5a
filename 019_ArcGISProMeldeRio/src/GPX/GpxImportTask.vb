' Imports GPX files into an existing ArcGIS Pro feature layer as point, polyline or polygon
' features. ExecuteProcessAsync adds the four GPX attribute fields to the layer first, then builds
' the features in memory and writes them in a single edit operation. AddGPXDataToLayerAsync
' chooses the import path from the import type given to the constructor. Every path reads each
' file's points through GpxManager, projects them from WGS84 into the layer's spatial reference
' and pairs each geometry with an attribute dictionary. Initialize resolves every file path before
' the processing starts.
Imports System.Globalization
Imports System.IO
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Core.Internal.CIM
Imports ArcGIS.Desktop.Catalog
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports ArcGISPro_MeldeRio.FileHelper
Imports ArcGISPro_MeldeRio.Processing
Namespace GPX
Public Class GpxImportTask
    Inherits ProcessingTask

    ''' <summary>
    ''' Source files. Any file whose GetPath returns an empty string is skipped by every import
    ''' path.
    ''' </summary>
    Private _listOfGpxFiles As IEnumerable(Of IFile)
    Private ReadOnly _gpxImportType As GpxImportType
    ''' <summary>
    ''' Chooses the output shape. Point gives one feature per GPX point, Polyline and Polygon give
    ''' one feature per track or point list, and any other value falls to the polygon branch.
    ''' </summary>
    Private _geometryType As GeometryType
    ''' <summary>
    ''' When true, times parsed as UTC are shifted to the machine's local zone before they are
    ''' formatted.
    ''' </summary>
    Private _convertToLocalTime As Boolean
    ''' <summary>
    ''' Copied from the layer name at construction and used only in the progress status text.
    ''' </summary>
    Private _outputName As String
    Private ReadOnly _geodatabasePath As String = ""


    Public ReadOnly Property ListOfGpxFiles As IEnumerable(Of IFile)
        Get
            Return _listOfGpxFiles
        End Get
    End Property
    Public ReadOnly Property GeometryType As GeometryType
        Get
            Return _geometryType
        End Get
    End Property
    Public ReadOnly Property ConvertToLocalTime As Boolean
        Get
            Return _convertToLocalTime
        End Get
    End Property

    Public ReadOnly Property OutputName As String
        Get
            Return _outputName
        End Get
    End Property
    Private _outputFeatureLayer As FeatureLayer
    Public ReadOnly Property OutputFeatureLayer As FeatureLayer
        Get
            Return _outputFeatureLayer
        End Get
    End Property

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.ImporterGPX
        End Get
    End Property

    ''' <summary>
    ''' The caller supplies the target layer, so the task only adds fields and features to it and
    ''' never creates a new layer.
    ''' </summary>
    Sub New(outputFeatureLayer As FeatureLayer, listOfGpxFiles As IEnumerable(Of IFile), gpxImportType As GpxImportType, geometryType As GeometryType, convertToLocalTime As Boolean, callerWindow As Windows.Window)
        MyBase.New(callerWindow)
        _outputFeatureLayer = outputFeatureLayer
        _outputName = outputFeatureLayer.Name
        _listOfGpxFiles = listOfGpxFiles
        _gpxImportType = gpxImportType
        _geometryType = geometryType
        _convertToLocalTime = convertToLocalTime
    End Sub

    ''' <summary>
    ''' Four text fields of length 255. Time is stored as formatted text rather than as a date
    ''' field. The attribute dictionaries use these same names as keys, so the fields must exist
    ''' before features are created.
    ''' </summary>
    Protected ReadOnly Property GpxFields As IEnumerable(Of FeatureClassFieldPairing)
        Get
            Dim result As List(Of FeatureClassFieldPairing) = New List(Of FeatureClassFieldPairing)

            result.Add(New FeatureClassFieldPairing(FieldType.String, "Ident", 255, -1))
            result.Add(New FeatureClassFieldPairing(FieldType.String, "Cmt", 255, -1))
            result.Add(New FeatureClassFieldPairing(FieldType.String, "Sym", 255, -1))
            result.Add(New FeatureClassFieldPairing(FieldType.String, "Time", 255, -1))

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as GeometryType.
    ''' </summary>
    Protected ReadOnly Property OutputGeometryType As GeometryType
        Get
            Return GeometryType
        End Get
    End Property

    ''' <summary>
    ''' Builds the attribute row for one point. A trackpoint gets only Ident and Time, so its Cmt
    ''' and Sym stay unset. Any other point is cast to GpxWaypoint and also gets Cmt and Sym.
    ''' Polyline and polygon features take this row from their first point only.
    ''' </summary>
    Private Function GetFeatureAttributesFromGpxPoint(gpxPoint As GpxPoint) As Dictionary(Of String, Object)
        Dim resultCollection As New Dictionary(Of String, Object)

        resultCollection.Add("Ident", gpxPoint.Name)

        If TypeOf (gpxPoint) Is GpxTrackpoint Then
            Dim gpxTrackPoint As GpxTrackpoint = CType(gpxPoint, GpxTrackpoint)
            resultCollection.Add("Time", GetTimeString(gpxTrackPoint.Date))

        Else
            Dim gpxWaypoint As GpxWaypoint = CType(gpxPoint, GpxWaypoint)

            resultCollection.Add("Cmt", gpxWaypoint.Cmt)
            resultCollection.Add("Sym", gpxWaypoint.Sym)
            resultCollection.Add("Time", GetTimeString(gpxWaypoint.Time))
        End If


        Return resultCollection
    End Function

    ''' <summary>
    ''' Example: "2021-06-03T14:05:09Z" parses with Utc kind and, without local conversion, returns
    ''' "2021 06 03 14:05:09". Text that does not parse, including Nothing, returns an empty string.
    ''' </summary>
    Private Function GetTimeString(time As String) As String
        Dim timeResult As DateTime
        ' RoundtripKind keeps the zone marker, so a trailing Z gives a UTC value that ToLocalTime
        ' can convert. A value with no zone marker has Unspecified kind, and ToLocalTime treats it
        ' as UTC.
        If DateTime.TryParse(time, CultureInfo.CurrentCulture, DateTimeStyles.RoundtripKind, timeResult) Then
            If _convertToLocalTime Then
                timeResult = timeResult.ToLocalTime
            End If

            ' The year is tested after any local conversion, so a time that crosses into or out of
            ' 2005 through the zone shift is judged by its converted year.
            If timeResult.Year < 2005 Then
                'addseconds to 2005
                timeResult = timeResult.AddSeconds(6.1935479E+8)
            End If

            ' The invariant culture keeps the digits and separators the same whatever the user's
            ' regional settings are.
            Return timeResult.ToString("yyyy MM dd HH:mm:ss", CultureInfo.InvariantCulture)
        Else
            Return ""
        End If
    End Function
    Protected Overrides Sub CleanUpAfterException()
    End Sub
    ''' <summary>
    ''' Resolves every file path up front, with one progress step per file, before the base class
    ''' initialization runs.
    ''' </summary>
    Protected Overrides Async Function [Initialize]() As Threading.Tasks.Task
        TaskProgress.Status = My.Resources.CréationDesFichiersTemporaires
        TaskProgress.MaxNumberOfSteps = ListOfGpxFiles.Count

        For Each iFile In ListOfGpxFiles
            Await iFile.GetPath
            TaskProgress.PerformStep()
        Next

        Await MyBase.Initialize()
    End Function

    ''' <summary>
    ''' Gathers the tracks from all files into one sequence, in file order. The file name is passed
    ''' along with the path.
    ''' </summary>
    Private Async Function GetListOfTracks() As Threading.Tasks.Task(Of IEnumerable(Of GpxTrack))
        Dim resultQueue As New Queue(Of GpxTrack)

        For Each iFile In ListOfGpxFiles
            Dim iFilePath = Await iFile.GetPath
            If iFilePath = "" Then Continue For
            GpxManager.GetListOfTracksFromGpxFile(iFilePath, iFile.Name).ForEach(Sub(gpxTrack) resultQueue.Enqueue(gpxTrack))
        Next
        Return resultQueue
    End Function

    ''' <summary>
    ''' Gathers the waypoints from all files into one sequence, in file order.
    ''' </summary>
    Private Async Function GetListOfWaypoints() As Threading.Tasks.Task(Of IEnumerable(Of GpxWaypoint))
        Dim resultQueue As New Queue(Of GpxWaypoint)

        For Each iFile In ListOfGpxFiles
            Dim iFilePath = Await iFile.GetPath
            If iFilePath = "" Then Continue For
            GpxManager.GetListOfWaypointsFromGpxFile(iFilePath).ForEach(Sub(gpxPoint) resultQueue.Enqueue(gpxPoint))
        Next

        Return resultQueue
    End Function

    ''' <summary>
    ''' Only builds the geometry and attribute pairs. It writes nothing;
    ''' AddFeaturesToOutputFeatureLayer does the writing.
    ''' </summary>
    Protected Async Function AddGPXDataToLayerAsync() As Threading.Tasks.Task(Of List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))))
        TaskProgress.Status = My.Resources.ImportationDesDonnéesGPX


        ' File mode combines tracks and waypoints. The other three modes each read a single kind
        ' of element. An unknown enum value throws instead of returning an empty list.
        If _gpxImportType = GpxImportType.ActiveTrack Then
            Return Await ImportActiveTrackAsync()

        ElseIf _gpxImportType = GpxImportType.Track Then
            Return Await ImportTrackAsync()

        ElseIf _gpxImportType = GpxImportType.Waypoint Then
            Return Await ImportWaypoints()

        ElseIf _gpxImportType = GpxImportType.File Then
            Return Await ImportAndroidGpxAsync()

        Else
            Throw New NotSupportedException(_gpxImportType.ToString)
        End If

    End Function

    ''' <summary>
    ''' Works like ImportTrackAsync, except that every resulting feature gets "Active log" as its
    ''' Ident, replacing the track or point names.
    ''' </summary>
    Private Async Function ImportActiveTrackAsync() As Threading.Tasks.Task(Of List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))))
        Dim resultCollection As New List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object)))

        For Each iFile In ListOfGpxFiles
            Dim iFilePath = Await iFile.GetPath
            If iFilePath = "" Then Continue For
            Dim listOfTracks = GpxManager.GetListOfTracksFromGpxFile(iFilePath, iFile.Name)

            ' Each file's call resets the progress bar, so progress restarts for every file.
            Dim result = Await ImportTracksAsync(listOfTracks, "Active log")


            For Each keyValuePair In result
                resultCollection.Add(New Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(keyValuePair.Key, keyValuePair.Value))
            Next

        Next

        Return resultCollection
    End Function

    ''' <summary>
    ''' Imports every track from every file. A track with a name overrides its points' names in
    ''' Ident.
    ''' </summary>
    Private Async Function ImportTrackAsync() As Threading.Tasks.Task(Of List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))))
        Dim resultCollection As New List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object)))

        For Each iFile In ListOfGpxFiles

            Dim iFilePath = Await iFile.GetPath

            If iFilePath = "" Then Continue For
            Dim listOfTracks = GpxManager.GetListOfTracksFromGpxFile(iFilePath, iFile.Name)

            Dim result = Await ImportTracksAsync(listOfTracks)

            For Each keyValuePair In result
                resultCollection.Add(New Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(keyValuePair.Key, keyValuePair.Value))
            Next
        Next
        Return resultCollection
    End Function

    ''' <summary>
    ''' Processes files one at a time. In Point mode, each waypoint becomes its own feature.
    ''' </summary>
    Private Async Function ImportWaypoints() As Threading.Tasks.Task(Of List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))))
        Dim resultCollection As New List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object)))

        For Each iFile In ListOfGpxFiles
            Dim iFilePath = Await iFile.GetPath
            If iFilePath = "" Then Continue For
            Dim listOfWaypoints = GpxManager.GetListOfWaypointsFromGpxFile(iFilePath)
            ' Skipping empty files also keeps First from being called on an empty list in the
            ' polyline and polygon builders.
            If Not listOfWaypoints.Any Then Continue For
            ' For line or polygon output, each file's waypoints become one feature, and a file
            ' without waypoints is skipped.
            If GeometryType = ArcGIS.Core.Geometry.GeometryType.Point Then
                Dim result = Await GetListOfPointFeaturesFromListOfGpxPointsAsync(listOfWaypoints)
                For Each keyValuePair In result
                    resultCollection.Add(New Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(keyValuePair.Key, keyValuePair.Value))
                Next

            ElseIf GeometryType = ArcGIS.Core.Geometry.GeometryType.Polyline Then
                Dim result = Await GetPolylineFeatureFromListOfGpxPointsAsync(listOfWaypoints)
                resultCollection.Add(New Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(result.Key, result.Value))
            Else
                Dim result = Await GetPolygonFeatureFromListOfGpxPointsAsync(listOfWaypoints)
                resultCollection.Add(New Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(result.Key, result.Value))
            End If
        Next
        Return resultCollection
    End Function

    ''' <summary>
    ''' Tracks take priority over waypoints. Waypoints are imported only when no file holds a single
    ''' track, and then the waypoints of all files are merged. For line or polygon output that merge
    ''' yields one feature across every file, unlike ImportWaypoints, which makes one feature per
    ''' file.
    ''' </summary>
    Private Async Function ImportAndroidGpxAsync() As Threading.Tasks.Task(Of List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))))
        Dim resultCollection As New List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object)))

        'Get lists of gpx elements
        Dim listOfTracks = Await GetListOfTracks()
        Dim listOfPoints As IEnumerable(Of GpxPoint) = Await GetListOfWaypoints()

        ' If there are neither tracks nor waypoints, the result is an empty list, and nothing is
        ' written.
        If listOfTracks.Any Then
            'Convert gpx tracks and points to features

            Dim result = Await ImportTracksAsync(listOfTracks)

            For Each keyValuePair In result
                resultCollection.Add(New Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(keyValuePair.Key, keyValuePair.Value))
            Next

        ElseIf listOfPoints.Any Then

            If GeometryType = ArcGIS.Core.Geometry.GeometryType.Point Then
                Dim result = Await GetListOfPointFeaturesFromListOfGpxPointsAsync(listOfPoints)
                For Each keyValuePair In result
                    resultCollection.Add(New Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(keyValuePair.Key, keyValuePair.Value))
                Next

            ElseIf GeometryType = ArcGIS.Core.Geometry.GeometryType.Polyline Then
                Dim result = Await GetPolylineFeatureFromListOfGpxPointsAsync(listOfPoints)
                resultCollection.Add(New Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(result.Key, result.Value))
            Else
                Dim result = Await GetPolygonFeatureFromListOfGpxPointsAsync(listOfPoints)
                resultCollection.Add(New Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(result.Key, result.Value))
            End If

        End If

        Return resultCollection
    End Function

    ''' <summary>
    ''' Converts each track with at least one point into features and takes one progress step per
    ''' track, including empty ones. Ident priority: identOverride, then a non-empty track name,
    ''' then the name of the point or first point.
    ''' </summary>
    Private Async Function ImportTracksAsync(listOfTracks As IEnumerable(Of GpxTrack), Optional identOverride As String = Nothing) As Threading.Tasks.Task(Of Dictionary(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object)))
        Dim resultCollection As New Dictionary(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))

        ' The progress bar restarts for each list of tracks and takes one step per track.
        TaskProgress.ResetStep()
        TaskProgress.MaxNumberOfSteps = listOfTracks.Count

        For Each gpxTrack In listOfTracks
            If Not gpxTrack.GpxPoints.Any Then TaskProgress.PerformStep() : Continue For

            If GeometryType = ArcGIS.Core.Geometry.GeometryType.Point Then
                Dim result = Await GetListOfPointFeaturesFromListOfGpxPointsAsync(gpxTrack.GpxPoints)

                For Each keyValuePair In result
                    ' In Point mode every point of the track gets the same Ident, so the
                    ' individual point names are lost when the track is named.
                    If identOverride IsNot Nothing Then
                        keyValuePair.Value("Ident") = identOverride
                    ElseIf gpxTrack.TrackName <> "" Then
                        keyValuePair.Value("Ident") = gpxTrack.TrackName
                    End If

                    resultCollection.Add(keyValuePair.Key, keyValuePair.Value)
                Next

            ElseIf GeometryType = ArcGIS.Core.Geometry.GeometryType.Polyline Then
                Dim keyValuePair = Await GetPolylineFeatureFromListOfGpxPointsAsync(gpxTrack.GpxPoints)

                If identOverride IsNot Nothing Then
                    keyValuePair.Value("Ident") = identOverride
                ElseIf gpxTrack.TrackName <> "" Then
                    keyValuePair.Value("Ident") = gpxTrack.TrackName
                End If

                resultCollection.Add(keyValuePair.Key, keyValuePair.Value)
            Else
                Dim keyValuePair = Await GetPolygonFeatureFromListOfGpxPointsAsync(gpxTrack.GpxPoints)

                If identOverride IsNot Nothing Then
                    keyValuePair.Value("Ident") = identOverride
                ElseIf gpxTrack.TrackName <> "" Then
                    keyValuePair.Value("Ident") = gpxTrack.TrackName
                End If

                resultCollection.Add(keyValuePair.Key, keyValuePair.Value)
            End If

            TaskProgress.PerformStep()

        Next

        Return resultCollection

    End Function


    ''' <summary>
    ''' Builds one point feature per GPX point, in input order, and checks for cancellation before
    ''' each point.
    ''' </summary>
    Private Async Function GetListOfPointFeaturesFromListOfGpxPointsAsync(ByVal listOfGpxPoints As IEnumerable(Of GpxPoint)) As Threading.Tasks.Task(Of Dictionary(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object)))

        Dim resultCollection As New Dictionary(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))

        For Each gpxPoint In listOfGpxPoints

            'Validate if the task got canceled 
            TaskProgress.CancellationTokenSource.Token.ThrowIfCancellationRequested()

            'Convert to the Wgs84 spatialReference for the gpx data to reproject correctly.
            Dim mapPoint = New MapPointBuilderEx(gpxPoint.Longitude, gpxPoint.Latitude, False, 0.0, False, 0.0, False, 0, SpatialReferences.WGS84).ToGeometry

            ' The layer's spatial reference is read inside QueuedTask.Run, which is the thread
            ' ArcGIS Pro requires for layer access.
            Dim outputSpatialReference = Await QueuedTask.Run(Function() OutputFeatureLayer.GetSpatialReference)

            ' Project works on the geometry alone and does not need the queued task.
            Dim projectedMapPoint = GeometryEngine.Instance.Project(mapPoint, outputSpatialReference)
            Dim featureAttributes As Dictionary(Of String, Object) = GetFeatureAttributesFromGpxPoint(gpxPoint)
            resultCollection.Add(projectedMapPoint, featureAttributes)

        Next

        Return resultCollection
    End Function

    ''' <summary>
    ''' Does the same projection as the point feature builder but returns only the geometries, for
    ''' use as polyline or polygon vertices. The null-conditional access skips the cancellation
    ''' check when no token source exists.
    ''' </summary>
    Private Async Function GetListOfMapPointsFromListOfGpxPointsAsync(ByVal listOfGpxPoints As IEnumerable(Of GpxPoint)) As Threading.Tasks.Task(Of IEnumerable(Of MapPoint))

        Dim resultCollection As New List(Of MapPoint)

        For Each gpxPoint In listOfGpxPoints

            'Validate if the task got canceled 
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()

            'Convert to the Wgs84 spatialReference for the gpx data to reproject correctly.
            Dim mapPoint = New MapPointBuilderEx(gpxPoint.Longitude, gpxPoint.Latitude, False, 0.0, False, 0.0, False, 0, SpatialReferences.WGS84).ToGeometry

            Dim outputSpatialReference = Await QueuedTask.Run(Function() OutputFeatureLayer.GetSpatialReference)

            Dim projectedMapPoint = GeometryEngine.Instance.Project(mapPoint, outputSpatialReference)
            ' The cast works because projecting a MapPoint gives back a MapPoint.
            resultCollection.Add(CType(projectedMapPoint, MapPoint))

        Next

        Return resultCollection.AsEnumerable

    End Function

    ''' <summary>
    ''' One polyline through all the points in input order. Its attributes come from the first
    ''' point, and the list must not be empty because First throws on an empty sequence.
    ''' </summary>
    Private Async Function GetPolylineFeatureFromListOfGpxPointsAsync(ByVal listOfGpxPoints As IEnumerable(Of GpxPoint)) As Threading.Tasks.Task(Of KeyValuePair(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object)))
        Dim featureAttributes As Dictionary(Of String, Object) = GetFeatureAttributesFromGpxPoint(listOfGpxPoints.First)
        Dim listOfMapPoints = Await GetListOfMapPointsFromListOfGpxPointsAsync(listOfGpxPoints)
        Dim resultPolyline = PolylineBuilderEx.CreatePolyline(listOfMapPoints)
        Return New KeyValuePair(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(resultPolyline, featureAttributes)

    End Function

    ''' <summary>
    ''' Same as the polyline builder, but the point order becomes the polygon ring and the builder
    ''' closes it. The list must not be empty.
    ''' </summary>
    Private Async Function GetPolygonFeatureFromListOfGpxPointsAsync(ByVal listOfGpxPoints As IEnumerable(Of GpxPoint)) As Threading.Tasks.Task(Of KeyValuePair(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object)))
        Dim featureAttributes As Dictionary(Of String, Object) = GetFeatureAttributesFromGpxPoint(listOfGpxPoints.First)
        Dim listOfMapPoints = Await GetListOfMapPointsFromListOfGpxPointsAsync(listOfGpxPoints)
        Dim resultPolygon = PolygonBuilderEx.CreatePolygon(listOfMapPoints)
        Return New KeyValuePair(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object))(resultPolygon, featureAttributes)

    End Function

    ''' <summary>
    ''' The order matters: fields must exist before features carrying those attribute keys are
    ''' created. The whole build runs inside a queued task, and the edits are saved to the project
    ''' afterwards.
    ''' </summary>
    Protected Overrides Async Function ExecuteProcessAsync() As Task
        Await QueuedTask.Run(Async Function()
                                 Await AddFieldsAsync()
                                 Dim listOfNewFeatures = Await AddGPXDataToLayerAsync()
                                 Await AddFeaturesToOutputFeatureLayer(listOfNewFeatures)
                             End Function)

        Await Project.Current.SaveEditsAsync()

    End Function

    ''' <summary>
    ''' All the creates are queued on one EditOperation, so they execute together as a single
    ''' operation.
    ''' </summary>
    Private Async Function AddFeaturesToOutputFeatureLayer(listOfNewFeatures As List(Of Tuple(Of ArcGIS.Core.Geometry.Geometry, Dictionary(Of String, Object)))) As Task
        TaskProgress.Status = My.Resources.AjoutDesEntités & _outputName
        TaskProgress.SetIndeterminate()

        ' With nothing to add, the method returns before any edit operation is created, and the
        ' status text is left as already set.
        If listOfNewFeatures.Any = False Then Return

        Dim editOper As ArcGIS.Desktop.Editing.EditOperation = New EditOperation()
        ' The built-in failure dialog is turned off, so a failure is reported only through the
        ' exception below, which carries the operation's error message.
        editOper.ShowModalMessageAfterFailure = False

        For Each nextNewFeature In listOfNewFeatures
            editOper.Create(OutputFeatureLayer, nextNewFeature.Item1, nextNewFeature.Item2)
        Next

        Dim editResult As Boolean = Await editOper.ExecuteAsync

        If editResult = False Then
            Throw New System.ApplicationException(My.Resources.LAjoutDesEntitésNAPasFonctionné & vbNewLine & vbNewLine & editOper.ErrorMessage)
        End If
    End Function

    ''' <summary>
    ''' The GPX field list is first checked against the layer by ValidateOutputFieldNames, and only
    ''' the pairings it returns are added to the feature class.
    ''' </summary>
    Private Async Function AddFieldsAsync() As Task
        TaskProgress.Status = My.Resources.AjoutDesChamps
        Dim outputFieldNames As List(Of FeatureClassFieldPairing) = FeatureClassHelper.FeatureClassHelper.ValidateOutputFieldNames(GpxFields, OutputFeatureLayer)

        Await FeatureClassHelper.FeatureClassHelper.AddFieldsToFeatureClass(outputFieldNames, OutputFeatureLayer)
    End Function

    ''' <summary>
    ''' File is the combined track-then-waypoint mode. The other values each select one element
    ''' kind.
    ''' </summary>
    Public Enum GpxImportType As Integer
        File = 0
        ActiveTrack = 1
        Track = 2
        Waypoint = 3
    End Enum
End Class

End Namespace
