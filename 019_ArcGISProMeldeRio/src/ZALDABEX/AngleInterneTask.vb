' Finds vertex angles below a minimum in the polygon or polyline features of one layer and turns
' each into an error point, optionally also drawing it as a line graphic. ExecuteProcessAsync
' drives the run. It first reads the layer's spatial reference and feature count on the
' QueuedTask. GetFeatureAngleErrors then scans every feature, skips those below the size
' threshold, and collects the angle errors reported by AngleInterne.GetErrors. Each error is then
' converted to an ErrorPoint, and to a three-point graphic if requested. Graphics are added in a
' single batch, and TotalErrorPoints and Messages are filled last.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGISPro_MeldeRio.Helpers
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports GeometriesZALDABEX

Namespace ZALDABEX
    Public Class AngleInterneTask
        Inherits ProcessingTask
        Implements IRATFTask

        ''' <summary>
        ''' Shared error type label attached to every ErrorPoint this task produces.
        ''' </summary>
        Public Shared ERROR_TYPE As String = My.Resources.AngleInterneDeBordure
        Private ReadOnly _featureLayer As FeatureLayer
        Private ReadOnly _angleMin As Double
        Private ReadOnly _smallGeometryThreshold As Double
        Private ReadOnly _showErrorsAsGraphics As Boolean
        ''' <summary>
        ''' The graphics layer is named from resources and placed at the top of the map's layer list
        ''' when it is created.
        ''' </summary>
        Private _graphicLayerParam As New GraphicsLayerCreationParams() With {.Name = My.Resources.ErreurAngleInterne, .MapMemberPosition = MapMemberPosition.AddToTop}
        Private _graphicsOverlay As GraphicsLayer
        ''' <summary>
        ''' Graphics accumulate here during the loop and are pushed to the layer in one call at the
        ''' end, rather than one by one.
        ''' </summary>
        Private _listOfGraphics As New List(Of CIMLineGraphic)
        ''' <summary>
        ''' Replaced as a whole at the end of ExecuteProcessAsync, so it holds only the errors from
        ''' the latest run.
        ''' </summary>
        Public Property TotalErrorPoints As New List(Of ErrorPoint) Implements IRATFTask.TotalErrorPoints
        Public Property Messages As String Implements IRATFTask.Messages

        Public Sub New(featureLayer As FeatureLayer, angleMin As Double, smallGeometryThreshold As Double, showErrorsAsGraphics As Boolean, callerWindow As Window)
            MyBase.New(callerWindow, False)
            _featureLayer = featureLayer
            _angleMin = angleMin
            _smallGeometryThreshold = smallGeometryThreshold
            _showErrorsAsGraphics = showErrorsAsGraphics
        End Sub

        Protected Overrides ReadOnly Property TaskDisplayName As String
            Get
                Return My.Resources.GéométriesZALDABEX
            End Get
        End Property

        Protected Overrides Sub Validate()
            If _featureLayer Is Nothing OrElse _featureLayer Is Nothing Then Throw New ArgumentNullException("featureLayer")
        End Sub

        Private Function IsPolygonValid(geometry As ArcGIS.Core.Geometry.Geometry) As Boolean
            Dim area = GeometryEngine.Instance.Area(geometry)
            ' Divides by 10,000 to convert square units to hectares, assuming the layer uses
            ' metres. For example, 25,000 m² gives 2.5 ha, which passes a threshold of 1.
            Dim areaInHectare = area / 10000
            Return areaInHectare >= _smallGeometryThreshold
        End Function

        Private Function IsPolylineValid(geometry As ArcGIS.Core.Geometry.Geometry) As Boolean
            Dim length = GeometryEngine.Instance.Length(geometry)
            ' Length is compared to the same threshold directly in layer units, with no hectare
            ' conversion.
            Return length >= _smallGeometryThreshold
        End Function

        ''' <summary>
        ''' Dispatches on concrete type. Any Multipart other than Polygon or Polyline raises
        ''' NotSupportedException.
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
            'Get pourcentage for progress bar
            Dim spatialReference As SpatialReference
            ' Layer and feature class access must run on the QueuedTask. The spatial reference
            ' captured here is used later to convert every error point.
            Dim totalCount = Await QueuedTask.Run(Function()
                                                      spatialReference = _featureLayer.GetSpatialReference()
                                                      Using fc As FeatureClass = _featureLayer.GetFeatureClass()
                                                          Return CInt(fc.GetCount())
                                                      End Using
                                                  End Function)
            ' Uses the feature count as the initial progress range.
            TaskProgress.MaxNumberOfSteps = totalCount
            TaskProgress.Status = My.Resources.AnglesInternesDeBordures & _featureLayer.Name

            Dim errorDetectedQueue As New ConcurrentQueue(Of ErrorPoint)
            ' With no cancellation source, CancellationToken.None is passed and the scan cannot be
            ' cancelled.
            Dim angleErrors As List(Of AngleInterne.AngleError) = Await GetFeatureAngleErrors(_featureLayer, _angleMin, If(TaskProgress.CancellationTokenSource?.Token, System.Threading.CancellationToken.None))
            ' Rescales progress so that each PerformStep in the loop below advances by one
            ' detected error.
            TaskProgress.MaxNumberOfSteps = angleErrors.Count
            If _showErrorsAsGraphics Then
                ' Creates the layer in the active map only when graphics are requested; otherwise
                ' _graphicsOverlay stays Nothing.
                _graphicsOverlay = LayerFactory.Instance.CreateLayer(Of GraphicsLayer)(_graphicLayerParam, MapView.Active.Map)
            End If

            ' Display informations for each Angle
            Dim message = String.Format(My.Resources.ErreurAngleInterneDeBordureInférieurÀ0, _angleMin)
            For Each angleError In angleErrors
                ' Checks cancellation once per error, so a cancelled run stops before
                ' TotalErrorPoints and Messages are set.
                TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
                If _showErrorsAsGraphics Then
                    Dim arrow As New List(Of MapPoint)
                    ' Start, middle and end points form a two-segment polyline, so the drawn line
                    ' shows both edges of the flagged angle.
                    arrow.Add(angleError.StartPoint.ToMapPoint(spatialReference))
                    arrow.Add(angleError.MiddlePoint.ToMapPoint(spatialReference))
                    arrow.Add(angleError.EndPoint.ToMapPoint(spatialReference))
                    Dim arrowLine As Polyline = PolylineBuilderEx.CreatePolyline(arrow)
                    Dim errorGraphic As New CIMLineGraphic With {
                        .Symbol = ZALDABEXManager.GetLineSymbol.MakeSymbolReference,
                        .Line = arrowLine
                    }
                    _listOfGraphics.Add(errorGraphic)
                End If

                ' The error point sits at the middle point of the three, which is where the two
                ' drawn segments meet.
                errorDetectedQueue.Enqueue(New ErrorPoint(angleError.MiddlePoint.ToMapPoint(spatialReference), ERROR_TYPE, message))
                TaskProgress.PerformStep()
            Next

            If _showErrorsAsGraphics Then
                ' All collected graphics are added in one call on the QueuedTask.
                Await QueuedTask.Run(Sub()
                                         _graphicsOverlay.AddElementsWithLimitCheck(_listOfGraphics)
                                     End Sub)
            End If
            TotalErrorPoints = errorDetectedQueue.ToList()
            ' A count of 0 or 1 uses the singular message resource; larger counts use the plural
            ' one.
            If errorDetectedQueue.Count() <= 1 Then
                Messages = String.Format(My.Resources._0ErreurDAngleInterneDeBordureDétectéeSurLaCouche1, errorDetectedQueue.Count(), _featureLayer.Name)
            Else
                Messages = String.Format(My.Resources._0ErreursDAngleInterneDeBordureDétectéesSurLaCouche1, errorDetectedQueue.Count(), _featureLayer.Name)
            End If
        End Function

        Private Async Function GetFeatureAngleErrors(featureLayer As FeatureLayer, minAngle As Double, cancelToken As CancellationToken) As Task(Of List(Of AngleInterne.AngleError))
            Dim errorList As New List(Of AngleInterne.AngleError)
            ' Errors are gathered into a plain list inside one QueuedTask, so only that one thread
            ' fills it.
            Await QueuedTask.Run(Sub()
                                     Using fc As FeatureClass = featureLayer.GetFeatureClass()
                                         Dim queryFilter As New QueryFilter()
                                         ' An empty QueryFilter returns every row. Passing False
                                         ' requests a non-recycling cursor, so each Current is its
                                         ' own row object, disposed by the Using block.
                                         Using rowCursor As RowCursor = fc.Search(queryFilter, False)
                                             While rowCursor.MoveNext()
                                                 Using feature As Feature = rowCursor.Current
                                                     ' Cancellation is checked per feature here and is
                                                     ' also passed down into AngleInterne.GetErrors.
                                                     cancelToken.ThrowIfCancellationRequested()
                                                     Dim geometry = feature.GetShape()
                                                     ' Features below the size threshold are skipped
                                                     ' entirely and contribute no errors.
                                                     If Not IsGeometryValid(geometry) Then Continue While

                                                     ' The condition is true for any Multipart geometry,
                                                     ' which includes both polygons and polylines. Any
                                                     ' other shape raises ApplicationException and aborts
                                                     ' the scan.
                                                     If Not (TypeOf geometry IsNot Multipart AndAlso TypeOf geometry IsNot Polygon) OrElse TypeOf geometry Is Polyline Then
                                                         ' Converts to the GeometriesZALDABEX representation
                                                         ' that AngleInterne.GetErrors expects.
                                                         Dim multiPart As GeometriesZALDABEX.Geometry.Multipart = CType(geometry, Multipart).ToZALDABEXGeometry
                                                         Dim tempList As List(Of AngleInterne.AngleError) = AngleInterne.GetErrors(multiPart, minAngle, cancelToken)
                                                         errorList.AddRange(tempList)
                                                     Else
                                                         Throw New ApplicationException(My.Resources.GéométrieInvalide)
                                                     End If
                                                 End Using
                                             End While
                                         End Using
                                     End Using
                                 End Sub)
            Return errorList
        End Function
    End Class
End Namespace
