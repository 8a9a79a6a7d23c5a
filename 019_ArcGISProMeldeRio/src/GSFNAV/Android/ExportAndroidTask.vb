' Builds an Android map package from a map and writes a project file that points at it.
' ExecuteProcessAsync runs everything on the QueuedTask thread: create a temporary file
' geodatabase and feature dataset, rename and copy the chosen layers into it, then rework the map
' in place. That rework repoints layers, prunes the others, adjusts labels and transparency, and
' can add template layers. The map is then packaged with CreateMobileMapPackage, its runtime
' geodatabase is extracted next to the project file as a .geo file, and that geodatabase's service
' capabilities are rewritten to allow editing and sync.
Imports System.ComponentModel
Imports System.IO
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Catalog
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports ArcGISPro_MeldeRio.FileHelper
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGISPro_MeldeRio.Toolbox
Imports System.IO.Compression
Imports System.Globalization

Namespace GSFNAV.Android
Public Class ExportAndroidTask
    Inherits ProcessingTask

    Private ReadOnly _layersToTransfer As IEnumerable(Of AndroidLayer)
    Private ReadOnly _useSelection As Boolean
    Private ReadOnly _outputExtent As Envelope
    Private ReadOnly _outputPathNav As String
    Private ReadOnly _skipGSFNAVLayers As Boolean
    ''' <summary>
    ''' The map is modified in place: layers are renamed, repointed to the temporary geodatabase,
    ''' reordered, and non-transferred layers and standalone tables are removed from it.
    ''' </summary>
    Private ReadOnly _map As Map
    Private ReadOnly _rasterFiles As IEnumerable(Of String)
    ''' <summary>
    ''' Derived from the project path by swapping only its extension, so a path ending in \site.nav
    ''' becomes \site.geo in the same folder.
    ''' </summary>
    Public ReadOnly Property _outputPathGeo As String
        Get
            Return System.IO.Path.ChangeExtension(_outputPathNav, ".geo")
        End Get
    End Property

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.CréerCarteAndroid
        End Get
    End Property

    Public Sub New(layersToTransfer As IEnumerable(Of AndroidLayer), useSelection As Boolean, outputExtent As Envelope, outputPathNav As String, callerWindow As System.Windows.Window, map As ArcGIS.Desktop.Mapping.Map, Optional _rasterFiles As IEnumerable(Of String) = Nothing, Optional skipAddingGSFNAVlayers As Boolean = False)
        MyBase.New(callerWindow)
        _layersToTransfer = layersToTransfer
        _useSelection = useSelection
        _outputExtent = outputExtent
        _outputPathNav = outputPathNav
        _skipGSFNAVLayers = skipAddingGSFNAVlayers
        _map = map
        Me._rasterFiles = _rasterFiles
    End Sub
    ''' <summary>
    ''' Rewrites the capabilities text inside the JSON ItemInfo column of GDB_ServiceItems in the
    ''' extracted SQLite runtime geodatabase. A row changes only if its ItemInfo contains exactly
    ''' "capabilities":"Query", which becomes
    ''' "capabilities":"Create,Delete,Query,Update,Editing,Sync". Other rows are left untouched.
    ''' </summary>
    Private Sub SetRuntimeGeodatabaseEditable(geoFile As String)
        'Exemple connectionString: "Data source=C:\Data\tempandroid.geodatabase"
        Using coreConnection As New System.Data.SQLite.SQLiteConnection($"Data source={geoFile}")
            coreConnection.Open()
            'Update GeoPackage property to make it editable
            Using cmd As New System.Data.SQLite.SQLiteCommand("UPDATE GDB_ServiceItems SET ItemInfo = REPLACE(ItemInfo, """"""capabilities"""":""""Query"""""", """"""capabilities"""":""""Create,Delete,Query,Update,Editing,Sync"""""");")
                cmd.Connection = coreConnection
                cmd.ExecuteNonQuery()
            End Using

            coreConnection.Close()
        End Using
    End Sub

    Protected Overrides Sub CleanUpAfterException()
    End Sub

    Protected Overrides Async Function ExecuteProcessAsync() As Task


        ' Map, layer and geodatabase calls in the Pro SDK must run on the QueuedTask worker
        ' thread, so the whole job is wrapped in one QueuedTask.Run.
        Await QueuedTask.Run(Async Function()
                                 Await ExecuteProcessQueuedTask()
                             End Function)


    End Function

    Private Async Function ExecuteProcessQueuedTask() As Task


        TaskProgress.SetIndeterminate()

        ' Create a temporary folder
        Dim tempPath As String = FileHelper.File.CreateUniqueTempFolder()

        ' Result geodatabase
        Dim featureDataset As FeatureDataset = Await CreateResultGDBAsync(tempPath)

        'Clear the selection if the user request to add all features
        If Not _useSelection Then _map.ClearSelection()


        Dim datasetName As String = featureDataset.GetName()
        Dim gdbPath As String

        ' Production of arrays of source and destination paths
        Using geodatabase As Geodatabase = featureDataset.GetDatastore
            gdbPath = geodatabase.GetPath.LocalPath
        End Using

        ' Destination for all copies, for example <temp>\TempAndroid.gdb\TempDataset, so copied
        ' feature classes land inside the feature dataset.
        Dim gdbFullPath As String = Path.GetFullPath(Path.Combine(gdbPath, datasetName))


        ' The token source is optional; when it is Nothing the ?. skips the cancellation check
        ' entirely.
        TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()

        TaskProgress.Status = My.Resources.TransfertDesCouchesDansLaGDBTemporaire


        For Each androidLayer As AndroidLayer In _layersToTransfer
            ' Renaming happens before the copy because the copied feature class takes the layer
            ' name, and CreateAndroidProjectAsync later opens each copy with
            ' OpenDataset(layer.Name).
            Dim validnewName As String = FeatureClassHelper.FeatureClassHelper.GetValidFeatureClassName(androidLayer.FeatureLayer.Name, True)

            'The name has to be valid (feature selection does not works with features having invalid characters)
            androidLayer.FeatureLayer.SetName(validnewName)
            androidLayer.Name = validnewName
        Next

        ' Transfert layers in the temp GDB

        '^The name must match the visible name in the layer when searching for features
        Await CopyLayersToGDBAsync(_layersToTransfer, gdbFullPath)

        ' Plain non editable layer

        Dim nonEditableLayers As List(Of String) = _layersToTransfer.Where(Function(androidLayer) Not androidLayer.IsEditable).
                                                    Select(Function(item) item.FeatureLayer.GetTable().GetName()).ToList()


        TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()

        TaskProgress.Status = My.Resources.CréationDuProjetAndroid

        Await CreateAndroidProjectAsync(_layersToTransfer, featureDataset, gdbFullPath, tempPath)

        ' Only the file name of the .geo is stored, so the project file relies on the geodatabase
        ' sitting in the same folder, which the extraction step guarantees.
        Dim currentProject As New ProjectFile With {
            .geodatabase = System.IO.Path.GetFileName(_outputPathGeo),
            .nonEditableLayers = nonEditableLayers
        }
        ' Written in XMin, YMin, XMax, YMax order from the caller's extent, which differs from the
        ' full map extent used for the package itself.
        currentProject.extent = {_outputExtent.XMin, _outputExtent.YMin, _outputExtent.XMax, _outputExtent.YMax}.ToList
        Android.WriteProjectFile(_outputPathNav, currentProject)

    End Function


    ''' <summary>
    ''' Creation of android project file
    ''' </summary>
    ''' <param name="layersToTransfer"></param>
    ''' <param name="featureDataset"></param>
    ''' <param name="gdbFullPath"></param>
    ''' <param name="tempOutput"></param>
    ''' <returns></returns>
    Private Async Function CreateAndroidProjectAsync(layersToTransfer As List(Of AndroidLayer),
                                                     featureDataset As FeatureDataset,
                                                     gdbFullPath As String,
                                                     tempOutput As String) As Task
        ' Each transferred layer is switched to its copy in the feature dataset and has its
        ' definition queries removed, so every copied feature is visible. Each is moved to index
        ' 0, so the last one processed ends up on top.
        For Each androidLayer As AndroidLayer In layersToTransfer
            Dim layer As FeatureLayer = androidLayer.FeatureLayer

            Dim featureClass As FeatureClass = featureDataset.OpenDataset(Of FeatureClass)(layer.Name)
            'Apply the dataset from the gdb
            layer.ReplaceDataSource(featureClass)
            layer.RemoveAllDefinitionQueries()  'Some IDs where not displayed for unknown reasons whereas they were avaiable in the original ESRI android project
            'Move all FeatureLayer at top
            _map.MoveLayer(layer, 0)
        Next

        'Android locator download the label class from the text only. It forget each option from the label class if it's using a star
        'We force the label expression based on the existing options from the label class,

        'Remove Non editable layers and the "non available layers for android building
        Dim layersToMove As New List(Of Layer)
        ' Layers are matched to transferred ones by name only. A match is cast to FeatureLayer,
        ' which throws if a non-feature layer shares that name. Non-matching layers are collected
        ' and removed after the scan finishes.
        For Each layer As Layer In _map.GetLayersAsFlattenedList()

            'Remove the layer from here, otherwise android ebd will contains their synbology and the project file will prevent us to acces properly the availability of layer (.SetVisibityExtent) by nulifiyng the visibility from a specific zoom
            If layersToTransfer.Any(Function(x) x.FeatureLayer.Name = layer.Name) Then
                Dim featureLayer As FeatureLayer = DirectCast(layer, FeatureLayer)

                If featureLayer.IsLabelVisible Then
                    For Each labelClass As LabelClass In featureLayer.LabelClasses
                        ' The conversion takes the whole layer and is invoked once per label
                        ' class, so a layer with three label classes is converted three times.
                        Await FeatureClassHelper.FeatureClassHelper.ConvertLabelExpressionAsync(featureLayer)
                    Next
                End If

                _map.MoveLayer(layer, 0)
            Else
                layersToMove.Add(layer)
            End If
        Next

        'Remove layers
        For Each layer As Layer In layersToMove
            _map.RemoveLayer(layer)
        Next

        'Remove StandaloneTable
        For Each table As StandaloneTable In _map.GetStandaloneTablesAsFlattenedList()
            If TypeOf table IsNot StandaloneTable Then
                Continue For
            End If
            _map.RemoveStandaloneTable(table)
        Next

        'Apply  transparency if defined
        For Each layer As AndroidLayer In layersToTransfer
            ' Only layers with some transparency and a simple renderer are changed. Transparency
            ' is applied by lowering the symbol colour's alpha instead, for example Transparency
            ' 30 gives Alpha 70.
            If layer.FeatureLayer.Transparency = 0 OrElse TypeOf layer.FeatureLayer.GetRenderer IsNot CIMSimpleRenderer Then
                Continue For
            End If
            Dim renderer As CIMSimpleRenderer = layer.FeatureLayer.GetRenderer
            Dim color As CIMColor = renderer.Symbol.Symbol.GetColor
            color.Alpha = 100 - layer.FeatureLayer.Transparency
            renderer.Symbol.Symbol.SetColor(color)
            layer.FeatureLayer.SetRenderer(renderer)
        Next

        ' Template layers are added after pruning, so they are not removed and appear above the
        ' transferred layers in the package.
        If _skipGSFNAVLayers = False Then
            Await TransferGSFNAVLayersToGDBAsync(featureDataset, gdbFullPath)
        End If


        Dim mapName As String = _map.Name
        Dim outputPath As String = "temp.mmpk"
        Dim OUTPUT_FILE As String = Path.GetFileName(_outputPathNav)
        Dim outputFile As String = Path.GetFullPath(Path.Combine(tempOutput, outputPath))

        ' Computed after pruning and template insertion, so it covers only the layers that remain
        ' in the map.
        Dim currentMapExtent As Envelope = _map.CalculateFullExtent()

        'Envelope for the extent where the mobile map will work.
        Dim extent As String = currentMapExtent.XMin.ToString(CultureInfo.InvariantCulture) & " " & currentMapExtent.YMin.ToString(CultureInfo.InvariantCulture) & " " & currentMapExtent.XMax.ToString(CultureInfo.InvariantCulture) & " " & currentMapExtent.YMax.ToString(CultureInfo.InvariantCulture)


        ' Positional CreateMobileMapPackage arguments: the map by name, the temporary .mmpk, the
        ' extent string, and the project file name as the package title. The other text values are
        ' fixed literals.
        Dim theArgs As IReadOnlyList(Of String) = Geoprocessing.MakeValueArray(mapName,
                                                                               outputFile,
                                                                               "",
                                                                               "",
                                                                               extent,
                                                                               "SELECT",
                                                                               OUTPUT_FILE,
                                                                               "Summary",
                                                                               "Description",
                                                                               "Tag",
                                                                               "Credits",
                                                                               "",
                                                                               "ANONYMOUS_USE")

        Dim toolName As String = "management.CreateMobileMapPackage"

        Dim environments As IReadOnlyList(Of KeyValuePair(Of String, String)) = Geoprocessing.MakeEnvironmentArray()

#Disable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed
        ' Opens the tool's dialog pre-filled with the same arguments without waiting for it; the
        ' package is produced by the ExecuteToolAsync call that follows.
        Geoprocessing.OpenToolDialog(toolName, theArgs)
#Enable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed

        Dim result As IGPResult = Await Geoprocessing.ExecuteToolAsync(toolName, theArgs, environments, CancelableProgressor.None, GPExecuteToolFlags.AddToHistory)

        ' On failure every geoprocessing error message is joined with line breaks under the
        ' resource heading.
        If result.IsFailed Then Throw New ApplicationException(My.Resources.ÉchecDuGeoprocessing & vbCrLf & vbCrLf & String.Join(vbCrLf, result.ErrorMessages.Select(Function(message) message.Text)))

        'rename the mmpk to zip
        Dim zipFileName As String = System.IO.Path.GetFileNameWithoutExtension(outputFile) & ".zip"

        ' RenameFile takes a bare new name, not a path, so the full zip path is rebuilt on the
        ' next line from the original directory.
        FileIO.FileSystem.RenameFile(outputFile, zipFileName)

        Dim zipFullPath As String = Path.Combine(Path.GetDirectoryName(outputFile), zipFileName)
        ' Same path as _outputPathGeo, built from directory, base name and ".geo".
        Dim geoFullPath As String = Path.Combine(Path.GetDirectoryName(_outputPathNav),
                                                         Path.GetFileNameWithoutExtension(_outputPathNav) & ".geo")
        ' The renamed package is opened as a zip archive. Each entry whose full name contains the
        ' geodatabase name is extracted over the .geo file with overwrite, so if several match,
        ' the last one wins.
        Using archive As ZipArchive = ZipFile.OpenRead(zipFullPath)
            For Each entry As ZipArchiveEntry In archive.Entries
                If entry.FullName.Contains("tempandroid.geodatabase") = True Then entry.ExtractToFile(geoFullPath, True)
            Next
        End Using

        ' Must run after extraction, since it edits the extracted .geo file rather than the one
        ' inside the package.
        SetRuntimeGeodatabaseEditable(geoFullPath)

    End Function

    ''' <summary>
    '''  Creates the temporary result geodatabase and its feature dataset.
    ''' </summary>
    ''' <param name="tempPath">The temp path.</param>
    Private Async Function CreateResultGDBAsync(tempPath As String) As Task(Of FeatureDataset)
        ' Creation of result geodatabase

        Dim tempPathLocal As String = tempPath
        ' The runtime geodatabase inside the package is looked up later by the text
        ' "tempandroid.geodatabase", which is tied to this name.
        Dim fileName As String = "TempAndroid.gdb"
        Dim version As String = "Current"

        Dim outputTokenSource As New Threading.CancellationTokenSource

        Dim createFileGdb = New ToolboxManager.CreateFileGDB(tempPathLocal, fileName, version)

        Dim createFileGDBManager As New ToolboxManager(createFileGdb, Nothing, outputTokenSource.Token, GPExecuteToolFlags.AddOutputsToMap Or GPExecuteToolFlags.RefreshProjectItems)

        Await createFileGDBManager.ExecuteAsync()

        Dim outputFileGeoDatabase As String = System.IO.Path.Combine(tempPathLocal, fileName)

        ' The geodatabase handle is opened before the feature dataset exists; the dataset is
        ' opened through it only after the second tool completes.
        Dim outputSaveGDB As New Geodatabase(New FileGeodatabaseConnectionPath(New Uri(outputFileGeoDatabase)))

        Dim dataSetName As String = "TempDataset"

        ' The feature dataset takes the map's spatial reference, so copied layers are stored in
        ' the map's coordinate system.
        Dim outputSpatialReference = Me._map.SpatialReference

        Dim createFeatureDatasetParameters As New ToolboxManager.CreateFeatureDataset(outputFileGeoDatabase, dataSetName, outputSpatialReference)

        Dim CreateFeatureDatasetManager As New ToolboxManager(createFeatureDatasetParameters, Nothing, Nothing, GPExecuteToolFlags.AddOutputsToMap Or GPExecuteToolFlags.RefreshProjectItems)

        Await CreateFeatureDatasetManager.ExecuteAsync()

        'Add the design result feature dataset to be able to add files to it.
        Dim resultFeatureDataset As FeatureDataset = outputSaveGDB.OpenDataset(Of FeatureDataset)(dataSetName)

        ' The caller derives both the geodatabase path and the dataset name from this returned
        ' dataset.
        Return resultFeatureDataset

    End Function

    Private Async Function CopyLayersToGDBAsync(layers As List(Of AndroidLayer), gdbFullPath As String) As Task
        ' Copy the layers in their gdb

        For Each layer As AndroidLayer In layers
            ' Positional environment settings: two entries set to True and two to "Disabled", all
            ' others left at their defaults. Which environment each position maps to is fixed by
            ' MakeEnvironmentArray's parameter order.
            Dim envArguments As IReadOnlyList(Of KeyValuePair(Of String, String)) = Geoprocessing.MakeEnvironmentArray(
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                Nothing, True, Nothing, True, Nothing, Nothing, Nothing, Nothing, "Disabled", Nothing,
                Nothing, Nothing, Nothing, "Disabled")


            ' One FeatureClassToGeodatabase run per layer, using the layer itself as input so its
            ' selection and renamed name carry over.
            Dim source As New ToolboxManager.FeatureClassToGeodatabase(layer.FeatureLayer, gdbFullPath)

            Dim featureClassToGeodatabaseManager As New ToolboxManager(source, envArguments, Nothing, GPExecuteToolFlags.AddOutputsToMap Or GPExecuteToolFlags.RefreshProjectItems)


            Await featureClassToGeodatabaseManager.ExecuteAsync()
        Next
    End Function

    Private Async Function TransferGSFNAVLayersToGDBAsync(featureDataset As FeatureDataset, gdbFullPath As String) As Task
        Dim layerNames As New List(Of String)

        ' Only the feature class names are read from the template geodatabase. Any failure to open
        ' or read it is replaced by an ApplicationException with the missing-template message,
        ' discarding the original exception.
        Try

            Using outputSaveGDB As New Geodatabase(New FileGeodatabaseConnectionPath(New Uri(Android.TemplateGdbPath)))

                Dim outputGDBDefinitions As IReadOnlyList(Of TableDefinition) = outputSaveGDB.GetDefinitions(Of FeatureClassDefinition)()

                For Each layerDefinition As TableDefinition In outputGDBDefinitions

                    layerNames.Add(layerDefinition.GetName())

                Next
            End Using

        Catch

            Throw New ApplicationException(My.Resources.GéodatabaseModèleManquante)

        End Try

        For Each layerName As String In layerNames

            ' Each template feature class is addressed by name directly under the template
            ' geodatabase path and copied into the temporary feature dataset.
            Dim MODELTOOL_SOURCE_FULLPATH As String = Path.GetFullPath(Path.Combine(Android.TemplateGdbPath, layerName))

            Dim source As New ToolboxManager.FeatureClassToGeodatabase(MODELTOOL_SOURCE_FULLPATH, gdbFullPath)
            Dim featureClassToGeodatabaseManager As New ToolboxManager(source, Nothing, Nothing, GPExecuteToolFlags.AddOutputsToMap Or GPExecuteToolFlags.RefreshProjectItems)

            Await featureClassToGeodatabaseManager.ExecuteAsync()

            'Add the layer file of the template layer
            Dim layerfilePath As String = Path.GetFullPath(Path.Combine(Android.LyrFilesPath, layerName & ".lyrx"))
            Dim layerUri As Uri = New Uri(layerfilePath)
            ' The layer is inserted at index 0 with its symbology from the layer file, then
            ' repointed to the copy so the package uses the temporary geodatabase's data.
            Dim resultLayer As FeatureLayer = DirectCast(LayerFactory.Instance.CreateLayer(layerUri, _map, 0, layerName), FeatureLayer)

            Dim resultFC As FeatureClass = featureDataset.OpenDataset(Of FeatureClass)(layerName)
            ''Apply the dataset from the gdb
            resultLayer.ReplaceDataSource(resultFC)
        Next
    End Function

End Class
End Namespace
