Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper

Namespace Processing
    ''' <summary>
    ''' A processing task that reads the features of an input layer (all of them, or its selection)
    ''' and writes what it makes of them into an output layer. The input's fields are carried over
    ''' to the output, with AdditionalFieldsToTransfer.
    ''' </summary>
    Public MustInherit Class GeoprocessingTask
        Inherits CreateOrUpdateFeatureLayerProcessingTask

        Private ReadOnly _inputFeatureLayer As FeatureLayer
        Private ReadOnly _useSelection As Boolean

        Protected ReadOnly Property InputFeatureLayer As FeatureLayer
            Get
                Return _inputFeatureLayer
            End Get
        End Property

        ''' <summary>Fields written besides those of the input layer; Nothing for none.</summary>
        Protected MustOverride ReadOnly Property AdditionalFieldsToTransfer As List(Of FeatureClassFieldPairing)

        Protected MustOverride Function BuildListOfOutputFeaturesFromInputFeatures(inputFeatures As RowCursor, inputFeatureCount As Integer) As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))

        Public Sub New(inputFeatureLayer As FeatureLayer, outputFeatureLayer As FeatureLayer, useSelection As Boolean, callerWindow As Window)
            MyBase.New(outputFeatureLayer, callerWindow)
            _inputFeatureLayer = inputFeatureLayer
            _useSelection = useSelection
        End Sub

        ''' <summary>Writes into a new feature class (outputName in the geodatabase outputLocation), of the input's geometry and spatial reference unless a task says otherwise.</summary>
        Public Sub New(inputFeatureLayer As FeatureLayer, outputName As String, outputLocation As String, useSelection As Boolean, callerWindow As Window)
            MyBase.New(outputName, outputLocation, callerWindow)
            _inputFeatureLayer = inputFeatureLayer
            _useSelection = useSelection
        End Sub

        Protected Overrides ReadOnly Property OutputGeometry As Geometry.Geometry
            Get
                Return If(OutputFeatureLayer IsNot Nothing OrElse _inputFeatureLayer Is Nothing, MyBase.OutputGeometry, New Geometry.Geometry(_inputFeatureLayer.ShapeType))
            End Get
        End Property

        Protected Overrides ReadOnly Property SpatialReference As ArcGIS.Core.Geometry.SpatialReference
            Get
                Return If(_inputFeatureLayer?.GetSpatialReference(), MyBase.SpatialReference)
            End Get
        End Property

        Protected Overrides Sub Validate()
            If _inputFeatureLayer Is Nothing Then Throw New ArgumentNullException("inputFeatureLayer")
            MyBase.Validate()
        End Sub

        ''' <summary>The input's editable attribute fields, then the additional ones not already named.</summary>
        Protected Overrides ReadOnly Property FieldsToCreate As List(Of FeatureClassFieldPairing)
            Get
                Dim inputFields = _inputFeatureLayer.GetTable().GetDefinition().GetFields().
                    Where(Function(f) f.IsEditable AndAlso f.FieldType <> FieldType.Geometry AndAlso f.FieldType <> FieldType.Raster AndAlso f.FieldType <> FieldType.Blob).
                    Select(Function(f) New FeatureClassFieldPairing(f.FieldType, f.Name, f.Length, f.Precision)).ToList()
                Return inputFields.Union(If(AdditionalFieldsToTransfer, New List(Of FeatureClassFieldPairing)), New FeatureClassFieldPairingComparer).ToList()
            End Get
        End Property

        Protected Overrides Async Function BuildListOfOutputFeatures() As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
            Dim inputCursor As RowCursor
            Dim inputCount As Integer
            If _useSelection Then
                inputCount = CInt(_inputFeatureLayer.SelectionCount)
                inputCursor = _inputFeatureLayer.GetSelection().Search(Nothing, False)
            Else
                inputCount = CInt(_inputFeatureLayer.GetTable().GetCount())
                inputCursor = _inputFeatureLayer.GetTable().Search(Nothing, False)
            End If
            Using inputCursor
                Return Await BuildListOfOutputFeaturesFromInputFeatures(inputCursor, inputCount)
            End Using
        End Function

        ''' <summary>An output feature: the input feature's values of the fields written (those the output has), and the shape.</summary>
        Protected Function OutputFeatureOf(inputFeature As Feature, shape As ArcGIS.Core.Geometry.Geometry) As Dictionary(Of String, Object)
            Dim inputFields = _inputFeatureLayer.GetTable().GetDefinition().GetFields()
            Dim attributes As New Dictionary(Of String, Object)
            For Each field In FeatureClassHelper.FeatureClassHelper.GetFieldsToWrite(ValidatedFields, OutputFeatureLayer)
                If Not inputFields.Any(Function(f) f.Name = field.InputFieldName) Then Continue For
                attributes(field.OutputFieldName) = inputFeature.ItemNotNull(field.InputFieldName, field.FieldType)
            Next
            attributes(OutputFeatureClass.GetDefinition().GetShapeField()) = shape
            Return attributes
        End Function

    End Class
End Namespace
