Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Geoprocess
''' <summary>
''' Generalization of vertices: a line or polygon layer of the map copied into a new layer with the
''' vertices removed that the maximum deviation allows.
''' </summary>
Public Class WndGeneralize
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        cboInput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny).
            Where(Function(l) l.ShapeType = esriGeometryType.esriGeometryPolyline OrElse l.ShapeType = esriGeometryType.esriGeometryPolygon).ToList()
        If cboInput.SelectedItem Is Nothing Then cboInput.SelectedIndex = 0
        If txtOutputLocation.Text = "" Then txtOutputLocation.Text = DefaultOutputLocation()
        If txtOutputName.Text = "" AndAlso cboInput.SelectedItem IsNot Nothing Then txtOutputName.Text = CType(cboInput.SelectedItem, FeatureLayer).Name & "_Generalise"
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
            Dim maxDeviation = ParseNumber(txtMaxDeviation)
            IsEnabled = False
            Dim generalization As New Generalize(input, maxDeviation, txtOutputName.Text, txtOutputLocation.Text, chkSelection.IsChecked = True, Me)
            Await generalization.Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
