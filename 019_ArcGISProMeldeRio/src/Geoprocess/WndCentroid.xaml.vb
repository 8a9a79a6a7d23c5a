Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Geoprocess
''' <summary>
''' Centroids: a point for each polygon of a layer (its centroid, or a point always inside it),
''' written with the polygon's attributes into a point layer of the map.
''' </summary>
Public Class WndCentroid
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        cboInput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPolygon)
        cboOutput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPoint)
        If cboInput.SelectedItem Is Nothing Then cboInput.SelectedIndex = 0
        If cboOutput.SelectedItem Is Nothing Then cboOutput.SelectedIndex = 0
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
            If cboInput.SelectedItem Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSélectionnerAuMoinsUneCoucheÀTraiter)
            If cboOutput.SelectedItem Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaCoucheRésultat)
            IsEnabled = False
            Dim centroids As New Centroid(CType(cboInput.SelectedItem, FeatureLayer), chkInside.IsChecked = True, CType(cboOutput.SelectedItem, FeatureLayer), chkSelection.IsChecked = True, Me)
            Await centroids.Execute()
            If centroids.Errors.Count > 0 Then
                MessageBox.Show(Me, My.Resources.OpérationTerminée & vbNewLine & String.Join(", ", centroids.Errors), Title)
            Else
                MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
            End If
        End Function)
    End Function

End Class
End Namespace
