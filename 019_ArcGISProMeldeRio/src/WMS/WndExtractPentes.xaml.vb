Imports System.Windows
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace WMS
''' <summary>
''' Steep slopes: the numeric slope classes of the LIDAR service over the view's extent (zoomed in to
''' 1:100 000 at least), as polygons of each class (gridcode) in a new layer "Pentes_fortes" of the
''' geodatabase.
''' </summary>
Public Class WndExtractPentes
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

    ''' <summary>The largest scale (1:100 000) the slopes are extracted at.</summary>
    Public Const MAX_SCALE As Double = 100000

    ''' <summary>The output geodatabase must be given and exist.</summary>
    Friend Shared Sub ValidateOutputLocation(location As String)
        If String.IsNullOrWhiteSpace(location) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLEmplacementDeLaCoucheRésultat)
        If Not IO.Directory.Exists(location) Then Throw New ApplicationException(My.Resources.LEmplacementDesRésultatsNExistePasChoisirUnAutreEmplacement)
    End Sub

    ''' <summary>Runs the extraction with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            If MapView.Active.Camera.Scale > MAX_SCALE Then Throw New ApplicationException(My.Resources.VeuillezZoomerEnDessousDe1100000PourPouvoirExtraireLesPentes)
            ValidateOutputLocation(txtOutputLocation.Text)
            IsEnabled = False
            Await WmsManager.ExtractToLayerAsync(WmsManager.PentesNumeriques(), MapView.Active.Extent, Nothing, txtOutputLocation.Text, FeatureClassHelper.FeatureClassHelper.GetValidFeatureClassName(My.Resources.Pentes_fortes, True))
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
