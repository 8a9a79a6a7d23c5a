Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Geoprocess
''' <summary>
''' ZM to 2D: the map's layers with Z or M values; the chosen one is written without them into a
''' new layer, its Z or M value kept in the fields named (none when left empty).
''' </summary>
Public Class WndConversionZM
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        cboInput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny).
            Where(Function(l) l.GetFeatureClass().GetDefinition().HasZ() OrElse l.GetFeatureClass().GetDefinition().HasM()).ToList()
        If cboInput.SelectedItem Is Nothing Then cboInput.SelectedIndex = 0
        If txtOutputLocation.Text = "" Then txtOutputLocation.Text = DefaultOutputLocation()
        If txtOutputName.Text = "" AndAlso cboInput.SelectedItem IsNot Nothing Then txtOutputName.Text = CType(cboInput.SelectedItem, FeatureLayer).Name & "_2D"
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
            If input Is Nothing Then Throw New ApplicationException(My.Resources.AucuneCoucheZMDétectéeDansCetteCarte)
            IsEnabled = False
            Dim conversion As New ConversionZM(input, txtZField.Text, txtMField.Text, txtOutputName.Text, txtOutputLocation.Text, chkSelection.IsChecked = True, Me)
            Await conversion.Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
