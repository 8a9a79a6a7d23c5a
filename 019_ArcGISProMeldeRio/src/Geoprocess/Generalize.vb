Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper

Namespace Geoprocess
''' <summary>
''' Generalization of vertices: a copy of a line or polygon layer in a new layer, each geometry
''' rid of the vertices that can go without moving its outline by more than the maximum deviation.
''' </summary>
Public Class Generalize
    Inherits Processing.GeoprocessingTask

    ''' <summary>
    ''' Deviation given to GeometryEngine.Generalize; Validate requires it to be greater than 0.
    ''' </summary>
    Private ReadOnly _maxDeviation As Double

    Public Sub New(inputFeatureLayer As FeatureLayer, maxDeviation As Double, outputName As String, outputLocation As String, useSelection As Boolean, callerWindow As Window)
        MyBase.New(inputFeatureLayer, outputName, outputLocation, useSelection, callerWindow)
        _maxDeviation = maxDeviation
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.GénéraliserDesVertex
        End Get
    End Property

    Protected Overrides ReadOnly Property AdditionalFieldsToTransfer As List(Of FeatureClassFieldPairing)
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>Lines or polygons, and a deviation greater than 0.</summary>
    Protected Overrides Sub Validate()
        MyBase.Validate()
        ' Point and multipoint layers are rejected; only lines and polygons have vertices that can
        ' be removed this way.
        If InputFeatureLayer.ShapeType <> esriGeometryType.esriGeometryPolyline AndAlso InputFeatureLayer.ShapeType <> esriGeometryType.esriGeometryPolygon Then
            Throw New ApplicationException(My.Resources.VousDevezChoisirUneCouchePourEffectuerLeTraitement)
        End If
        ' Written as Not (> 0) so that NaN is rejected as well, since NaN > 0 is false.
        If Not _maxDeviation > 0 Then Throw New ApplicationException(My.Resources.DéviationMaximale & " > 0")
    End Sub

    Protected Overrides Function BuildListOfOutputFeaturesFromInputFeatures(inputFeatures As RowCursor, inputFeatureCount As Integer) As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        ' One progress step per input row, including the rows skipped below.
        TaskProgress.MaxNumberOfSteps = inputFeatureCount
        Dim features As New ConcurrentQueue(Of Dictionary(Of String, Object))
        While inputFeatures.MoveNext()
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
            TaskProgress.PerformStep()
            Dim feature = CType(inputFeatures.Current, Feature)
            ' Null or empty shapes are skipped before they are generalized.
            If feature.GetShape() Is Nothing OrElse feature.GetShape().IsEmpty Then Continue While
            ' The True argument asks for parts that collapse under generalization to be removed,
            ' which can leave the whole result empty.
            Dim shape = GeometryEngine.Instance.Generalize(feature.GetShape(), _maxDeviation, True, False)
            ' A geometry left empty by generalization is not written.
            If shape.IsEmpty Then Continue While
            features.Enqueue(OutputFeatureOf(feature, shape))
        End While
        Return Task.FromResult(features)
    End Function

End Class
End Namespace
