Imports System.Windows
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace WMS
''' <summary>
''' Canopy height: the canopy height model of the LIDAR service over the view's extent, from the
''' minimum height up, as polygons of each height (gridcode) in a new layer "Hauteur_canopee" of the
''' geodatabase.
''' </summary>
Public Class WndExtractCanopy
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        If txtOutputLocation.Text = "" Then txtOutputLocation.Text = DefaultOutputLocation()
        Return Task.CompletedTask
    End Function

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>Runs the extraction with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            If String.IsNullOrWhiteSpace(txtMinHeight.Text) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLaHauteurMinimale)
            Dim minimum = ParseNumber(txtMinHeight)
            WndExtractPentes.ValidateOutputLocation(txtOutputLocation.Text)
            IsEnabled = False
            Await WmsManager.ExtractToLayerAsync(WmsManager.HauteurCanopee(), MapView.Active.Extent, minimum, txtOutputLocation.Text, FeatureClassHelper.FeatureClassHelper.GetValidFeatureClassName(My.Resources.Hauteur_Canopee, True))
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
