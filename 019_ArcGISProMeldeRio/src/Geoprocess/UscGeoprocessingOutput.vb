Imports System.Windows
Imports System.Windows.Controls
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing

Namespace Geoprocess
''' <summary>
''' Choice of where a tool writes its features: a new layer (named in the box) or one of the active
''' map's layers of the tool's geometry that Filter accepts.
''' </summary>
Public Class UscGeoprocessingOutput
    Inherits UserControl

    Public ReadOnly Property LblLayer As New Label() With {.Content = My.Resources.Couche}
    Private ReadOnly _outputs As New ComboBox() With {.DisplayMemberPath = "HeaderWithName", .MinWidth = 200}
    Private ReadOnly _newLayerName As New TextBox() With {.MinWidth = 200}
    Private ReadOnly _newLayer As New ProcessingOutputNewLayer("")

    ''' <summary>Which of the map's feature layers may receive the features; all when Nothing.</summary>
    Public Property Filter As Func(Of FeatureLayer, Boolean)

    ''' <summary>Geometry of the features the tool writes (that of a new layer).</summary>
    Public Property EsriGeometry As esriGeometryType = esriGeometryType.esriGeometryAny

    Public Sub New()
        Dim panel As New StackPanel()
        panel.Children.Add(LblLayer)
        panel.Children.Add(_outputs)
        panel.Children.Add(_newLayerName)
        Content = panel
        AddHandler _outputs.SelectionChanged, Sub() _newLayerName.Visibility = If(SelectedProcessingOutput Is _newLayer, Visibility.Visible, Visibility.Collapsed)
        AddHandler _newLayerName.TextChanged, Sub() _newLayer.LayerName = _newLayerName.Text
    End Sub

    Public ReadOnly Property SelectedProcessingOutput As Object
        Get
            Return _outputs.SelectedItem
        End Get
    End Property

    ''' <summary>Lists the new layer (named newLayerName) and the accepted layers of the active map; the choice stays on the same layer when it is still there.</summary>
    Public Async Function ReloadLayers(newLayerName As String) As Task
        Dim previous = TryCast(SelectedProcessingOutput, ProcessingOutputExistingLayer)?.FeatureLayer
        Dim layers = Await QueuedTask.Run(Function() MapLayerManager.GetMapFeatureLayers(EsriGeometry).Where(Function(l) Filter Is Nothing OrElse Filter(l)).ToList())
        _newLayerName.Text = newLayerName
        Dim outputs As New List(Of ProcessingOutput) From {_newLayer}
        outputs.AddRange(layers.Select(Function(l) New ProcessingOutputExistingLayer(l)))
        _outputs.ItemsSource = outputs
        _outputs.SelectedItem = If(outputs.OfType(Of ProcessingOutputExistingLayer).FirstOrDefault(Function(o) o.FeatureLayer Is previous), CType(_newLayer, ProcessingOutput))
    End Function

    Public Sub Validate()
        If SelectedProcessingOutput Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSélectionnerUneCoucheQuiSeraMiseajour)
        If SelectedProcessingOutput Is _newLayer AndAlso String.IsNullOrWhiteSpace(_newLayer.LayerName) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaNouvelleCouche)
    End Sub

End Class
End Namespace
