Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper

Namespace TroueeSuperposition
''' <summary>
''' Gap layer: the holes (inner rings) of a polygon layer's features written as polygons into a new
''' layer, each with the attributes of the polygon it holes; holes smaller than the minimum area
''' are left out.
''' </summary>
Public Class ExtractGaps
    Inherits Processing.GeoprocessingTask

    Private ReadOnly _minimumArea As Double

    Public Sub New(inputFeatureLayer As FeatureLayer, minimumArea As Double, outputName As String, outputLocation As String, useSelection As Boolean, callerWindow As Window)
        MyBase.New(inputFeatureLayer, outputName, outputLocation, useSelection, callerWindow)
        _minimumArea = minimumArea
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.CréerCoucheDeTrouées
        End Get
    End Property

    Protected Overrides ReadOnly Property AdditionalFieldsToTransfer As List(Of FeatureClassFieldPairing)
        Get
            Return Nothing
        End Get
    End Property

    Protected Overrides Sub Validate()
        MyBase.Validate()
        If InputFeatureLayer.ShapeType <> esriGeometryType.esriGeometryPolygon Then Throw New ApplicationException(My.Resources.VousDevezAvoirAuMoinsUneCoucheDePolygonesDansLaCartePourUtiliserCetOutil)
        If _minimumArea < 0 Then Throw New ApplicationException(String.Format(My.Resources.LaSuperficieMinimumDoitÊtreSupérieureÀ0, 0))
    End Sub

    Protected Overrides Function BuildListOfOutputFeaturesFromInputFeatures(inputFeatures As RowCursor, inputFeatureCount As Integer) As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        TaskProgress.MaxNumberOfSteps = inputFeatureCount
        Dim features As New ConcurrentQueue(Of Dictionary(Of String, Object))
        While inputFeatures.MoveNext()
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
            TaskProgress.PerformStep()
            Dim feature = CType(inputFeatures.Current, Feature)
            Dim polygon = TryCast(feature.GetShape(), Polygon)
            If polygon Is Nothing Then Continue While
            For Each gap In Gaps(polygon).Where(Function(g) GeometryEngine.Instance.Area(g) >= _minimumArea)
                features.Enqueue(OutputFeatureOf(feature, gap))
            Next
        End While
        Return Task.FromResult(features)
    End Function

    ''' <summary>Each inner ring of the polygon as a polygon of its own (an outer ring, so turned the other way).</summary>
    Public Shared Function Gaps(polygon As Polygon) As List(Of Polygon)
        Return Enumerable.Range(0, polygon.PartCount).Where(Function(i) Not polygon.IsExteriorRing(i)).
            Select(Function(i) PolygonBuilderEx.CreatePolygon(New List(Of MapPoint) From {polygon.Parts(i)(0).StartPoint}.Concat(polygon.Parts(i).Select(Function(s) s.EndPoint)).Reverse(), polygon.SpatialReference)).ToList()
    End Function

End Class
End Namespace
