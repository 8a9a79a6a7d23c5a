' Geoprocessing task that turns each input feature into a point: the geometric centroid, or, when
' alwaysInside is set, a label point lying inside the shape. It relies on the inherited layers,
' validated fields, output feature class and progress object, and overrides the members giving the
' output point geometry, the active map's spatial reference, and the attribute dictionaries to
' write. Features whose label point cannot be computed are skipped and their ObjectIDs collected
' in Errors.
Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Core.Geometry.Exceptions
Imports ArcGIS.Desktop.Mapping

Namespace Geoprocess
Public Class Centroid
    Inherits Processing.GeoprocessingTask

    Private _alwaysInside As Boolean
    ''' <summary>
    ''' Object IDs of features skipped because LabelPoint failed; entries accumulate over runs and
    ''' are not cleared in this class.
    ''' </summary>
    Public Errors As List(Of Long) = New List(Of Long)

    Public Sub New(inputFeatureLayerReference As FeatureLayer, alwaysInside As Boolean, outputFeatureLayerReference As FeatureLayer, useSelection As Boolean, callerWindow As Window)
        MyBase.New(inputFeatureLayerReference, outputFeatureLayerReference, useSelection, callerWindow)
        _alwaysInside = alwaysInside
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.CréerCentroïde
        End Get
    End Property

    Protected Overrides ReadOnly Property AdditionalFieldsToTransfer As List(Of FeatureClassHelper.FeatureClassFieldPairing)
        Get
            Return Nothing
        End Get
    End Property

    Protected Overrides ReadOnly Property OutputGeometry As Geometry.Geometry
        Get
            ' A fresh point-type Geometry is returned on each read.
            Return New Geometry.Geometry(esriGeometryType.esriGeometryPoint)
        End Get
    End Property

    Protected Overrides ReadOnly Property SpatialReference As SpatialReference
        Get
            ' Requires an active map view; when MapView.Active is Nothing this getter throws a
            ' NullReferenceException.
            Return ArcGIS.Desktop.Mapping.MapView.Active.Map.SpatialReference
        End Get
    End Property

    ''' <summary>
    ''' Marked Async but awaits nothing, so it runs synchronously and returns an already completed
    ''' task.
    ''' </summary>
    Protected Overrides Async Function BuildListOfOutputFeaturesFromInputFeatures(inputFeatures As RowCursor, inputFeatureCount As Integer) As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        TaskProgress.MaxNumberOfSteps = inputFeatureCount - 1
        TaskProgress.Status = My.Resources.CréerCentroïde

        Dim centroidFeatures As ConcurrentQueue(Of Dictionary(Of String, Object)) = New ConcurrentQueue(Of Dictionary(Of String, Object))
        Dim listInputFeatures As List(Of Feature) = New List(Of Feature)

        ' All rows are read into memory first, so the cursor is fully consumed before any geometry
        ' work starts.
        While inputFeatures.MoveNext()
            listInputFeatures.Add(inputFeatures.Current)
        End While

        Dim finalFields As List(Of FeatureClassHelper.FeatureClassFieldPairing) = FeatureClassHelper.FeatureClassHelper.GetFieldsToWrite(ValidatedFields, OutputFeatureLayer)
        ' Used to skip field pairings whose input field does not exist in the input table.
        Dim inputFields = InputFeatureLayer.GetTable().GetDefinition().GetFields()

        Dim shapeFieldNameOfOutputLayer As String
        Using outputFeatureClassDefinition As FeatureClassDefinition = OutputFeatureClass.GetDefinition()
            shapeFieldNameOfOutputLayer = outputFeatureClassDefinition.GetShapeField()
        End Using

        For Each inputFeature In listInputFeatures
            ' Cancellation throws OperationCanceledException, so no partial queue is returned.
            TaskProgress.CancellationTokenSource.Token.ThrowIfCancellationRequested()
            TaskProgress.PerformStep()

            Dim centroidGeometry As MapPoint

            If _alwaysInside Then
                Try
                    ' A label point lies inside the shape; a GeometryException here only skips
                    ' this feature and records its ID.
                    centroidGeometry = GeometryEngine.Instance.LabelPoint(inputFeature.GetShape())
                Catch ex As GeometryException
                    Errors.Add(inputFeature.GetObjectID())
                    Continue For
                End Try
            Else
                ' A centroid can fall outside concave shapes; errors here are not caught and
                ' propagate to the caller.
                centroidGeometry = GeometryEngine.Instance.Centroid(inputFeature.GetShape())
            End If

            Dim outputFeature As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

            ' We add every field to the output that we can find in the input
            ' All fields that cannot be found are ignored
            For Each field In finalFields
                If Not inputFields.Any(Function(x) x.Name = field.InputFieldName) Then Continue For
                ' Add throws if two pairings share the same output field name.
                outputFeature.Add(field.OutputFieldName, inputFeature.ItemNotNull(field.InputFieldName, field.FieldType))
            Next

            ' The indexer, unlike Add, overwrites any copied attribute already stored under the
            ' shape field's name.
            outputFeature(shapeFieldNameOfOutputLayer) = centroidGeometry
            centroidFeatures.Enqueue(outputFeature)
        Next

        Return centroidFeatures
    End Function

    Protected Overrides Async Function ExecuteProcessAsync() As Task
        Await MyBase.ExecuteProcessAsync()
        ' The ?. operator skips the redraw when no map view is active.
        MapView.Active?.Redraw(True)
    End Function

End Class
End Namespace
