' Converts the features of an input layer to another geometry type and returns a queue with one
' attribute dictionary per output feature. The base GeoprocessingTask receives the input and
' output layers through the constructor, and this class supplies the target geometry, the
' validation and the conversion routine. Point input is grouped by an optional field and cut into
' runs by a maximum gap; AddFeatureFromPoints then turns each run into a line or polygon. Polyline
' input with a group field is merged into one polygon per group. All other inputs are converted
' one feature at a time, either to their vertices or to the other shape type.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Core.Internal.CIM
Imports ArcGIS.Core.Internal.Geometry
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGIS.Core
Imports ArcGISPro_MeldeRio.Ui
Imports System.Windows

Namespace Geoprocess
Public Class ChangeGeometryType

    Inherits GeoprocessingTask

    Public Const NAME As String = "Conversion"

    ''' <summary>
    ''' The target type is read from this geometry's CIMGeometry value and compared with
    ''' esriGeometryType values throughout the class.
    ''' </summary>
    Private ReadOnly _outputGeometryType As Geometry.Geometry
    ''' <summary>
    ''' When Nothing, point input forms a single group, and the polyline-merge branch is never
    ''' taken.
    ''' </summary>
    Private ReadOnly _groupByField As String
    ''' <summary>
    ''' Zero turns off run splitting; any positive value starts a new run whenever the gap to the
    ''' previous point is this distance or more.
    ''' </summary>
    Private ReadOnly _maxDistance As Double

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.ConvertirDesGéométries
        End Get
    End Property

    Protected Overrides ReadOnly Property AdditionalFieldsToTransfer As List(Of FeatureClassHelper.FeatureClassFieldPairing)
        Get
            Return Nothing
        End Get
    End Property

    Protected Overrides ReadOnly Property OutputGeometry As Geometry.Geometry
        Get
            Return _outputGeometryType
        End Get

    End Property


    ''' <summary>
    ''' Read from the map of the active view each time the property is evaluated, not from the input
    ''' layer.
    ''' </summary>
    Protected Overrides ReadOnly Property SpatialReference As ArcGIS.Core.Geometry.SpatialReference
        Get
            Return MapView.Active.Map.SpatialReference
        End Get
    End Property

    Public Sub New(featureLayerReference As FeatureLayer, outputGeometryType As Geometry.Geometry, outputFeatureLayerReference As FeatureLayer, useSelection As Boolean, callerWindow As Window, Optional groupByField As String = Nothing, Optional maxDistance As Double = 0)
        MyBase.New(featureLayerReference, outputFeatureLayerReference, useSelection, callerWindow)
        _outputGeometryType = outputGeometryType
        _groupByField = groupByField
        _maxDistance = maxDistance
    End Sub

    Protected Overrides Sub Validate()
        MyBase.Validate()
        ' Stops a same-type conversion, such as polyline to polyline, before any features are
        ' read.
        If CType(InputFeatureLayer, BasicFeatureLayer).ShapeType = OutputGeometry.CIMGeometry Then
            Throw New ApplicationException(My.Resources.LeTypeDeGéométrieEnSortieNePeutPasÊtreLeMêmeQueCeluiEnEntrée)
        End If
    End Sub

    ''' <summary>
    ''' Builds one line or polygon from an ordered run of points and enqueues it with attribute
    ''' values from the group's first feature. A run that is too short is dropped without notice.
    ''' </summary>
    Private Sub AddFeatureFromPoints(group As IGrouping(Of Object, Feature), points As IEnumerable(Of MapPoint), queue As ConcurrentQueue(Of Dictionary(Of String, Object)))
        Dim minNPoints As Integer

        ' A polyline needs 2 points and a polygon needs 3, so a 2-point run aimed at polygon
        ' output produces nothing. Point output is not supported here and throws.
        If OutputGeometry.CIMGeometry = esriGeometryType.esriGeometryPolyline Then
            minNPoints = 2
        ElseIf OutputGeometry.CIMGeometry = esriGeometryType.esriGeometryPolygon Then
            minNPoints = 3
        Else
            Throw New NotSupportedException()
        End If

        If Not points.Count >= minNPoints Then
            Return
        End If

        ' The input field list is used only to skip pairings whose input field does not exist in
        ' the input table.
        Dim inputFields As IReadOnlyList(Of Field) = CType(InputFeatureLayer, BasicFeatureLayer).GetTable().GetDefinition.GetFields()

        Dim shapeFieldName As String
        ' The definition is disposed right after the shape field name has been read.
        Using outputFeatureClassDefinition = OutputFeatureClass.GetDefinition()
            shapeFieldName = outputFeatureClassDefinition.GetShapeField()
        End Using

        '' CONVERSION

        Dim converted As ArcGIS.Core.Geometry.Geometry
        If OutputGeometry.CIMGeometry = esriGeometryType.esriGeometryPolyline Then
            converted = PolylineBuilder.CreatePolyline(points)
        ElseIf OutputGeometry.CIMGeometry = esriGeometryType.esriGeometryPolygon Then
            converted = PolygonBuilder.CreatePolygon(points)
        Else
            Throw New NotSupportedException()
        End If


        Dim attributes As New Dictionary(Of String, Object)()

        Dim new_fields = FeatureClassHelper.FeatureClassHelper.GetFieldsToWrite(ValidatedFields, OutputFeatureLayer)
        For Each fieldPairing In new_fields
            If Not inputFields.Any(Function(x) x.Name = fieldPairing.InputFieldName) Then
                Continue For
            End If

            ' Values come from group.First(), so they match the whole run only if every feature in
            ' the group shares them. Without a group field, this is the first point of the layer.
            attributes.Add(fieldPairing.OutputFieldName, group.First().ItemNotNull(fieldPairing.InputFieldName, fieldPairing.FieldType))
        Next

        ' The shape is set last with the indexer, so a pairing that targets the same name is
        ' overwritten instead of making Add throw.
        attributes(shapeFieldName) = converted

        queue.Enqueue(attributes)
    End Sub

    Protected Overrides Async Function BuildListOfOutputFeaturesFromInputFeatures(inputFeatures As RowCursor, inputFeatureCount As Integer) As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))

        TaskProgress.Status = My.Resources.ConvertirDesGéométries

        Dim queue As New ConcurrentQueue(Of Dictionary(Of String, Object))

        ' The cursor is read completely into a list because the features are grouped and
        ' enumerated more than once afterwards.
        Dim features As New List(Of Feature)()

        While inputFeatures.MoveNext()
            features.Add(inputFeatures.Current)
        End While

        Dim inputFields As IReadOnlyList(Of Field) = CType(InputFeatureLayer, BasicFeatureLayer).GetTable().GetDefinition.GetFields()
        Dim shapeFieldName As String
        Using outputFeatureClassDefinition = OutputFeatureClass.GetDefinition()
            shapeFieldName = outputFeatureClassDefinition.GetShapeField()
        End Using


        If CType(InputFeatureLayer, BasicFeatureLayer).ShapeType = esriGeometryType.esriGeometryPoint Then ' SI LE TYPE DE GEOMETRY DU FEATURE LAYER D'ENTREE EST UN POINT
            Dim uniqueGroups As IEnumerable(Of IGrouping(Of Object, Feature))

            If _groupByField IsNot Nothing Then
                '' Works if the attributes to aggregate by are the same for all ListOfPoints
                uniqueGroups = features.GroupBy(Function(x) x(_groupByField))
            Else
                ' A constant key of Nothing places every feature in one group.
                uniqueGroups = features.GroupBy(Function(x) Nothing)
            End If

            ' GroupBy is deferred, so Count runs the grouping here and the For Each below runs it
            ' again over the same list. Each group advances the progress by one step.
            TaskProgress.MaxNumberOfSteps = uniqueGroups.Count - 1

            For Each group In uniqueGroups
                TaskProgress.PerformStep()
                TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()

                ' The Cast throws if any shape in the group is not a MapPoint.
                Dim polygonPoints As IEnumerable(Of MapPoint) = (From groupFeature As Feature In group Select groupFeature.GetShape()).Cast(Of MapPoint)()

                Dim pointList As New List(Of MapPoint)()
                ' The distance is measured to the last point kept, not to the first. Example with
                ' a maximum of 10: points A, B 4 away from A, then C 15 away from B give the runs
                ' [A,B] and [C].
                For Each currentPoint As MapPoint In polygonPoints
                    If (Not pointList.Any()) Then
                        pointList.Add(currentPoint)
                    ElseIf (_maxDistance = 0 OrElse GeometryEngine.Instance.Distance(pointList.Last(), currentPoint) < _maxDistance) Then
                        pointList.Add(currentPoint)
                    Else
                        ' The list can be cleared after this call because AddFeatureFromPoints
                        ' builds the geometry before it returns.
                        AddFeatureFromPoints(group, pointList, queue)
                        pointList.Clear()
                        pointList.Add(currentPoint)
                    End If
                Next
                ' Flushes the last run of the group, which is dropped if it falls below the
                ' minimum point count.
                AddFeatureFromPoints(group, pointList, queue)
            Next
            '-------------------------------------Polyline points to Polygon Feature Class-------------------
        ElseIf CType(InputFeatureLayer, BasicFeatureLayer).ShapeType = esriGeometryType.esriGeometryPolyline AndAlso _groupByField IsNot Nothing AndAlso OutputGeometry.CIMGeometry = esriGeometryType.esriGeometryPolygon Then
            '' Works if the attributes to aggregate by are the same for all ListOfPoints
            Dim uniqueGroups As IEnumerable(Of IGrouping(Of Object, Feature)) = features.GroupBy(Function(x) x(_groupByField))

            ' One progress step per group, the same as in the point branch.
            TaskProgress.MaxNumberOfSteps = uniqueGroups.Count - 1

            For Each group In uniqueGroups
                TaskProgress.PerformStep()
                TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
                Dim polylines As IEnumerable(Of Polyline) = (From groupFeature As Feature In group Select groupFeature.GetShape()).Cast(Of Polyline)()
                If polylines.Any Then
                    Dim allPolylinePoints As New List(Of MapPoint)
                    For Each groupPolyline In polylines
                        ' The vertices of every polyline in the group are joined in feature order
                        ' into a single point list, which becomes one polygon.
                        For Each vertex As MapPoint In TryCast(groupPolyline, Multipart).Points
                            allPolylinePoints.Add(vertex)
                        Next
                    Next
                    '---------------------Convert Polyline Points to Polygon and output------
                    Dim newPolygon = PolygonBuilderEx.CreatePolygon(allPolylinePoints)

                    '------------------------------Create a field dictionary to set values for fields in output-------------
                    Dim dictfield As New Dictionary(Of String, Object)()

                    Dim new_fields = FeatureClassHelper.FeatureClassHelper.GetFieldsToWrite(ValidatedFields, OutputFeatureLayer)
                    For Each fieldPairing In new_fields
                        If Not inputFields.Any(Function(x) x.Name = fieldPairing.InputFieldName) Then
                            Continue For
                        End If
                        ' As in the point branch, the attributes come from the group's first
                        ' feature.
                        dictfield.Add(fieldPairing.OutputFieldName, group.First().ItemNotNull(fieldPairing.InputFieldName, fieldPairing.FieldType))
                    Next

                    dictfield(shapeFieldName) = newPolygon

                    '-------------------------------Add Feature to Output and set field values--------
                    queue.Enqueue(dictfield)
                End If
            Next
        Else

            ' In this branch each input feature advances the progress by one step. The
            ' cancellation check comes before the step here, unlike the order used in the group
            ' branches.
            TaskProgress.MaxNumberOfSteps = features.Count - 1

            For Each inputFeature In features
                TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
                TaskProgress.PerformStep()

                Dim newGeometries = New List(Of ArcGIS.Core.Geometry.Geometry)()

                ' Polyline or polygon input becomes either one point per vertex or a single
                ' geometry of the other shape. Any other output type leaves the list empty, so
                ' that feature writes nothing.
                If CType(InputFeatureLayer, BasicFeatureLayer).ShapeType = esriGeometryType.esriGeometryPolyline Then
                    Dim inputPolyline = CType(inputFeature.GetShape(), Polyline)
                    If OutputGeometry.CIMGeometry = esriGeometryType.esriGeometryPoint Then
                        ' Each vertex becomes its own output feature, and all of them copy the
                        ' source feature's attributes.
                        For Each vertex As MapPoint In (TryCast(inputPolyline, Multipart)).Points
                            newGeometries.Add(vertex)
                        Next
                    ElseIf OutputGeometry.CIMGeometry = esriGeometryType.esriGeometryPolygon Then
                        newGeometries.Add(PolygonBuilderEx.CreatePolygon(inputPolyline))
                    End If
                ElseIf CType(InputFeatureLayer, BasicFeatureLayer).ShapeType = esriGeometryType.esriGeometryPolygon Then
                    Dim inputPolygon = CType(inputFeature.GetShape(), Polygon)
                    If OutputGeometry.CIMGeometry = esriGeometryType.esriGeometryPoint Then
                        For Each vertex As MapPoint In (TryCast(inputPolygon, Multipart)).Points
                            newGeometries.Add(vertex)
                        Next
                    ElseIf OutputGeometry.CIMGeometry = esriGeometryType.esriGeometryPolyline Then
                        newGeometries.Add(PolylineBuilderEx.CreatePolyline(inputPolygon))
                    End If
                Else
                    ' Any input shape type other than point, polyline or polygon ends the whole
                    ' task here.
                    Throw New NotSupportedException()
                End If

                For Each newGeometry As ArcGIS.Core.Geometry.Geometry In newGeometries
                    Dim attributes As New Dictionary(Of String, Object)()

                    Dim new_fields = FeatureClassHelper.FeatureClassHelper.GetFieldsToWrite(ValidatedFields, OutputFeatureLayer)
                    For Each fieldPairing In new_fields
                        If Not inputFields.Any(Function(x) x.Name = fieldPairing.InputFieldName) Then
                            Continue For
                        End If

                        ' Attributes come from the feature itself, not from a group, so every
                        ' geometry derived from one feature gets identical values.
                        attributes.Add(fieldPairing.OutputFieldName, inputFeature.ItemNotNull(fieldPairing.InputFieldName, fieldPairing.FieldType))
                    Next

                    attributes(shapeFieldName) = newGeometry

                    queue.Enqueue(attributes)
                Next

            Next
        End If

        ' The queue is only filled here; the base task decides how the dictionaries are written to
        ' the output layer.
        Return queue
    End Function

End Class
End Namespace
