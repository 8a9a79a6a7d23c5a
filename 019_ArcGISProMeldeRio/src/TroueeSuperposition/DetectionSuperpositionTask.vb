Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper

Namespace TroueeSuperposition
''' <summary>
''' Finds the polygons of a layer that overlap one another: each overlapping pair is reported
''' ("the features X and Y overlap") and its common area written as a polygon into the output layer.
''' </summary>
Public Class DetectionSuperpositionTask
    Inherits Processing.GeoprocessingTask

    ''' <summary>One line per overlapping pair.</summary>
    Public ReadOnly Property Messages As New List(Of String)

    ''' <summary>Object IDs of the input features that overlap another one.</summary>
    Public ReadOnly Property OverlappingObjectIDs As New HashSet(Of Long)

    ''' <summary>
    ''' Both layers and the selection flag go straight to the base task; Validate checks the layer
    ''' types before any work is done.
    ''' </summary>
    Public Sub New(inputFeatureLayer As FeatureLayer, outputFeatureLayer As FeatureLayer, useSelection As Boolean, callerWindow As Window)
        MyBase.New(inputFeatureLayer, outputFeatureLayer, useSelection, callerWindow)
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.DétecterDesSuperpositions
        End Get
    End Property

    ''' <summary>
    ''' The output is a polygon layer because each zone is the intersection of two polygons.
    ''' </summary>
    Protected Overrides ReadOnly Property OutputGeometry As Geometry.Geometry
        Get
            Return New Geometry.Geometry(esriGeometryType.esriGeometryPolygon)
        End Get
    End Property

    Protected Overrides ReadOnly Property AdditionalFieldsToTransfer As List(Of FeatureClassFieldPairing)
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>The overlap zones carry no attribute of the features.</summary>
    Protected Overrides ReadOnly Property FieldsToCreate As List(Of FeatureClassFieldPairing)
        Get
            Return New List(Of FeatureClassFieldPairing)
        End Get
    End Property

    Protected Overrides Sub Validate()
        MyBase.Validate()
        ' The base checks run first; then both the input and the output layer must be polygon
        ' layers, or the task is refused with the invalid-geometry message.
        If InputFeatureLayer.ShapeType <> esriGeometryType.esriGeometryPolygon OrElse OutputFeatureLayer?.ShapeType <> esriGeometryType.esriGeometryPolygon Then
            Throw New ApplicationException(My.Resources.LeTypeDeGéométrieEstInvalide)
        End If
    End Sub

    Protected Overrides Function BuildListOfOutputFeaturesFromInputFeatures(inputFeatures As RowCursor, inputFeatureCount As Integer) As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        ' The whole cursor is read into a list first, because the pairwise loop needs random
        ' access to every feature. Features with no shape or an empty shape are dropped, so they
        ' are never compared.
        Dim features As New List(Of Tuple(Of Long, ArcGIS.Core.Geometry.Geometry))
        While inputFeatures.MoveNext()
            Dim feature = CType(inputFeatures.Current, Feature)
            If feature.GetShape() IsNot Nothing AndAlso Not feature.GetShape().IsEmpty Then features.Add(Tuple.Create(feature.GetObjectID(), feature.GetShape()))
        End While

        ' The output shape field's name is the only key of each output row, so the zones carry
        ' geometry and no attributes.
        Dim shapeField = OutputFeatureClass.GetDefinition().GetShapeField()
        Dim zones As New ConcurrentQueue(Of Dictionary(Of String, Object))
        ' Progress counts one step per outer feature, not per pair. With 4 features the bar has 4
        ' steps, though 6 pairs are tested.
        TaskProgress.MaxNumberOfSteps = features.Count
        For i = 0 To features.Count - 1
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
            TaskProgress.PerformStep()
            ' Starting j at i + 1 tests each unordered pair exactly once and never a feature
            ' against itself. With n features this makes n(n-1)/2 tests.
            For j = i + 1 To features.Count - 1
                ' Overlaps is the relational test. Polygons that only touch along an edge are not
                ' reported, and neither is a polygon that lies wholly inside another.
                If Not GeometryEngine.Instance.Overlaps(features(i).Item2, features(j).Item2) Then Continue For
                Messages.Add(String.Format(My.Resources.LEntité0EtLEntité1SeSuperposent, features(i).Item1, features(j).Item1))
                ' The HashSet keeps a feature that overlaps several others only once, so the later
                ' selection query holds no duplicate IDs.
                OverlappingObjectIDs.Add(features(i).Item1)
                OverlappingObjectIDs.Add(features(j).Item1)
                ' Each pair gets its own zone, so an area shared by three features is written as
                ' three overlapping zones.
                zones.Enqueue(New Dictionary(Of String, Object) From {{shapeField, GeometryEngine.Instance.Intersection(features(i).Item2, features(j).Item2)}})
            Next
        Next
        ' All the work is done synchronously on the calling thread, and the finished queue is
        ' wrapped in a completed task.
        Return Task.FromResult(zones)
    End Function

End Class
End Namespace
