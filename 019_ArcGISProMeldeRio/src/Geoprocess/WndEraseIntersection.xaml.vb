Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Geoprocess
''' <summary>
''' Erasing of the intersection: a layer of the map, and a polygon layer whose polygons are cut out
''' of its features, into a new layer.
''' </summary>
Public Class WndEraseIntersection
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        cboInput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny)
        cboErase.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPolygon)
        If cboInput.SelectedItem Is Nothing Then cboInput.SelectedIndex = 0
        If cboErase.SelectedItem Is Nothing Then cboErase.SelectedItem = cboErase.Items.Cast(Of FeatureLayer).FirstOrDefault(Function(l) l IsNot cboInput.SelectedItem)
        If txtOutputLocation.Text = "" Then txtOutputLocation.Text = DefaultOutputLocation()
        If txtOutputName.Text = "" AndAlso cboInput.SelectedItem IsNot Nothing Then txtOutputName.Text = CType(cboInput.SelectedItem, FeatureLayer).Name & "_Efface"
        Return Task.CompletedTask
    End Function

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
            If input Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezChoisirUneCouchePourEffectuerLeTraitement)
            IsEnabled = False
            Dim erasing As New EraseIntersection(input, TryCast(cboErase.SelectedItem, FeatureLayer), txtOutputName.Text, txtOutputLocation.Text, chkSelection.IsChecked = True, Me)
            Await erasing.Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
