Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports ArcGISPro_MeldeRio.Processing

Namespace GSFNAV.Android
''' <summary>
''' Imports the features of a handheld .geogsf file (its "features" table: layer name, spatial
''' reference, geometry type, geometry as JSON, and the attributes) into a new layer of a
''' geodatabase or into an existing layer.
''' </summary>
Public Class ImportAndroidTask
    Inherits CreateOrUpdateFeatureLayerProcessingTask

    Protected ReadOnly TaskParameters As ImportAndroidTaskParameters

    ''' <summary>The file's features table, read before the output is made.</summary>
    Private _features As DataTable

    Public Sub New(taskParameters As ImportAndroidTaskParameters, outputName As String, geodatabasePath As String, callerWindow As Window)
        MyBase.New(outputName, geodatabasePath, callerWindow)
        Me.TaskParameters = taskParameters
    End Sub

    Public Sub New(taskParameters As ImportAndroidTaskParameters, outputFeatureLayerReference As FeatureLayer, callerWindow As Window)
        MyBase.New(outputFeatureLayerReference, callerWindow)
        Me.TaskParameters = taskParameters
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.ImporterCoucheGSFNAVAndroid
        End Get
    End Property

    Protected Overrides ReadOnly Property OutputGeometry As Geometry.Geometry
        Get
            Return If(OutputFeatureLayer IsNot Nothing, MyBase.OutputGeometry, New Geometry.Geometry(AndroidGeogsfManager.GetGeometryType(_features)))
        End Get
    End Property

    Protected Overrides ReadOnly Property SpatialReference As SpatialReference
        Get
            Return SpatialReferenceBuilder.CreateSpatialReference(CInt(_features.Rows(0)("valvobex_prj_wkid")))
        End Get
    End Property

    Protected Overrides ReadOnly Property FieldsToCreate As List(Of FeatureClassFieldPairing)
        Get
            Return AndroidGeogsfManager.GetFields(_features).ToList()
        End Get
    End Property

    ''' <summary>The file must be a handheld layer file holding at least one feature.</summary>
    Protected Overrides Async Function Initialize() As Task
        If Not AndroidGeogsfManager.IsGeogsfFromAndroid(TaskParameters.GeoValvobexPath) Then Throw New ApplicationException(My.Resources.FormatGeogsfInvalide & vbNewLine & TaskParameters.GeoValvobexPath)
        _features = Await AndroidGeogsfManager.GetDataTable(TaskParameters.GeoValvobexPath)
        If _features.Rows.Count = 0 Then Throw New ApplicationException(My.Resources.LeFichierGeogsfEstInvalide & vbNewLine & TaskParameters.GeoValvobexPath)
        Await MyBase.Initialize()
    End Function

    Protected Overrides Sub CleanUpAfterException()
        MyBase.CleanUpAfterException()
    End Sub

    Protected Overrides Function BuildListOfOutputFeatures() As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        Dim shapeField = OutputFeatureClass.GetDefinition().GetShapeField()
        Dim fields = FeatureClassHelper.FeatureClassHelper.GetFieldsToWrite(ValidatedFields, OutputFeatureLayer)
        Dim outputSpatialReference = OutputFeatureLayer.GetSpatialReference()
        Dim features As New ConcurrentQueue(Of Dictionary(Of String, Object))
        TaskProgress.MaxNumberOfSteps = _features.Rows.Count
        For Each row As DataRow In _features.Rows
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
            TaskProgress.PerformStep()
            Dim attributes As New Dictionary(Of String, Object)
            For Each field In fields
                If Not _features.Columns.Contains(field.InputFieldName) Then Continue For
                attributes(field.OutputFieldName) = If(IsDBNull(row(field.InputFieldName)), Nothing, row(field.InputFieldName))
            Next
            Dim shape = GeometryEngine.Instance.ImportFromJSON(JsonImportFlags.JsonImportDefaults, CStr(row("valvobex_geometry_json")))
            If outputSpatialReference IsNot Nothing AndAlso shape.SpatialReference IsNot Nothing AndAlso shape.SpatialReference.Wkid <> outputSpatialReference.Wkid Then
                shape = GeometryEngine.Instance.Project(shape, outputSpatialReference)
            End If
            attributes(shapeField) = shape
            features.Enqueue(attributes)
        Next
        Return Task.FromResult(features)
    End Function

End Class
End Namespace
