Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports ArcGISPro_MeldeRio.Toolbox

Namespace Processing
    ''' <summary>
    ''' Writes the features a task builds into an output layer: an existing layer of the map, or a
    ''' new feature class created under the output name in the output location (a geodatabase) and
    ''' added to the map. The fields of FieldsToCreate are added to the output first; the names they
    ''' get there are in ValidatedFields.
    ''' </summary>
    Public MustInherit Class CreateOrUpdateFeatureLayerProcessingTask
        Inherits ProcessingTask

        Private ReadOnly _outputName As String
        Private ReadOnly _outputLocation As String
        Private _outputFeatureLayer As FeatureLayer
        Private _createdOutputLayer As Boolean

        ''' <summary>Output fields with their names in the output layer; set before BuildListOfOutputFeatures runs.</summary>
        Protected Property ValidatedFields As List(Of FeatureClassFieldPairing)

        Public ReadOnly Property OutputFeatureLayer As FeatureLayer
            Get
                Return _outputFeatureLayer
            End Get
        End Property

        Protected ReadOnly Property OutputFeatureClass As FeatureClass
            Get
                Return _outputFeatureLayer.GetFeatureClass()
            End Get
        End Property

        Protected Overrides ReadOnly Property TaskDisplayName As String
            Get
                Return If(_outputFeatureLayer IsNot Nothing, _outputFeatureLayer.Name, _outputName)
            End Get
        End Property

        ''' <summary>Geometry of the output; an existing output layer gives its own.</summary>
        Protected Overridable ReadOnly Property OutputGeometry As Geometry.Geometry
            Get
                Return If(_outputFeatureLayer Is Nothing, Nothing, New Geometry.Geometry(_outputFeatureLayer.ShapeType))
            End Get
        End Property

        Protected Overridable ReadOnly Property FieldsToCreate As List(Of FeatureClassFieldPairing)
            Get
                Return New List(Of FeatureClassFieldPairing)
            End Get
        End Property

        ''' <summary>Spatial reference of a new output feature class.</summary>
        Protected Overridable ReadOnly Property SpatialReference As SpatialReference
            Get
                Return Map?.SpatialReference
            End Get
        End Property

        ''' <summary>One attribute dictionary per output feature, the shape under the output's shape field name.</summary>
        Protected MustOverride Function BuildListOfOutputFeatures() As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))

        Public Sub New(outputFeatureLayer As FeatureLayer, callerWindow As Window)
            MyBase.New(callerWindow)
            _outputFeatureLayer = outputFeatureLayer
        End Sub

        Public Sub New(outputName As String, outputLocation As String, callerWindow As Window)
            MyBase.New(callerWindow)
            _outputName = outputName
            _outputLocation = outputLocation
        End Sub

        Protected Overrides Sub Validate()
            If _outputFeatureLayer IsNot Nothing Then Return
            If String.IsNullOrWhiteSpace(_outputName) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaNouvelleCouche)
            If String.IsNullOrWhiteSpace(_outputLocation) Then Throw New ApplicationException(My.Resources.VousDevezIndiquerUnCheminPourLaCoucheDeSortie)
        End Sub

        Protected Overrides Async Function ExecuteProcessAsync() As Task
            If _outputFeatureLayer Is Nothing Then
                TaskProgress.Status = My.Resources.CréationDeLaCoucheDeSortie
                _outputFeatureLayer = Await CreateOutputFeatureLayerAsync()
                _createdOutputLayer = True
            End If

            TaskProgress.Status = My.Resources.AjoutDesChamps
            ValidatedFields = FeatureClassHelper.FeatureClassHelper.ValidateOutputFieldNames(FieldsToCreate, _outputFeatureLayer)
            Await FeatureClassHelper.FeatureClassHelper.AddFieldsToFeatureClass(ValidatedFields, _outputFeatureLayer)

            Dim outputFeatures = Await BuildListOfOutputFeatures()

            TaskProgress.Status = My.Resources.CréationDesEntités & " " & _outputFeatureLayer.Name
            TaskProgress.SetIndeterminate()
            If outputFeatures.IsEmpty Then Return

            Dim editOperation As New EditOperation() With {.Name = TaskDisplayName, .ShowModalMessageAfterFailure = False}
            For Each outputFeature In outputFeatures
                editOperation.Create(_outputFeatureLayer, outputFeature)
            Next
            If Not Await editOperation.ExecuteAsync() Then
                Throw New ApplicationException(My.Resources.LAjoutDesEntitésNAPasFonctionné & vbNewLine & vbNewLine & editOperation.ErrorMessage)
            End If
        End Function

        ''' <summary>
        ''' A layer this task created is taken out of the map again; an existing one stays.
        ''' </summary>
        Protected Overrides Sub CleanUpAfterException()
            If _createdOutputLayer AndAlso _outputFeatureLayer IsNot Nothing Then
                _outputFeatureLayer.Map?.RemoveLayer(_outputFeatureLayer)
                _outputFeatureLayer = Nothing
                _createdOutputLayer = False
            End If
        End Sub

        Private Async Function CreateOutputFeatureLayerAsync() As Task(Of FeatureLayer)
            Dim outputName = FeatureClassHelper.FeatureClassHelper.GetValidFeatureClassName(_outputName, False)
            Dim createFeatureclass As New ToolboxManager.CreateFeatureclass(_outputLocation, outputName, OutputGeometry.GeometryGeometry, SpatialReference)
            Try
                Await New ToolboxManager(createFeatureclass, Nothing, Nothing, GPExecuteToolFlags.None).ExecuteAsync()
            Catch ex As ApplicationException
                Throw New ApplicationException(String.Format(My.Resources.LaCréationDeLaCouche0ÀLEmplacementSuivant1NAPasFonctionné, outputName, _outputLocation) & vbNewLine & ex.Message)
            End Try
            Dim layer = LayerFactory.Instance.CreateLayer(New Uri(IO.Path.Combine(_outputLocation, outputName)), Map)
            Return DirectCast(layer, FeatureLayer)
        End Function

    End Class
End Namespace
