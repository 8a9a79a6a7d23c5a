Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper

Namespace Geoprocess
''' <summary>
''' ZM to 2D: the features of a layer whose geometries carry Z or M values written as plain (x, y)
''' geometries into a new layer, with their attributes. The Z or M value (a point's own, the first
''' vertex's for the other geometries) can be kept in a field.
''' </summary>
Public Class ConversionZM
    Inherits Processing.GeoprocessingTask

    ''' <summary>
    ''' Names of the input fields whose Z or M value is kept; Nothing means that value is not kept.
    ''' </summary>
    Private ReadOnly _zField As String
    Private ReadOnly _mField As String

    Public Sub New(inputFeatureLayer As FeatureLayer, zField As String, mField As String, outputName As String, outputLocation As String, useSelection As Boolean, callerWindow As Window)
        MyBase.New(inputFeatureLayer, outputName, outputLocation, useSelection, callerWindow)
        ' Blank and whitespace-only names both become Nothing, so the rest of the class only needs
        ' to test IsNot Nothing.
        _zField = If(String.IsNullOrWhiteSpace(zField), Nothing, zField)
        _mField = If(String.IsNullOrWhiteSpace(mField), Nothing, mField)
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.ConversionZMVers2D
        End Get
    End Property

    Protected Overrides ReadOnly Property AdditionalFieldsToTransfer As List(Of FeatureClassFieldPairing)
        Get
            ' One Double field per field name given. For example, Z "ALT" with M left blank gives
            ' one pairing, for ALT; with both blank the list is empty.
            Return {_zField, _mField}.Where(Function(f) f IsNot Nothing).Select(Function(f) New FeatureClassFieldPairing(FieldType.Double, f)).ToList()
        End Get
    End Property

    ''' <summary>The input must have Z or M values, and those a field is asked for.</summary>
    Protected Overrides Sub Validate()
        MyBase.Validate()
        ' The definition is checked three ways: the layer must have Z or M values, and each field
        ' that is asked for needs the matching value.
        Dim definition = InputFeatureLayer.GetFeatureClass().GetDefinition()
        If Not definition.HasZ() AndAlso Not definition.HasM() Then Throw New ApplicationException(My.Resources.AucuneCoucheZMDétectéeDansCetteCarte & " : " & InputFeatureLayer.Name)
        If _zField IsNot Nothing AndAlso Not definition.HasZ() Then Throw New ApplicationException(My.Resources.LaCoucheDEntréeNePossèdePasDeValeurZImpossibleDÉcrireUneValeurZDeLeChampsSélectionné)
        If _mField IsNot Nothing AndAlso Not definition.HasM() Then Throw New ApplicationException(My.Resources.LaCoucheDEntréeNePossèdePasDeValeurMImpossibleDÉcrireUneValeurMDeLeChampsSélectionné)
    End Sub

    Protected Overrides Function BuildListOfOutputFeaturesFromInputFeatures(inputFeatures As RowCursor, inputFeatureCount As Integer) As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        ' Progress takes one step per row read, including the rows skipped below.
        TaskProgress.MaxNumberOfSteps = inputFeatureCount
        Dim features As New ConcurrentQueue(Of Dictionary(Of String, Object))
        While inputFeatures.MoveNext()
            ' Cancellation is checked before each feature; without a token source, ?. skips the
            ' check and the loop cannot be cancelled.
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
            TaskProgress.PerformStep()
            Dim feature = CType(inputFeatures.Current, Feature)
            Dim shape = feature.GetShape()
            ' Skipping empty shapes means vertices(0) below has a vertex to read.
            If shape Is Nothing OrElse shape.IsEmpty Then Continue While
            Dim vertices = VerticesOf(shape)
            Dim output = OutputFeatureOf(feature, To2D(shape))
            ' CObj is needed here: without it, If would take the common type Double and turn
            ' Nothing into 0.0 instead of a null field.
            If _zField IsNot Nothing Then output(OutputFieldName(_zField)) = If(vertices(0).HasZ, CObj(vertices(0).Z), Nothing)
            If _mField IsNot Nothing Then output(OutputFieldName(_mField)) = If(vertices(0).HasM, CObj(vertices(0).M), Nothing)
            features.Enqueue(output)
        End While
        Return Task.FromResult(features)
    End Function

    Private Function OutputFieldName(inputFieldName As String) As String
        ' First maps an input field name to its output name and throws if that field is missing
        ' from ValidatedFields.
        Return ValidatedFields.First(Function(f) f.InputFieldName = inputFieldName).OutputFieldName
    End Function

    ''' <summary>The points of each part (ring or path) of a geometry, a point being its only part.</summary>
    Private Shared Function PartsOf(shape As ArcGIS.Core.Geometry.Geometry) As List(Of List(Of MapPoint))
        If TypeOf shape Is MapPoint Then Return New List(Of List(Of MapPoint)) From {New List(Of MapPoint) From {CType(shape, MapPoint)}}
        If TypeOf shape Is Multipoint Then Return New List(Of List(Of MapPoint)) From {CType(shape, Multipoint).Points.ToList()}
        ' Each part's points are its first segment's start followed by every segment's end.
        ' Segments A-B and B-C give A, B, C; a closed ring A-B-C-A gives A, B, C, A.
        Return CType(shape, Multipart).Parts.Select(Function(part) New List(Of MapPoint) From {part(0).StartPoint}.Concat(part.Select(Function(s) s.EndPoint)).ToList()).ToList()
    End Function

    Private Shared Function VerticesOf(shape As ArcGIS.Core.Geometry.Geometry) As List(Of MapPoint)
        ' The parts are flattened in order, so vertex 0 is the first point of the first part.
        Return PartsOf(shape).SelectMany(Function(p) p).ToList()
    End Function

    ''' <summary>The same geometry with its vertices' x and y only.</summary>
    Public Shared Function To2D(shape As ArcGIS.Core.Geometry.Geometry) As ArcGIS.Core.Geometry.Geometry
        Dim sr = shape.SpatialReference
        ' New points carry only X and Y, in the shape's own spatial reference, and the part
        ' structure stays as it was.
        Dim parts = PartsOf(shape).Select(Function(p) p.Select(Function(v) MapPointBuilderEx.CreateMapPoint(v.X, v.Y, sr)).ToList()).ToList()
        If TypeOf shape Is MapPoint Then Return parts(0)(0)
        If TypeOf shape Is Multipoint Then Return MultipointBuilderEx.CreateMultipoint(parts(0), sr)
        If TypeOf shape Is Polygon Then Return PolygonBuilderEx.CreatePolygon(parts, sr)
        ' Any shape that is not a point, multipoint or polygon is rebuilt as a polyline.
        Return PolylineBuilderEx.CreatePolyline(parts, sr)
    End Function

End Class
End Namespace
