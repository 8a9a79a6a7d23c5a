Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Toolbox
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Garmin
''' <summary>
''' Garmin IMG map: the chosen point, line and polygon layers written as shapefiles, described in an
''' .mp file, and compiled into an .img file (named after the map) in the output folder.
''' </summary>
Public Class WndImgGarmin
    Inherits WpfHelpers.LayerWindow

    ''' <summary>
    ''' The list starts with a Nothing item, so each box offers an empty choice; RunAsync's TryCast
    ''' turns that choice into Nothing, and that geometry is then left out of the map.
    ''' </summary>
    Private Shared Sub Fill(box As Controls.ComboBox, type As esriGeometryType)
        Dim layers As New List(Of FeatureLayer) From {Nothing}
        layers.AddRange(MapLayerManager.GetMapFeatureLayers(type))
        box.ItemsSource = layers
    End Sub

    ''' <summary>
    ''' All three boxes are rebuilt each time, so their lists follow the layers currently in the
    ''' map.
    ''' </summary>
    Protected Overrides Function ReloadLayers() As Task
        Fill(cboPoints, esriGeometryType.esriGeometryPoint)
        Fill(cboLines, esriGeometryType.esriGeometryPolyline)
        Fill(cboPolygons, esriGeometryType.esriGeometryPolygon)
        Return Task.CompletedTask
    End Function

    Private Sub btnOutput_Click(sender As Object, e As RoutedEventArgs) Handles btnOutput.Click
        Dim folder = BrowserDialogs.BrowserDialogs.GetFolderDialog(My.Resources.SélectionnezLeDossierDExportationPourLesFichiersIMG, My.Resources.SélectionnezLeDossierDExportationPourLesFichiersIMG, txtOutput.Text)
        ' An empty result keeps the folder already in the box.
        If folder <> "" Then txtOutput.Text = folder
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
            Dim points = TryCast(cboPoints.SelectedItem, FeatureLayer)
            Dim lines = TryCast(cboLines.SelectedItem, FeatureLayer)
            Dim polygons = TryCast(cboPolygons.SelectedItem, FeatureLayer)
            ' Every check runs before the window is disabled. At least one layer, a map name and
            ' an existing output folder are required; the folder is never created here.
            If points Is Nothing AndAlso lines Is Nothing AndAlso polygons Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSélectionnerAuMoinsUneCoucheÀTraiter)
            If String.IsNullOrWhiteSpace(txtMapName.Text) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaCarte)
            If txtOutput.Text = "" OrElse Not IO.Directory.Exists(txtOutput.Text) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLemplacementDuRésultat)
            IsEnabled = False

            ' The shapefiles and the .mp file go into a fresh temporary folder; only the .img file
            ' is written to the output folder.
            Dim folder = FileHelper.File.CreateUniqueTempFolder()
            ' The order stays points, lines, polygons, with the unset ones dropped; for example,
            ' if only lines and polygons are chosen, chosen is {lines, polygons}.
            Dim chosen = {points, lines, polygons}.Where(Function(l) l IsNot Nothing).ToList()
            Dim result = Await New ToolboxManager(New ToolboxManager.FeatureClassToShapefile(chosen, folder), Nothing, Nothing, GPExecuteToolFlags.None).ExecuteAsync()
            ' Layers are paired with the tool's result paths by position, so this relies on
            ' result.Values coming back in the order the layers were passed; with {lines,
            ' polygons}, lines gets the first path.
            Dim shapefiles = chosen.Zip(result.Values, Function(layer, path) Tuple.Create(layer, path)).ToList()

            Dim mp As New MpFile(IO.Path.Combine(folder, "carte.mp"), txtMapName.Text, chkMarin.IsChecked = True)
            ' A layer that was not chosen has no pair, so ?. leaves that shapefile path as
            ' Nothing.
            mp.PointShapefilePath = shapefiles.FirstOrDefault(Function(s) s.Item1 Is points)?.Item2
            mp.PolylineShapefilePath = shapefiles.FirstOrDefault(Function(s) s.Item1 Is lines)?.Item2
            mp.PolygonShapefilePath = shapefiles.FirstOrDefault(Function(s) s.Item1 Is polygons)?.Item2
            mp.WriteFile()

            ' The file name is the map name made valid as a feature class name, with .img added.
            Dim imgPath = IO.Path.Combine(txtOutput.Text, FeatureClassHelper.FeatureClassHelper.GetValidFeatureClassName(txtMapName.Text, True) & ".img")
            ' The .mp file has already been written by WriteFile, and the map ID and name are read
            ' back from the same MpFile object.
            Await New ImgFileCreateTask(imgPath, mp.Path, mp.MapID, mp.MapName, chkUseType.IsChecked = True, Me).Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
