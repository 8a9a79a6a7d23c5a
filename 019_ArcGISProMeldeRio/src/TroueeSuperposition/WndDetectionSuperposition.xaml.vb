Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace TroueeSuperposition
''' <summary>
''' Overlap detection: the overlapping polygons of a layer, their common areas written into a
''' polygon layer of the map, the pairs listed in the output window and, when asked, selected.
''' </summary>
Public Class WndDetectionSuperposition
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        Dim polygons = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPolygon)
        cboInput.ItemsSource = polygons
        cboOutput.ItemsSource = polygons
        If cboInput.SelectedItem Is Nothing Then cboInput.SelectedIndex = 0
        Return Task.CompletedTask
    End Function

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>Runs the job with the window's choices; the overlaps found are shown in the output window.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            Dim input = TryCast(cboInput.SelectedItem, FeatureLayer)
            Dim output = TryCast(cboOutput.SelectedItem, FeatureLayer)
            If input Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezChoisirUneCouchePourEffectuerLeTraitement)
            If output Is Nothing OrElse output Is input Then Throw New ApplicationException(My.Resources.VousDevezSélectionnerUneCoucheDeSuperposition)
            IsEnabled = False
            Dim detection As New DetectionSuperpositionTask(input, output, chkSelection.IsChecked = True, Me)
            Await detection.Execute()
            If chkSelectOverlaps.IsChecked = True AndAlso detection.OverlappingObjectIDs.Count > 0 Then
                Await QueuedTask.Run(Sub() input.Select(New QueryFilter With {.ObjectIDs = detection.OverlappingObjectIDs.ToList()}))
            End If
            Dim results As New WndDetectionSuperpOutput(If(detection.Messages.Count = 0, New List(Of String) From {My.Resources.OpérationTerminée}, detection.Messages)) With {.Owner = Me, .Title = Title}
            results.Show()
        End Function)
    End Function

End Class
End Namespace
