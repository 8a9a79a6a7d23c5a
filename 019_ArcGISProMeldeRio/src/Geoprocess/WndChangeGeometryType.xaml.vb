Imports System.Windows
Imports System.Windows.Controls
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Geoprocess
''' <summary>
''' Geometry type conversion: the features of a layer written as the geometry type of another
''' layer of the map (points joined into lines or polygons, optionally grouped by a field and split
''' where two points are farther apart than a distance; lines and polygons into points or each other).
''' </summary>
Public Class WndChangeGeometryType
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        Dim layers = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny)
        cboInput.ItemsSource = layers
        cboOutput.ItemsSource = layers
        If cboInput.SelectedItem Is Nothing Then cboInput.SelectedIndex = 0
        Return Task.CompletedTask
    End Function

    ''' <summary>The grouping fields are those of the layer to convert, or none.</summary>
    Private Sub cboInput_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboInput.SelectionChanged
        cboGroupBy.ItemsSource = AttributeFieldChoices(TryCast(cboInput.SelectedItem, FeatureLayer))
        cboGroupBy.SelectedIndex = 0
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>Runs the job with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            Dim input = TryCast(cboInput.SelectedItem, FeatureLayer)
            Dim output = TryCast(cboOutput.SelectedItem, FeatureLayer)
            If input Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezChoisirUneCouchePourEffectuerLeTraitement)
            If output Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaCoucheRésultat)
            Dim maxDistance As Double
            If Not Double.TryParse(txtMaxDistance.Text, maxDistance) OrElse maxDistance < 0 Then Throw New ApplicationException(My.Resources.VousDevezEntrerUneDistanceMaximaleEntreLesPoints)
            Dim groupBy = If(String.IsNullOrEmpty(CStr(cboGroupBy.SelectedItem)), Nothing, CStr(cboGroupBy.SelectedItem))
            IsEnabled = False
            Dim conversion As New ChangeGeometryType(input, New Geometry.Geometry(output.ShapeType), output, chkSelection.IsChecked = True, Me, groupBy, maxDistance)
            Await conversion.Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
