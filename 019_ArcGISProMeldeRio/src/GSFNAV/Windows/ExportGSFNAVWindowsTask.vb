' Exports chosen ArcGIS Pro feature layers into a GSFNAV Windows project folder. A template mobile
' cache that matches the output spatial reference is copied into a unique temp folder. Next to it,
' a new SQLite file receives every feature of each exported layer, or only its selection, inside
' one transaction. An external MobileCacheExport executable then processes that folder. The result
' is copied to a folder named after the project, the template's .nav file is renamed, and the
' center of the output extent is saved as the last position; Finish reports the per-layer counts
' of skipped geometries.
Imports System.Diagnostics
Imports System.Threading
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FileHelper
Imports Newtonsoft.Json
Imports System.Data.SQLite
Imports ArcGISPro_MeldeRio.My.Resources
Imports System.Collections.Generic
Imports System.Reflection
Imports ArcGISPro_MeldeRio.Processing
Imports System.Windows

Namespace GSFNAV.Windows
    Public Class ExportGSFNAVWindowsTask
        Inherits ProcessingTask

        Protected Overrides ReadOnly Property TaskDisplayName As String
            Get
                Return Resources.ExportationDuProjetGSFNAVWindows
            End Get
        End Property

        ' Properties
        Private ReadOnly _outputPath As String
        Private ReadOnly _projectName As String
        Private ReadOnly _useSelection As Boolean
        ''' <summary>
        ''' Holds only the entries flagged IsExported; its count sets the number of progress steps,
        ''' one per layer.
        ''' </summary>
        Private ReadOnly _featureLayerEntries As List(Of GSFNAVWindowsLayerEntry)
        ''' <summary>
        ''' Not ReadOnly because Validate may replace it with the reference the user picks in the
        ''' dialog.
        ''' </summary>
        Private _outputSpatialReference As SpatialReference
        ''' <summary>
        ''' Only its center is used, projected if needed, as the position written to
        ''' LastPosi.valvobex.
        ''' </summary>
        Private ReadOnly _outputExtent As Envelope

        ' Result
        Private _invalidGeometries As New List(Of KeyValuePair(Of String, Integer))

        Public Sub New(featureLayerEntries As List(Of GSFNAVWindowsLayerEntry), outputPath As String, projectName As String, useSelection As Boolean, outputSpatialReference As SpatialReference, outputExtent As Envelope, callerWindow As Window)
            MyBase.New(callerWindow)

            ' Filtering here means the empty-list check in Validate counts only layers actually
            ' marked for export.
            Me._featureLayerEntries = featureLayerEntries.Where(Function(entry) entry.IsExported).ToList()
            Me._outputPath = outputPath
            Me._projectName = projectName
            Me._useSelection = useSelection
            Me._outputSpatialReference = outputSpatialReference
            Me._outputExtent = outputExtent

            ' Progress has two levels: one step per layer and one sub-step per feature, with the
            ' sub-step maximum reset for each layer.
            TaskProgress.IsMultiProgress = True
        End Sub

        Protected Overrides Sub Validate()
            ' The spatial reference is settled first: if its WKID is not among the accepted ones,
            ' the user must pick one, and closing the picker without confirming cancels the whole
            ' task.
            If Not GSFNAVWindows.IsSpatialReferenceValid(_outputSpatialReference.Wkid) Then
                MessageBox.Show(CallerWindow, Resources.VeuillezChoisirLaProjectionPourLeRésultat, TaskDisplayName, MessageBoxButton.OK, MessageBoxImage.Information)
                Dim wndSpatialReference As New WpfHelpers.WndSpatialReferencePicker(GSFNAVWindows.ValidWkids)
                If (wndSpatialReference.ShowDialog().GetValueOrDefault()) Then
                    _outputSpatialReference = wndSpatialReference.SelectedSpatialReference
                Else
                    Throw New OperationCanceledException()
                End If
            End If
            If _featureLayerEntries.Count = 0 Then Throw New ApplicationException(Resources.VousDevezSpécifierAuMoinsUneCoucheÀExporter)
            If _outputPath = "" Then Throw New ApplicationException(Resources.VousDevezSpécifierLemplacementDuRésultat)
            If Not IO.Directory.Exists(_outputPath) Then Throw New ApplicationException(Resources.ImpossibleDeTrouverLEmplacementDuRésultatSpécifié)
            ' Refuses an existing project folder; the final CreateDirectory and File.Copy calls
            ' depend on this, since File.Copy without overwrite would fail on existing files.
            If (IO.Directory.Exists(IO.Path.Combine(_outputPath, _projectName))) Then Throw New ApplicationException(Resources.UnProjetDuMêmeNomExisteDéjàDansLEmplacementSpécifié)
        End Sub

        Protected Overrides Sub CleanUpAfterException()
        End Sub

        Protected Overrides Sub Finish()
            MyBase.Finish()

            ' Builds one formatted line per layer that had skipped features, e.g. a layer with 3
            ' unsupported geometries gives one line carrying its name and 3; the message box
            ' appears only when at least one line exists.
            Dim result = ""
            For Each invalidGeometries In _invalidGeometries
                result += String.Format(Resources._0Avec1GéométriesInvalides & vbCrLf, invalidGeometries.Key, invalidGeometries.Value.ToString())
            Next
            If result <> "" Then
                MessageBox.Show(CallerWindow, Resources.CertainsGéométriesInvalidesNOntPasÉtéExportéesDansLesCouchesSuivantes & vbCrLf & vbCrLf & result)
            End If
        End Sub

        Private Class FeatureResult
            Public ReadOnly Geometry As ESRI.ArcGIS.Mobile.Geometries.Geometry
            Public ReadOnly Values As Dictionary(Of String, Object)

            Public Sub New(geometry As ESRI.ArcGIS.Mobile.Geometries.Geometry, values As Dictionary(Of String, Object))
                Me.Geometry = geometry
                Me.Values = values

            End Sub
        End Class

        Protected Overrides Async Function ExecuteProcessAsync() As Task
            'Export the layer into the mobile cache
            TaskProgress.Status = Resources.CopieDuModèle
            TaskProgress.SetIndeterminate()
            ' The template folder depends on the WKID, so this relies on Validate having set an
            ' accepted reference; only top-level files are copied, not subfolders.
            Dim templateMobileCache As String = GSFNAVWindows.GetTemplateMobileCachePath(_outputSpatialReference.Wkid)
            Dim tempFolder As String = FileHelper.File.CreateUniqueTempFolder()
            For Each filePath In IO.Directory.GetFiles(templateMobileCache)
                IO.File.Copy(filePath, IO.Path.Combine(tempFolder, IO.Path.GetFileName(filePath)))
            Next
            ' Staging database placed in the same temp folder that is later passed to the external
            ' exporter.
            Dim target = IO.Path.Combine(tempFolder, "temp.sqlite")

            'Export each layer
            TaskProgress.Status = Resources.ExportationDesCouches
            TaskProgress.MaxNumberOfSteps = _featureLayerEntries.Count
            TaskProgress.ResetStep()

            ' Creates an empty database file at the target path before the connection opens it.
            SQLiteConnection.CreateFile(target)
            Dim sbConnection = New SQLiteConnectionStringBuilder() With {.DataSource = target}

            Using conn = New SQLiteConnection(sbConnection.ConnectionString)
                Await conn.OpenAsync()

                ' All layers are written in a single transaction, so rows become permanent only at
                ' Commit after the last layer; an exception earlier leaves nothing committed.
                Using transaction = conn.BeginTransaction()
                    For Each entry In _featureLayerEntries
                        Dim invalidGeometryCount As Integer = 0

                        'Query the features to export 
                        Dim searchCursor As RowCursor
                        ' With the selection option, only selected features are read; otherwise
                        ' the whole feature class is read. The matching count becomes the sub-step
                        ' maximum.
                        If _useSelection Then
                            Dim layerSelection As Selection = (CType(entry.FeatureLayer, BasicFeatureLayer)).GetSelection()
                            TaskProgress.MaxNumberOfSubSteps = layerSelection.GetCount()
                            searchCursor = layerSelection.Search()
                        Else
                            Dim layerFeatureClass As FeatureClass = entry.FeatureLayer.GetFeatureClass()
                            TaskProgress.MaxNumberOfSubSteps = layerFeatureClass.GetCount()
                            searchCursor = layerFeatureClass.Search()
                        End If

                        'Create the table if it does not exist
                        Dim targetTable As String = GSFNAVWindows.GetTargetFeatureLayerNameInTemplate(DirectCast(entry.FeatureLayer, BasicFeatureLayer).ShapeType, entry.ScaleEntry, entry.PriorityEntry)
                        ' The table name comes from shape type, scale and priority, so several
                        ' layers can map to the same table; IF NOT EXISTS lets them append to it.
                        ' The name is interpolated because SQL identifiers cannot be parameters.
                        Using command = New SQLiteCommand($"CREATE TABLE IF NOT EXISTS {targetTable} (geometry BLOB, COULEUR text, ident text)", transaction.Connection, transaction)
                            Await command.ExecuteNonQueryAsync()
                        End Using

                        'Prepare with parameters to insert values
                        Dim labelAsString = If(TypeOf entry.LabelEntry Is FieldLabelEntry, CType(entry.LabelEntry, FieldLabelEntry).Label, "")

                        ' Disposing the cursor here releases it once the last row is read; each
                        ' row gets its own INSERT command with fresh parameters.
                        Using searchCursor
                        While searchCursor.MoveNext()
                            Using command = New SQLiteCommand($"INSERT INTO {targetTable} (geometry, COULEUR, ident) VALUES (@geometry,@COULEUR,@ident)", transaction.Connection, transaction)
                                'Add parameters
                                Dim geometryParameter As SQLiteParameter = command.Parameters.Add("@geometry", DbType.Binary)
                                Dim couleurParameter As SQLiteParameter = command.Parameters.Add("@COULEUR", DbType.String)
                                Dim identParam As SQLiteParameter = command.Parameters.Add("@ident", DbType.String)

                                'Get the geometry and reproject it to the requested spatial reference
                                Using currentFeature As Feature = CType(searchCursor.Current, Feature)
                                Dim featureGeometry As ArcGIS.Core.Geometry.Geometry = currentFeature.GetShape()
                                ' Projection happens only when the WKIDs differ, so features
                                ' already in the output reference are written unchanged.
                                If featureGeometry.SpatialReference.Wkid <> _outputSpatialReference.Wkid Then featureGeometry = GeometryEngine.Instance.Project(featureGeometry, _outputSpatialReference)
                                geometryParameter.Value = featureGeometry.ToEsriShape()

                                'Set the geometry type
                                If TypeOf featureGeometry Is MapPoint Then
                                    ' The first byte of the shape buffer is overwritten according
                                    ' to the geometry class. Any other class, such as a
                                    ' multipoint, is counted as invalid and skipped without an
                                    ' insert, and the Using blocks still dispose the feature and
                                    ' command.
                                    CType(geometryParameter.Value, Byte())(0) = 1
                                ElseIf TypeOf featureGeometry Is Polyline Then
                                    CType(geometryParameter.Value, Byte())(0) = 3
                                ElseIf TypeOf featureGeometry Is Polygon Then
                                    CType(geometryParameter.Value, Byte())(0) = 5
                                Else
                                    invalidGeometryCount += 1
                                    Continue While
                                End If

                                'Set empty Z and M
                                CType(geometryParameter.Value, Byte())(1) = 0
                                CType(geometryParameter.Value, Byte())(2) = 0
                                CType(geometryParameter.Value, Byte())(3) = 0

                                'Set the couleur
                                If TypeOf entry.Renderer Is CIMUniqueValueRenderer Then
                                    ' Only the first renderer field and the first group are
                                    ' consulted. A class matches when any of its value sets
                                    ' contains the feature value's string form; e.g. value 12
                                    ' matches a class listing "12". Null values or no match fall
                                    ' back to the default symbol's label.
                                    Dim uniqueValueRenderer = CType(entry.Renderer, CIMUniqueValueRenderer)
                                    Dim fieldName = uniqueValueRenderer.Fields.FirstOrDefault()
                                    Dim value = currentFeature(fieldName)
                                    ' The default symbol is resolved again for every feature, not
                                    ' once per layer.
                                    Dim defaultSymbol As SymbolEntry = Await GSFNAVWindows.GetBestSymbolFromRuntimeSymbol(CType(uniqueValueRenderer.DefaultSymbol.Symbol, CIMMultiLayerSymbol), CType(entry.FeatureLayer, BasicFeatureLayer).ShapeType)
                                    If value Is Nothing Then
                                        couleurParameter.Value = defaultSymbol.Label
                                    Else
                                        Dim uniqueValue = uniqueValueRenderer.Groups.FirstOrDefault().Classes.FirstOrDefault(Function(x) x.Values.Any(Function(y) y.FieldValues.Contains(value.ToString())))
                                        If uniqueValue Is Nothing Then
                                            couleurParameter.Value = defaultSymbol.Label
                                        Else
                                            couleurParameter.Value = (Await GSFNAVWindows.GetBestSymbolFromRuntimeSymbol(CType(uniqueValue.Symbol.Symbol, CIMMultiLayerSymbol), CType(entry.FeatureLayer, BasicFeatureLayer).ShapeType)).Label
                                        End If
                                    End If
                                Else
                                    ' Non-unique-value renderers give every feature of the layer
                                    ' the same label from the entry's SymbolEntry.
                                    couleurParameter.Value = entry.SymbolEntry.Label
                                End If

                                'Set the ident
                                If (labelAsString <> "") Then
                                    ' A null field value becomes an empty string. Text longer than
                                    ' 50 characters is cut, so a 60-character value keeps its
                                    ' first 50. When the label is not a field label, ident is left
                                    ' unset.
                                    Dim title As String = If(currentFeature(labelAsString), "").ToString()
                                    identParam.Value = If(title.Length > 50, title.Substring(0, 50), title)
                                End If

                                'Execute insert
                                Await command.ExecuteNonQueryAsync()
                                End Using
                            End Using
                        End While
                        End Using

                        ' Only layers that skipped at least one feature are recorded for the
                        ' report in Finish.
                        If invalidGeometryCount > 0 Then
                            _invalidGeometries.Add(New KeyValuePair(Of String, Integer)(entry.Name, invalidGeometryCount))
                        End If
                    Next

                    transaction.Commit()
                End Using
            End Using

            ' Cancellation is checked only after the whole database is committed, not between
            ' layers or features.
            If TaskProgress.CancellationTokenSource?.IsCancellationRequested Then Throw New OperationCanceledException()

            'Export the data
            Dim assemblyPath = IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            Dim sqliteExportExe = IO.Path.Combine(assemblyPath, "MobileCacheExport\MobileCacheExport.exe")
            ' The temp folder path is the exporter's only argument; output is redirected and no
            ' window is shown.
            Dim startInfo As New ProcessStartInfo(sqliteExportExe, tempFolder) With {
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True,
                    .UseShellExecute = False,
                    .CreateNoWindow = True,
                    .WorkingDirectory = FileHelper.File.TempFolderPath
            }
            Using exportProcess As New Process
            exportProcess.StartInfo = startInfo
            exportProcess.EnableRaisingEvents = True

            exportProcess.Start()
            Dim pid = exportProcess.Id
            ' The watcher thread loops on HasExited and kills the exporter when cancellation is
            ' requested. Exceptions are swallowed, including the one GetProcessById throws if the
            ' process has already ended.
            Dim workerThread As New Thread(
                    Sub()
                        Try
                            Dim runningProcess = Process.GetProcessById(pid)
                            While Not runningProcess.HasExited
                                If TaskProgress.CancellationTokenSource?.IsCancellationRequested Then
                                    runningProcess.Kill()
                                    Exit While
                                End If
                            End While
                        Catch ex As Exception
                        End Try
                    End Sub)
            workerThread.Start()
            ' Standard output is read asynchronously and discarded. Standard error is read
            ' concurrently before WaitForExit, so a full pipe cannot block the child while this
            ' code waits on it.
            exportProcess.BeginOutputReadLine()
            Dim errReadTask = exportProcess.StandardError.ReadToEndAsync()
            exportProcess.WaitForExit()

            Dim err = Await errReadTask
            ' Any text at all on standard error is treated as failure and becomes the exception
            ' message.
            If err IsNot Nothing AndAlso err <> "" Then
                Throw New Exception(err)
            End If
            End Using

            ' After the watcher kills the exporter, cancellation surfaces here before anything is
            ' copied to the destination.
            If TaskProgress.CancellationTokenSource?.IsCancellationRequested Then Throw New OperationCanceledException()

            'Copy to the final destination
            TaskProgress.Status = Resources.CopieDuRésultat
            TaskProgress.SetIndeterminate()

            Dim fileDestination = IO.Path.Combine(_outputPath, _projectName)
            IO.Directory.CreateDirectory(fileDestination)
            ' Copies every top-level file of the temp folder, including the SQLite staging file,
            ' into the new project folder.
            For Each filePath In IO.Directory.GetFiles(tempFolder)
                IO.File.Copy(filePath, IO.Path.Combine(fileDestination, IO.Path.GetFileName(filePath)))
            Next

            ' The template's .nav file carries the template folder's name; e.g. a template folder
            ' "T" gives "T.nav", renamed to "<project>.nav".
            Dim originalNavPath = IO.Path.Combine(fileDestination, IO.Path.GetFileName(templateMobileCache) & ".nav")
            Dim newNavPath = IO.Path.Combine(fileDestination, _projectName & ".nav")
            IO.File.Move(originalNavPath, newNavPath)

            'Export last geolocalisation
            Dim ptLastPosi = _outputExtent.Center
            ' The center is projected only if its WKID differs. X and Y are written on two lines
            ' with ToString, so their format follows the current culture.
            If ptLastPosi.SpatialReference.Wkid <> _outputSpatialReference.Wkid Then ptLastPosi = CType(GeometryEngine.Instance.Project(ptLastPosi, _outputSpatialReference), MapPoint)
            IO.File.WriteAllLines(IO.Path.Combine(fileDestination, "LastPosi.valvobex"), New String() {ptLastPosi.X.ToString(), ptLastPosi.Y.ToString()})
        End Function

    End Class
End Namespace
