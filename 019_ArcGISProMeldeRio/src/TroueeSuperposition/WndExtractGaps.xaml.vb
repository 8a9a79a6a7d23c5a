Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace TroueeSuperposition
''' <summary>
''' Gap layer: the holes of a polygon layer's features, from a minimum area, into a new layer.
''' </summary>
Public Class WndExtractGaps
    Inherits WpfHelpers.LayerWindow

    ''' <summary>
    ''' Only the map's polygon layers are offered, and the first one is preselected if none is
    ''' chosen. The location and the name are filled only when empty, so the user's own entries
    ''' survive a reload.
    ''' </summary>
    Protected Overrides Function ReloadLayers() As Task
        cboInput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPolygon)
        If cboInput.SelectedItem Is Nothing Then cboInput.SelectedIndex = 0
        If txtOutputLocation.Text = "" Then txtOutputLocation.Text = DefaultOutputLocation()
        ' The default name is built from the input layer's name; for a layer "Lots" it is
        ' "Lots_Trouees".
        If txtOutputName.Text = "" AndAlso cboInput.SelectedItem IsNot Nothing Then txtOutputName.Text = CType(cboInput.SelectedItem, FeatureLayer).Name & "_Trouees"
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
            If input Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezAvoirAuMoinsUneCoucheDePolygonesDansLaCartePourUtiliserCetOutil)
            ' An empty box means 0, which keeps every hole. A negative value parses here but is
            ' refused by ExtractGaps.Validate.
            Dim minimumArea = If(txtMinArea.Text = "", 0, ParseNumber(txtMinArea))
            ' The window stays disabled while the job runs; RunJobAsync enables it again in its
            ' Finally block.
            IsEnabled = False
            Dim extraction As New ExtractGaps(input, minimumArea, txtOutputName.Text, txtOutputLocation.Text, chkSelection.IsChecked = True, Me)
            Await extraction.Execute()
            ' This line is reached only if Execute finished without throwing; failures and
            ' cancellation go through RunJobAsync's handlers instead.
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
