' Exports the features of an ArcGIS Pro feature layer to a SQLite file, building the rows in an
' in-memory DataTable first. Validate runs before the export, and removes any file already at the
' output path. ExecuteProcessAsync then reads either the selected features or the whole table
' through QueuedTask.Run. It fills one DataRow per feature with the layer name, the WKID, the
' geometry type and JSON, the object ID and a color label taken from the layer renderer. Finally
' it passes the table to DataTableToSQLiteTask under the table name "features", sharing this
' task's progress and cancellation source.
Imports System.ComponentModel.Design
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.SQLite

Namespace GSFNAV.Windows

    Public Class ExportGSFNAVWindowsLayerTask
        Inherits ArcGISPro_MeldeRio.Processing.ProcessingTask

#Region "Champs"
        Private ReadOnly _featureLayer As FeatureLayer
        Private ReadOnly _outputPath As String
        ''' <summary>
        ''' When True, only the layer's current selection is exported; otherwise every row of the
        ''' layer's table is exported.
        ''' </summary>
        Private ReadOnly _useSelection As Boolean
#End Region


        Protected Overrides ReadOnly Property TaskDisplayName As String
            Get
                Return "Exportation de couche vers GSFNAV Windows"
            End Get
        End Property
        Public Sub New(featureLayer As FeatureLayer, outputPath As String, useSelection As Boolean, callerWindow As System.Windows.Window)
            MyBase.New(callerWindow, False)

            _featureLayer = featureLayer
            _outputPath = outputPath
            _useSelection = useSelection
        End Sub

        ''' <summary>
        ''' A null layer is rejected, and an existing output file is deleted so the SQLite step
        ''' writes to a fresh file; if the deletion fails, the error is reported as an
        ''' ApplicationException.
        ''' </summary>
        Protected Overrides Sub Validate()
            If _featureLayer Is Nothing Then Throw New ArgumentNullException(NameOf(_featureLayer))

            If IO.File.Exists(_outputPath) Then
                Try
                    IO.File.Delete(_outputPath)
                Catch ex As Exception
                    Throw New ApplicationException("Impossible de remplacer le fichier existant.")
                End Try
            End If
        End Sub

        Protected Overrides Sub CleanUpAfterException()

        End Sub

        ''' <summary>
        ''' Reads the cursor to the end into a list and disposes the cursor, so the features can
        ''' still be used after the QueuedTask.Run that produced them has returned.
        ''' </summary>
        Private Shared Function ToFeatureList(cursor As RowCursor) As List(Of Feature)
            Dim features As New List(Of Feature)
            Using cursor
                While cursor.MoveNext
                    features.Add(DirectCast(cursor.Current, Feature))
                End While
            End Using
            Return features
        End Function

        Protected Overrides Async Function ExecuteProcessAsync() As Task

            ' The columns hold the values read for each feature in the loop below; the photo and
            ' audio columns are always set to empty strings.
            TaskProgress.SetIndeterminate()
            TaskProgress.Status = "Création des champs"

            Using dt As New DataTable
                dt.Columns.Add("layer", GetType(String))
                dt.Columns.Add("valvobex_prj_wkid", GetType(Integer))
                dt.Columns.Add("valvobex_geometry_type", GetType(String))
                dt.Columns.Add("valvobex_geometry", GetType(Byte()))
                dt.Columns.Add("valvobex_geometry_json", GetType(String))
                dt.Columns.Add("valvobex_objectid", GetType(Long))
                dt.Columns.Add("valvobex_photos", GetType(String))
                dt.Columns.Add("valvobex_audio", GetType(String))
                dt.Columns.Add("COULEUR", GetType(String))

                TaskProgress.Status = "Transfert des entités"

                Dim featuresEnumerator As IEnumerable(Of Feature) = Nothing
                Dim nbOfRows As Integer

                If _useSelection Then
                    Await QueuedTask.Run(Sub()
                                             featuresEnumerator = ToFeatureList(_featureLayer.GetSelection.Search(Nothing, False))
                                             nbOfRows = _featureLayer.GetSelection.GetCount
                                         End Sub)
                Else
                    ' Selecting with an empty QueryFilter also selects every feature of the layer
                    ' on the map, as a side effect of exporting the whole table.
                    Await QueuedTask.Run(Sub()
                                             _featureLayer.Select(New QueryFilter)
                                             featuresEnumerator = ToFeatureList(_featureLayer.GetTable.Search(New QueryFilter, False))
                                             nbOfRows = _featureLayer.GetTable.GetCount
                                         End Sub)
                End If

                ' Progress steps are counted from zero, so with 10 rows the maximum is set to 9.
                TaskProgress.MaxNumberOfSteps = nbOfRows - 1
                TaskProgress.ResetStep()

                For Each feature In featuresEnumerator

                    ' Cancellation is checked once per feature, so cancelling stops the loop with
                    ' an OperationCanceledException before the next row is built.
                    TaskProgress.CancellationTokenSource.Token.ThrowIfCancellationRequested()

                    Dim dr As DataRow = dt.NewRow
                    Dim wkid As Integer = 0
                    Dim renderer As CIMRenderer = Nothing
                    Dim geometryJson As String = Nothing
                    Dim objectId As Long = 0
                    ' Layer and feature properties are read inside QueuedTask.Run, which runs them
                    ' on ArcGIS Pro's main CIM thread; the values are copied into locals and
                    ' written to the row after the await.
                    Await QueuedTask.Run(Sub()
                                             wkid = _featureLayer.GetSpatialReference.Wkid
                                             renderer = _featureLayer.GetRenderer()
                                             geometryJson = feature.GetShape.ToJson(False)
                                             objectId = feature.GetObjectID
                                         End Sub)
                    dr("layer") = _featureLayer.Name
                    dr("valvobex_prj_wkid") = wkid
                    ' Only point, polyline and polygon layers get a type name; any other shape
                    ' type leaves an empty string.
                    Dim valvobexGeometryType As String = ""
                    If _featureLayer.ShapeType = esriGeometryType.esriGeometryPoint Then
                        valvobexGeometryType = "POINT"
                    ElseIf _featureLayer.ShapeType = esriGeometryType.esriGeometryPolyline Then
                        valvobexGeometryType = "POLYLINE"
                    ElseIf _featureLayer.ShapeType = esriGeometryType.esriGeometryPolygon Then
                        valvobexGeometryType = "POLYGON"
                    End If
                    dr("valvobex_geometry_type") = valvobexGeometryType
                    dr("valvobex_geometry_json") = geometryJson
                    dr("valvobex_objectid") = objectId
                    dr("valvobex_photos") = ""
                    dr("valvobex_audio") = ""

                    ' For the color label, a simple renderer contributes its single symbol. A
                    ' unique value renderer contributes only its default symbol, so every row of
                    ' the layer gets the same label. Any other renderer gives an empty string.
                    If TypeOf renderer Is CIMSimpleRenderer Then
                        Dim sr As CIMSimpleRenderer = renderer
                        dr("COULEUR") = (Await GSFNAVWindows.GetBestSymbolFromRuntimeSymbol(sr.Symbol.Symbol, _featureLayer.ShapeType)).Label
                    ElseIf TypeOf renderer Is CIMUniqueValueRenderer Then
                        Dim uvr As CIMUniqueValueRenderer = renderer
                        dr("COULEUR") = (Await GSFNAVWindows.GetBestSymbolFromRuntimeSymbol(uvr.DefaultSymbol.Symbol, _featureLayer.ShapeType)).Label
                    Else
                        dr("COULEUR") = ""
                    End If

                    dt.Rows.Add(dr)

                    TaskProgress.PerformStep()
                Next

                'Now write the datatable to a SQLite file
                Dim sqliteTask As New DataTableToSQLiteTask(dt, "features", _outputPath, CallerWindow, False, False)
                ' Hands this task's progress and cancellation source to the SQLite task, so the
                ' SQLite write reports into the same progress display and is cancelled by the same
                ' token.
                sqliteTask.TaskProgress.UseExistingProgress(TaskProgress.Progress, TaskProgress.CancellationTokenSource)
                Await sqliteTask.Execute
            End Using

        End Function

    End Class

End Namespace
