' Loads the features of one layer and turns the locations returned by
' GeometriesZALDABEX.ProximiteInterGeometrie.GetErrorPoints into error points. ExecuteProcessAsync
' drives the run. It reads the layer's spatial reference and row count on the MCT. It then calls
' GetProximInterGeometriesErrorPoints, which drops features below the size threshold and converts
' the rest. The returned points are deduplicated, wrapped as ErrorPoint entries and, when
' requested, drawn as a point plus a circle on a new graphics layer. Results are exposed through
' TotalErrorPoints and Messages.
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Core.Data
Imports ArcGISPro_MeldeRio.Helpers
Imports System.Collections.Concurrent
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Catalog
Imports System.Threading

Namespace ZALDABEX
Public Class ProximiteInterGeometrieTask
    Inherits Processing.ProcessingTask
    Implements IRATFTask
    Private ReadOnly _featureLayer As FeatureLayer
    Private ReadOnly _distance As Double
    ''' <summary>
    ''' One threshold serves both shape types: polygon area is divided by 10000 before the
    ''' comparison, while polyline length is compared unscaled.
    ''' </summary>
    Private ReadOnly _smallGeometryThreshold As Double
    Private ReadOnly _showErrorsAsGraphics As Boolean
    Public Shared ERROR_TYPE As String = My.Resources.InterGéométrie
    ''' <summary>
    ''' Settings used only when errors are shown as graphics; the new layer is placed above the
    ''' active map's other layers.
    ''' </summary>
    Private _graphicLayerParam As GraphicsLayerCreationParams = New GraphicsLayerCreationParams() With {
        .Name = My.Resources.ErreurProximitéIntergéométrie,
        .MapMemberPosition = MapMemberPosition.AddToTop
    }

    Private _graphicsOverlay As GraphicsLayer
    ''' <summary>
    ''' Collects every error graphic so they can all be added to the overlay in one call at the end
    ''' of ExecuteProcessAsync.
    ''' </summary>
    Private _listOfGraphics As List(Of CIMGraphic) = New List(Of CIMGraphic)

    Public Property TotalErrorPoints As List(Of ErrorPoint) = New List(Of ErrorPoint) Implements IRATFTask.TotalErrorPoints

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.GéométriesZALDABEX
        End Get
    End Property

    Public Property Messages As String Implements IRATFTask.Messages

    Public Sub New(featureLayer As FeatureLayer, distance As Double, smallGeometryThreshold As Double,
                   showErrorsAsGraphics As Boolean, callerWindow As System.Windows.Window)
        MyBase.New(callerWindow, False)
        Me._featureLayer = featureLayer
        Me._distance = distance
        Me._smallGeometryThreshold = smallGeometryThreshold
        Me._showErrorsAsGraphics = showErrorsAsGraphics
    End Sub

    Protected Overrides Sub Validate()
        ' Rejects a missing layer, since every later step reads it.
        If _featureLayer Is Nothing Then Throw New ArgumentNullException("featureLayer")
    End Sub

    Private Function IsPolygonValid(geometry As ArcGIS.Core.Geometry.Geometry) As Boolean
        ' Worked example: an area of 25000 gives 2.5, so with a threshold of 2 the polygon is
        ' kept. An area of 15000 gives 1.5, so it is skipped.
        Dim areaGeometry As Double = GeometryEngine.Instance.Area(geometry) / 10000
        Return areaGeometry >= Me._smallGeometryThreshold
    End Function

    Private Function IsPolylineValid(geometry As ArcGIS.Core.Geometry.Geometry) As Boolean
        ' Length is not rescaled, so a line of length 1.5 fails a threshold of 2.
        Dim lengthGeometry As Double = GeometryEngine.Instance.Length(geometry)
        Return lengthGeometry >= Me._smallGeometryThreshold
    End Function

    ''' <summary>
    ''' Dispatches on shape type. Any other Multipart throws, which ends the whole scan.
    ''' </summary>
    Private Function IsGeometryValid(multiPart As Multipart) As Boolean
        If TypeOf multiPart Is Polygon Then
            Return IsPolygonValid(multiPart)
        ElseIf TypeOf multiPart Is Polyline Then
            Return IsPolylineValid(multiPart)
        Else
            Throw New NotSupportedException()
        End If
    End Function

    Protected Overrides Sub CleanUpAfterException()

    End Sub

    Protected Overrides Async Function ExecuteProcessAsync() As Task
        Dim spatialRef As SpatialReference = Nothing

        ' The spatial reference is captured inside the MCT together with the count; it is needed
        ' later to place every returned point.
        Dim count As Integer = Await QueuedTask.Run(Function()
                                                        spatialRef = _featureLayer.GetSpatialReference()

                                                        Using featureClass As FeatureClass = _featureLayer.GetFeatureClass()
                                                            Return CInt(featureClass.GetCount())
                                                        End Using
                                                    End Function)

        ' Provisional step count equal to the feature count; it is replaced once the deduplicated
        ' error points are known.
        Me.TaskProgress.MaxNumberOfSteps = count
        Me.TaskProgress.Status = My.Resources.ProximitéDesSegmentsInterGéométrie2 & Me._featureLayer.Name

        If _showErrorsAsGraphics Then

            ' Needs an active map view; the collected graphics are added to this layer after the
            ' loop.
            Me._graphicsOverlay = LayerFactory.Instance.CreateLayer(Of GraphicsLayer)(_graphicLayerParam, MapView.Active.Map)

        End If

        Dim errorDescription As String = String.Format(My.Resources.ErreurSegmentÀMoinsDe0Mètres, _distance)

        Dim errorPoints As ConcurrentQueue(Of ErrorPoint) = New ConcurrentQueue(Of ErrorPoint)

        ' When there is no cancellation source, CancellationToken.None is passed, so the feature
        ' read and the proximity search cannot be stopped.
        Dim listOfGeometriesZALDABEX = Await GetProximInterGeometriesErrorPoints(Me._featureLayer, Me._distance, If(Me.TaskProgress.CancellationTokenSource?.Token, System.Threading.CancellationToken.None))

        ' Keeps only the first point for each exact X,Y pair, so a point at (5,7) returned twice
        ' counts as one error.
        listOfGeometriesZALDABEX = listOfGeometriesZALDABEX.GroupBy(Function(x) New With {Key x.X, Key x.Y}).Select(Function(x) x.First()).ToList()
        Me.TaskProgress.MaxNumberOfSteps = listOfGeometriesZALDABEX.Count

        For Each geomZALDABEX In listOfGeometriesZALDABEX
            Me.TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()

            ' The returned coordinates carry no spatial reference, so the layer's reference read
            ' earlier is attached here.
            Dim geom = geomZALDABEX.ToMapPoint(spatialRef)

            If (_showErrorsAsGraphics) Then
                Dim pointGraphic = New CIMPointGraphic() With {
                    .Symbol = ZALDABEXManager.GetPointSymbol().MakeSymbolReference(),
                    .Location = geom
                }

                _listOfGraphics.Add(pointGraphic)

                Dim circleGraphic = New CIMPolygonGraphic() With {
                         .Symbol = ZALDABEXManager.GetCircleSymbol().MakeSymbolReference(),
                         .Polygon = GeometryEngine.Instance.Buffer(geom, _distance)
                 }

                _listOfGraphics.Add(circleGraphic)
            End If

            errorPoints.Enqueue(New ErrorPoint(geom, ERROR_TYPE, errorDescription))

            Me.TaskProgress.PerformStep()
        Next

        If _showErrorsAsGraphics Then
            ' Elements are added on the MCT in one batch, after all graphics have been built.
            Await QueuedTask.Run(Sub()
                                     _graphicsOverlay.AddElementsWithLimitCheck(_listOfGraphics)
                                 End Sub)
        End If

        TotalErrorPoints = errorPoints.ToList()

        ' Zero and one both use the singular message; two or more use the plural one.
        If errorPoints.Count <= 1 Then
            Messages = String.Format(My.Resources._0ErreurDeProximitéDesSegmentsInterGéométrieDétectéeSurLaCouche1, errorPoints.Count, Me._featureLayer.Name)
        Else
            Messages = String.Format(My.Resources._0ErreursDeProximitéDesSegmentsInterGéométrieDétectéesSurLaCouche1, errorPoints.Count, Me._featureLayer.Name)
        End If

    End Function


    Private Async Function GetProximInterGeometriesErrorPoints(featureLayer As FeatureLayer, distance As Double,
                                                         cancelToken As CancellationToken) As Task(Of List(Of GeometriesZALDABEX.Geometry.Point))
        Dim multiparts As List(Of GeometriesZALDABEX.Geometry.Multipart) = New List(Of GeometriesZALDABEX.Geometry.Multipart)
        Await QueuedTask.Run(Sub()
                                 Using featureClass As FeatureClass = featureLayer.GetFeatureClass()
                                     ' An empty filter means every feature of the class is read.
                                     Dim [query] = New QueryFilter()

                                     ' Passing False turns off row recycling, so each MoveNext
                                     ' yields a new Feature object.
                                     Using rowCursor As RowCursor = featureClass.Search([query], False)
                                         While rowCursor.MoveNext()

                                             Using Row = CType(rowCursor.Current, Feature)
                                                 ' Checked once per row, so a cancel stops the read
                                                 ' between features.
                                                 cancelToken.ThrowIfCancellationRequested()
                                                 Dim geom As ArcGIS.Core.Geometry.Geometry = Row.GetShape()

                                                 ' Features below the size threshold are dropped here
                                                 ' and never take part in the proximity search.
                                                 If Not IsGeometryValid(geom) Then Continue While

                                                 If TypeOf geom Is Multipart OrElse TypeOf geom Is Polygon OrElse TypeOf geom Is Polyline Then
                                                     multiparts.Add(CType(geom, Multipart).ToZALDABEXGeometry())
                                                 Else
                                                     Throw New ApplicationException(My.Resources.GéométrieInvalide)
                                                 End If
                                             End Using

                                         End While
                                     End Using
                                 End Using
                             End Sub)
        ' Runs after QueuedTask.Run has finished, on the converted geometries only; the last
        ' argument is passed as Nothing.
        Return GeometriesZALDABEX.ProximiteInterGeometrie.GetErrorPoints(multiparts, distance, cancelToken, Nothing)
    End Function
End Class
End Namespace
