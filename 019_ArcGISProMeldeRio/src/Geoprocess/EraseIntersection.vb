Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper

Namespace Geoprocess
''' <summary>
''' Erasing of the intersection: the features of a layer (points, lines or polygons) written into a
''' new layer without their parts that lie in the polygons of another layer; a feature wholly
''' covered is left out.
''' </summary>
Public Class EraseIntersection
    Inherits Processing.GeoprocessingTask

    ''' <summary>
    ''' Layer whose polygons are cut out of the input features.
    ''' </summary>
    Private ReadOnly _eraseLayer As FeatureLayer

    Public Sub New(inputFeatureLayer As FeatureLayer, eraseLayer As FeatureLayer, outputName As String, outputLocation As String, useSelection As Boolean, callerWindow As Window)
        MyBase.New(inputFeatureLayer, outputName, outputLocation, useSelection, callerWindow)
        _eraseLayer = eraseLayer
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.EffacementDeLIntersection
        End Get
    End Property

    Protected Overrides ReadOnly Property AdditionalFieldsToTransfer As List(Of FeatureClassFieldPairing)
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>The erasing layer is another layer, of polygons.</summary>
    Protected Overrides Sub Validate()
        MyBase.Validate()
        ' OrElse tests for Nothing first, so ShapeType is never read on a missing layer.
        If _eraseLayer Is Nothing OrElse _eraseLayer.ShapeType <> esriGeometryType.esriGeometryPolygon Then Throw New ApplicationException(My.Resources.VousDevezSélectionnerUneCoucheDeSuperposition)
        ' The input layer cannot also be the erasing layer.
        If _eraseLayer Is InputFeatureLayer Then Throw New ApplicationException(My.Resources.LesCouchesDEntréeEtDeSortieDoiventÊtreDifférentes)
    End Sub

    Protected Overrides Function BuildListOfOutputFeaturesFromInputFeatures(inputFeatures As RowCursor, inputFeatureCount As Integer) As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        ' The erasing shapes are all read once, before the input loop, and kept in memory; null
        ' and empty shapes are dropped.
        Dim erasers As New List(Of ArcGIS.Core.Geometry.Geometry)
        ' Search without a filter reads every feature of the erasing layer, not only its
        ' selection; Using disposes the cursor.
        Using cursor = _eraseLayer.GetTable().Search()
            While cursor.MoveNext()
                Dim shape = CType(cursor.Current, Feature).GetShape()
                If shape IsNot Nothing AndAlso Not shape.IsEmpty Then erasers.Add(shape)
            End While
        End Using

        ' One progress step per input row, including the rows skipped below.
        TaskProgress.MaxNumberOfSteps = inputFeatureCount
        Dim features As New ConcurrentQueue(Of Dictionary(Of String, Object))
        While inputFeatures.MoveNext()
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
            TaskProgress.PerformStep()
            Dim feature = CType(inputFeatures.Current, Feature)
            Dim shape = feature.GetShape()
            If shape Is Nothing OrElse shape.IsEmpty Then Continue While
            ' The extent test skips erasers whose envelope misses the shape. Because Where is lazy
            ' and captures shape, each later eraser is tested against the extent of the
            ' already-reduced shape.
            For Each eraser In erasers.Where(Function(e) e.Extent.Intersects(shape.Extent))
                ' Each difference works on the previous result, so a feature crossed by two
                ' polygons loses both pieces.
                shape = GeometryEngine.Instance.Difference(shape, eraser)
                ' Once nothing is left, the remaining erasers are not tried.
                If shape.IsEmpty Then Exit For
            Next
            ' A feature wholly covered by erasing polygons is not written.
            If shape.IsEmpty Then Continue While
            features.Enqueue(OutputFeatureOf(feature, shape))
        End While
        Return Task.FromResult(features)
    End Function

End Class
End Namespace
