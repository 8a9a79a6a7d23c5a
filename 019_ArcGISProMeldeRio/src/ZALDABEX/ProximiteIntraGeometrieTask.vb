' Finds the places where a feature's own geometry comes within a set distance of itself and
' reports them as error points. ExecuteProcessAsync first counts features on the QueuedTask and
' captures the layer's spatial reference. It then calls GetProximIntraErrors, which walks every
' feature, skips shapes below the size threshold, converts the rest to the ZALDABEX model and
' gathers the points returned by ProximiteIntraGeometrie.GetErrorPoints. The points are
' deduplicated, turned back into map points in the captured spatial reference, optionally drawn as
' graphics, and exposed through TotalErrorPoints and a summary in Messages.
Imports System.Collections.Concurrent
Imports System.Threading
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Layouts
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Helpers
Imports ArcGISPro_MeldeRio.My.Resources
Imports ArcGISPro_MeldeRio.Processing
Namespace ZALDABEX
Public Class ProximiteIntraGeometrieTask
    Inherits ProcessingTask
    Implements IRATFTask

    Private ReadOnly _featureLayer As FeatureLayer
    Private ReadOnly _distance As Double
    ''' <summary>
    ''' One number serves two units: polygons compare it against area in hectares, polylines against
    ''' length in meters.
    ''' </summary>
    Private ReadOnly _smallGeometryThreshold As Double
    Private ReadOnly _showErrorsAsGraphics As Boolean

    ''' <summary>
    ''' Used only when errors are shown as graphics, to create a new graphics layer at the top of
    ''' the active map.
    ''' </summary>
    Private _graphicLayerParam As GraphicsLayerCreationParams = New GraphicsLayerCreationParams With {.Name = ErreurProximitéIntragéométrie, .MapMemberPosition = MapMemberPosition.AddToTop}
    Private _graphicsOverlay As ArcGIS.Desktop.Mapping.GraphicsLayer
    ''' <summary>
    ''' Point and circle graphics are gathered here so they can be added to the overlay in one call
    ''' at the end.
    ''' </summary>
    Private _listOfGraphics As List(Of CIMGraphic) = New List(Of CIMGraphic)
    Public Property TotalErrorPoints As List(Of ErrorPoint) = New List(Of ErrorPoint) Implements IRATFTask.TotalErrorPoints
    ''' <summary>
    ''' Tag stored on every ErrorPoint this task produces.
    ''' </summary>
    Public Shared ERROR_TYPE As String = IntraGéométrie

    Public Property Messages As String Implements IRATFTask.Messages

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return GéométriesZALDABEX
        End Get
    End Property

    Public Sub New(ByVal featureLayerReference As FeatureLayer, ByVal distance As Double, ByVal smallGeometryThreshold As Double, ByVal showErrorsAsGraphics As Boolean, ByVal callerWindow As Windows.Window)
        MyBase.New(callerWindow)

        _featureLayer = featureLayerReference
        _distance = distance
        _smallGeometryThreshold = smallGeometryThreshold
        _showErrorsAsGraphics = showErrorsAsGraphics
    End Sub

    Protected Overrides Sub Validate()
        If _featureLayer Is Nothing Then
            Throw New ArgumentNullException("featureLayerReference")
        End If
    End Sub

    ''' <summary>
    ''' Area is divided by 10000, which gives hectares when the area is in square meters. For
    ''' example, 25,000 m² becomes 2.5 ha, so a threshold of 3 rejects the shape.
    ''' </summary>
    Private Function IsPolygonValid(ByVal shape As ArcGIS.Core.Geometry.Geometry) As Boolean
        Dim areaInHectares = GeometryEngine.Instance.Area(shape) / 10000
        Return areaInHectares >= _smallGeometryThreshold
    End Function

    Private Function IsPolylineValid(ByVal shape As ArcGIS.Core.Geometry.Geometry) As Boolean
        Dim lengthInMeters = GeometryEngine.Instance.Length(shape)
        Return lengthInMeters >= _smallGeometryThreshold
    End Function

    ''' <summary>
    ''' Polygons and polylines go to their own size test; any other multipart shape raises
    ''' NotSupportedException.
    ''' </summary>
    Private Function IsGeometryValid(ByVal geometryToCheck As Multipart) As Boolean
        If TypeOf geometryToCheck Is Polygon Then
            Return IsPolygonValid(geometryToCheck)
        ElseIf TypeOf geometryToCheck Is Polyline Then
            Return IsPolylineValid(geometryToCheck)
        Else
            Throw New NotSupportedException
        End If
    End Function

    ''' <summary>
    ''' Each branch returns inside the loop, so only the first part decides the result. A geometry
    ''' with no parts falls off the end and returns the default False, so it is skipped.
    ''' </summary>
    Private Function IsMultipartGeometryValid(ByVal multipartGeometry As Multipart) As Boolean
        For Each part As ReadOnlySegmentCollection In multipartGeometry.Parts
            If TypeOf multipartGeometry Is Polygon Then
                ' Builds the part as a standalone polygon so its area is measured alone rather
                ' than with the rest of the feature.
                Dim subPolygon = PolygonBuilderEx.CreatePolygon(part)
                Return IsPolygonValid(subPolygon)
            ElseIf TypeOf multipartGeometry Is Polyline Then
                Dim subPolyline = PolylineBuilderEx.CreatePolyline(part)
                Return IsPolylineValid(subPolyline)
            Else
                Throw New NotSupportedException
            End If
        Next
    End Function

    Protected Overrides Sub CleanUpAfterException()
    End Sub

    Protected Overrides Async Function ExecuteProcessAsync() As Task
        Dim currentSpatRef As SpatialReference = Nothing
        ' Layer and feature class access runs on the QueuedTask. The spatial reference captured
        ' here is used later to turn ZALDABEX points back into map points.
        Dim featureCount As Integer = Await QueuedTask.Run(Function()
                                                               currentSpatRef = _featureLayer.GetSpatialReference()
                                                               Using featureClass = _featureLayer.GetFeatureClass
                                                                   Return CInt(featureClass.GetCount())
                                                               End Using
                                                           End Function)
        ' Progress is first sized by feature count and later reset to the number of distinct error
        ' points.
        TaskProgress.MaxNumberOfSteps = featureCount

        TaskProgress.Status = ProximitéDesSegmentsIntraGéométrie2 & _featureLayer.Name
        Dim concurrentBag As ConcurrentQueue(Of ErrorPoint) = New ConcurrentQueue(Of ErrorPoint)
        If _showErrorsAsGraphics Then
            _graphicsOverlay = LayerFactory.Instance.CreateLayer(Of ArcGIS.Desktop.Mapping.GraphicsLayer)(_graphicLayerParam, MapView.Active.Map)
        End If
        ' The configured distance is filled into the message that every error point carries.
        Dim messageError As String = String.Format(ErreurSegmentÀMoinsDe0Mètres, _distance)
        ' When there is no cancellation source, the default token is passed, and it can never be
        ' cancelled.
        Dim points As List(Of GeometriesZALDABEX.Geometry.Point) = Await GetProximIntraErrors(_featureLayer, _distance, If(TaskProgress.CancellationTokenSource IsNot Nothing, TaskProgress.CancellationTokenSource.Token, Nothing))
        ' Anonymous type fields marked Key compare by value, so points with identical X and Y
        ' collapse to the first one. For example, (10,5),(10,5),(12,5) becomes (10,5),(12,5).
        points = points.GroupBy(Function(x) New With {Key x.X, Key x.Y}).Select(Function(x) x.First).ToList
        TaskProgress.MaxNumberOfSteps = points.Count
        For Each location As MapPoint In points.Select(Function(p) p.ToMapPoint(currentSpatRef))
            If _showErrorsAsGraphics Then
                Dim pointGraphic = New CIMPointGraphic With {.Symbol = ZALDABEXManager.GetPointSymbol.MakeSymbolReference, .Location = location}
                _listOfGraphics.Add(pointGraphic)

                ' The circle is a buffer of radius _distance, in spatial reference units, around
                ' the error point, showing the search zone.
                Dim circleGraphic = New CIMPolygonGraphic With {.Symbol = ZALDABEXManager.GetCircleSymbol.MakeSymbolReference, .Polygon = GeometryEngine.Instance.Buffer(location, _distance)}
                _listOfGraphics.Add(circleGraphic)
            End If
            concurrentBag.Enqueue(New ErrorPoint(location, ERROR_TYPE, messageError))
            TaskProgress.PerformStep()
        Next
        If _showErrorsAsGraphics Then
            ' All graphics are added in one call on the QueuedTask once the loop has finished.
            Await QueuedTask.Run(Sub() _graphicsOverlay.AddElementsWithLimitCheck(_listOfGraphics))
        End If
        TotalErrorPoints = concurrentBag.ToList
        ' A count of 0 or 1 uses the singular message; only more than one uses the plural.
        If concurrentBag.Count > 1 Then
            Messages = String.Format(_0ErreursDeProximitéDesSegmentsIntraGéométrieDétectéesSurLaCouche1, concurrentBag.Count, _featureLayer.Name)
        Else
            Messages = String.Format(_0ErreurDeProximitéDesSegmentsIntraGéométrieDétectéeSurLaCouche1, concurrentBag.Count, _featureLayer.Name)
        End If
    End Function

    ''' <summary>
    ''' Scans every feature with a cursor. Each shape that passes the size checks is converted and
    ''' handed to the ZALDABEX routine, and the results from all features are concatenated.
    ''' </summary>
    Private Async Function GetProximIntraErrors(ByVal featureLayer As FeatureLayer, ByVal distance As Double, ByVal cancelToken As CancellationToken) As Task(Of List(Of GeometriesZALDABEX.Geometry.Point))
        Dim errors As List(Of GeometriesZALDABEX.Geometry.Point) = New List(Of GeometriesZALDABEX.Geometry.Point)
        Using currentClass As FeatureClass = featureLayer.GetFeatureClass
            Dim currentFilter As New QueryFilter
            Dim areasInHectares As List(Of Double) = New List(Of Double)
            ' Non-recycling cursor, so each Feature is its own object and the Using block disposes
            ' it.
            Using cursor = currentClass.Search(currentFilter, False)
                While cursor.MoveNext
                    Using currentFeature As Feature = cursor.Current
                        ' Cancellation is checked once per feature and surfaces as
                        ' OperationCanceledException.
                        cancelToken.ThrowIfCancellationRequested()

                        Dim currentGeometry As ArcGIS.Core.Geometry.Geometry = currentFeature.GetShape
                        areasInHectares.Add(GeometryEngine.Instance.Area(currentGeometry) / 10000)

                        ' First filter compares the whole geometry's size with the threshold.
                        If Not IsGeometryValid(currentGeometry) Then
                            Continue While
                        End If

                        ' A second filter applies the same threshold to the first part on its own;
                        ' shapes that are not multipart end in ApplicationException.
                        If TypeOf currentGeometry Is Multipart OrElse TypeOf currentGeometry Is Polygon OrElse TypeOf currentGeometry Is Polyline Then
                            If Not IsMultipartGeometryValid(currentGeometry) Then
                                Continue While
                            End If

                            Dim geometriesZALDABEXPolygon As GeometriesZALDABEX.Geometry.Multipart = CType(currentGeometry, Multipart).ToZALDABEXGeometry
                            ' The ZALDABEX routine measures areas through this callback. It rebuilds
                            ' each ZALDABEX polygon in the feature's spatial reference, so sizes match
                            ' the units used by the validity checks.
                            Dim geometriesZALDABEXPoints As List(Of GeometriesZALDABEX.Geometry.Point) = GeometriesZALDABEX.ProximiteIntraGeometrie.GetErrorPoints(geometriesZALDABEXPolygon, _distance, Function(zaldabexPolygon) GeometryEngine.Instance.Area(zaldabexPolygon.ToAGProGeometry(currentGeometry.SpatialReference)), If(TaskProgress.CancellationTokenSource IsNot Nothing, TaskProgress.CancellationTokenSource.Token, Nothing))
                            ' Points from different features are appended without checks;
                            ' duplicates are removed by the caller.
                            errors.AddRange(geometriesZALDABEXPoints)
                        Else
                            Throw New ApplicationException(GéométrieInvalide)
                        End If
                    End Using
                End While
            End Using
        End Using

        Return errors
    End Function

End Class
End Namespace
