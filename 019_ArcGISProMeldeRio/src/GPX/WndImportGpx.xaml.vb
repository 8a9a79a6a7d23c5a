Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FileHelper
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace GPX
''' <summary>
''' GPX import: the tracks or waypoints of GPX files written as points, lines or polygons (the
''' geometry of the chosen layer) into a layer of the map, with their name, comment, symbol and time.
''' </summary>
Public Class WndImportGpx
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        ' Every feature layer of the map is listed, then only point, polyline and polygon layers
        ' are kept, as the import writes one of these three geometries.
        cboOutput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny).
            Where(Function(l) l.ShapeType = esriGeometryType.esriGeometryPoint OrElse l.ShapeType = esriGeometryType.esriGeometryPolyline OrElse l.ShapeType = esriGeometryType.esriGeometryPolygon).ToList()
        ' With no layer chosen yet, the first one of the reloaded list is picked.
        If cboOutput.SelectedItem Is Nothing Then cboOutput.SelectedIndex = 0
        Return Task.CompletedTask
    End Function

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        ' The dialog may return several .gpx paths; a path already in the list is skipped, so each
        ' file is imported once.
        For Each path In BrowserDialogs.BrowserDialogs.GetGenericLoadFileDialog(My.Resources.SélectionnerGPX, New List(Of String) From {".gpx"}, "", Title, True)
            If Not lstFiles.Items.Contains(path) Then lstFiles.Items.Add(path)
        Next
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click
        If lstFiles.SelectedItem IsNot Nothing Then lstFiles.Items.Remove(lstFiles.SelectedItem)
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>
    ''' The buttons are read in this order and the first checked one wins; with none of the three
    ''' checked, the type is File.
    ''' </summary>
    Private Function ImportType() As GpxImportTask.GpxImportType
        If radActiveTrack.IsChecked = True Then Return GpxImportTask.GpxImportType.ActiveTrack
        If radTrack.IsChecked = True Then Return GpxImportTask.GpxImportType.Track
        If radWaypoint.IsChecked = True Then Return GpxImportTask.GpxImportType.Waypoint
        Return GpxImportTask.GpxImportType.File
    End Function

    ''' <summary>Runs the import with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            Dim output = TryCast(cboOutput.SelectedItem, FeatureLayer)
            ' Both checks run before the window is disabled or any task starts, so a missing file
            ' or layer is reported with nothing written.
            If lstFiles.Items.Count = 0 Then Throw New ApplicationException(My.Resources.VousDevezSélectionnerAuMoinsUnFichierÀImporter)
            If output Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezChoisirUneCouchePourEffectuerLeTraitement)
            ' Each path becomes a DiskFile, whose GetPath hands the path back at once.
            Dim files = lstFiles.Items.Cast(Of String)().Select(Function(path) CType(New DiskFile(path), IFile)).ToList()
            ' The shape type is read from the layer's feature class, so points, lines or polygons
            ' are built to match the chosen layer.
            Dim geometryType = output.GetFeatureClass().GetDefinition().GetShapeType()
            IsEnabled = False
            ' An unchecked or indeterminate local time box gives False; the window is passed as
            ' the task's caller.
            Await New GpxImportTask(output, files, ImportType(), geometryType, chkLocalTime.IsChecked = True, Me).Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
