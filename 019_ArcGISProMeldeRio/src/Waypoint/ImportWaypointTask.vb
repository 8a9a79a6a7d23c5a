' Imports waypoints from .geogsf files into an output point feature layer by filling the base
' processing task's queue of feature dictionaries. Files are handled one at a time. Each file is
' first converted into a "waypoint" table in a fresh temporary file geodatabase, by either the
' Android or the Windows import task, and any layers that conversion added to _map are removed.
' Every row is then read back and mapped onto the output fields, while overridden properties give
' the base class the field list, point geometry, display name and spatial reference. When both
' date bounds are set, rows whose time value does not parse or falls outside them are dropped.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Windows

Imports System.Runtime.CompilerServices

Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Mapping

Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGISPro_MeldeRio.GSFNAV.Windows
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGISPro_MeldeRio.SQLite
Imports ArcGISPro_MeldeRio.Toolbox
Imports ArcGISPro_MeldeRio.FileHelper

Namespace Waypoint
Public Class ImportWaypointTask
    Inherits CreateOrUpdateFeatureLayerProcessingTask

    ''' <summary>
    ''' Paths in the order they are imported; only the ".geogsf" extension produces features.
    ''' </summary>
    Private ReadOnly _filesToImport As List(Of String)
    Private ReadOnly _map As Map
    ''' <summary>
    ''' Both bounds are set only by the second constructor, so tasks built with the first
    ''' constructor never filter by date.
    ''' </summary>
    Private ReadOnly _lowerDate As DateTime?
    Private ReadOnly _upperDate As DateTime?

    Protected Overrides ReadOnly Property SpatialReference As SpatialReference
        Get
            ' Reads the spatial reference from the map of the active view rather than from _map,
            ' so the two can differ if another map view is active.
            Return MapView.Active.Map.SpatialReference
        End Get
    End Property

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.ImportationDeWaypoints
        End Get
    End Property

    Protected Overrides ReadOnly Property OutputGeometry As ArcGISPro_MeldeRio.Geometry.Geometry
        Get
            Return New ArcGISPro_MeldeRio.Geometry.Geometry(esriGeometryType.esriGeometryPoint)
        End Get
    End Property

    Protected Overrides ReadOnly Property FieldsToCreate As List(Of FeatureClassFieldPairing)
        Get
            ' A new list is built on each read; these names are the keys that ImportGeoVALVOBEX
            ' fills explicitly for FICH_NOM, Time_, Machine and Operateur.
            Return {
                       New FeatureClassFieldPairing(FieldType.String, "FICH_NOM"),
                       New FeatureClassFieldPairing(FieldType.Double, "X_coord"),
                       New FeatureClassFieldPairing(FieldType.Double, "Y_coord"),
                       New FeatureClassFieldPairing(FieldType.String, "Ident"),
                       New FeatureClassFieldPairing(FieldType.String, "CMT"),
                       New FeatureClassFieldPairing(FieldType.String, "Machine"),
                       New FeatureClassFieldPairing(FieldType.String, "Time_"),
                       New FeatureClassFieldPairing(FieldType.String, "Operateur"),
                       New FeatureClassFieldPairing(FieldType.String, "DateJour"),
                       New FeatureClassFieldPairing(FieldType.String, "Journee"),
                       New FeatureClassFieldPairing(FieldType.String, "SMBL"),
                       New FeatureClassFieldPairing(FieldType.String, "Travaux"),
                       New FeatureClassFieldPairing(FieldType.String, "Debut"),
                       New FeatureClassFieldPairing(FieldType.String, "Fin"),
                       New FeatureClassFieldPairing(FieldType.Double, "Duree")
                   }.ToList
        End Get
    End Property

    Public Sub New(filesToImport As List(Of String), outputFeatureLayerReference As FeatureLayer, map As Map, callerWindow As Window)
        MyBase.New(outputFeatureLayerReference, callerWindow)
        _filesToImport = filesToImport
        _map = map
    End Sub

    Public Sub New(filesToImport As List(Of String), outputFeatureLayerReference As FeatureLayer, map As Map, lowerDate As DateTime, upperDate As DateTime, callerWindow As Window)
        MyBase.New(outputFeatureLayerReference, callerWindow)
        _filesToImport = filesToImport
        _lowerDate = lowerDate
        _upperDate = upperDate
        _map = map
    End Sub

    Protected Overrides Sub Validate()
        ' Base validation runs first. A null file list then raises ArgumentNullException and an
        ' empty one raises ApplicationException with the resource message.
        MyBase.Validate()

        If _filesToImport Is Nothing Then Throw New ArgumentNullException("fileToImport")
        If Not _filesToImport.Any Then Throw New ApplicationException(My.Resources.VousDevezSpécifierAuMoinsUnFichierÀImporter)
    End Sub

    ''' <summary>
    ''' Returns valueIfDbNull, which is Nothing by default, when the column holds DBNull; otherwise
    ''' it returns the raw value.
    ''' </summary>
    Public Function ItemNoDbNull(reader As DbDataReader, columnName As String, Optional valueIfDbNull As Object = Nothing) As Object
        Dim value = reader(columnName)
        If IsDBNull(value) Then
            Return valueIfDbNull
        Else
            Return value
        End If
    End Function

    Public Shared Function HasColumn(Reader As DbDataReader, ColumnName As String) As Boolean
        ' Compares names case-insensitively against the reader's schema table, so "X_COORD"
        ' matches a column named "x_coord".
        Return Reader.GetSchemaTable().Rows.OfType(Of DataRow).Select(Function(r) r("ColumnName").ToString.ToLower).Contains(ColumnName.ToLower)
    End Function

    Protected Overrides Sub CleanUpAfterException()
        'Do nothing
    End Sub

    ''' <inheritdoc />
    Protected Overrides Async Function BuildListOfOutputFeatures() As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        ' Files are awaited sequentially, so features are queued in file order and then in cursor
        ' order within each file.
        Dim outputFeatures As New ConcurrentQueue(Of Dictionary(Of String, Object))
        For Each fileToImport In _filesToImport
            Await ImportFile(fileToImport, outputFeatures)
        Next

        Return outputFeatures
    End Function

    Private Async Function ImportFile(fileToImport As String, outputFeatures As ConcurrentQueue(Of Dictionary(Of String, Object))) As Task
        ' The extension is lower-cased so ".GEOGSF" also matches; any other extension falls
        ' through the Select and adds nothing.
        Dim fileExtension = IO.Path.GetExtension(fileToImport).ToLower
        Select Case fileExtension
            Case ".geogsf"
                Await ImportGeoVALVOBEX(fileToImport, outputFeatures)
        End Select
    End Function

    Private Async Function ImportGeoVALVOBEX(fileToImport As String, outputFeatures As ConcurrentQueue(Of Dictionary(Of String, Object))) As Task

        Dim fileName = IO.Path.GetFileName(fileToImport)
        ' Each file gets its own unique temporary geodatabase, so tables from different files
        ' never collide.
        Dim tempGdb = File.GetUniqueTempFile(".gdb")

        Await (New ToolboxManager(New ToolboxManager.CreateFileGDB(IO.Path.GetDirectoryName(tempGdb),
                                                                   IO.Path.GetFileName(tempGdb),
                                                                   "Current"), Nothing, Nothing, GPExecuteToolFlags.AddOutputsToMap Or GPExecuteToolFlags.GPThread)).ExecuteAsync

        ' Snapshot of the layers taken before conversion, compared below to remove whatever the
        ' tool run and import tasks added to the map.
        Dim existingLayers = _map.GetLayersAsFlattenedList
        Dim destinationTableName = "waypoint"
        If AndroidGeogsfManager.IsGeogsfFromAndroid(fileToImport) Then
            Dim columns = SQLiteEditor.GetListOfColumnNamesInTable("features", fileToImport)
            ' Both machine columns must be present before the source file itself is modified.
            If columns.Contains("machine_name") AndAlso columns.Contains("machine_id") Then
                ' When the Android file has both machine columns, this rewrites valvobex_prj_wkid
                ' to 4326 in the source file itself, before the import task reads it.
                SQLiteEditor.ExecuteCommand("UPDATE features SET valvobex_prj_wkid=4326", fileToImport, False)
            End If

            Dim importIndividuelHFSParameters = New ImportAndroidTaskFileParameters(fileToImport, "", "", "")
            Dim importIndividuelHFSTask = New ImportAndroidTask(importIndividuelHFSParameters, destinationTableName, tempGdb, CallerWindow)
            ' Shares this task's progress and cancellation token source, so the sub-import reports
            ' into the same progress and stops when this task is cancelled.
            importIndividuelHFSTask.TaskProgress.UseExistingProgress(TaskProgress.Progress, TaskProgress.CancellationTokenSource)
            Await importIndividuelHFSTask.Execute()
        Else
            Dim importWindowsGeogsf = New ImportGSFNAVWindowsGeogsfTask(fileToImport, destinationTableName, tempGdb, CallerWindow)
            importWindowsGeogsf.TaskProgress.UseExistingProgress(TaskProgress.Progress, TaskProgress.CancellationTokenSource)
            Await importWindowsGeogsf.Execute()
        End If

        ' Any layer not in the snapshot counts as imported, including layers added for other
        ' reasons during the await.
        Dim layersImported = _map.GetLayersAsFlattenedList.Where(Function(x) Not existingLayers.Contains(x))
        For Each importedLayer In layersImported
            _map.RemoveLayer(importedLayer)
        Next

        Using tempGeodatabase = New Geodatabase(New FileGeodatabaseConnectionPath(New Uri(tempGdb)))
        ' Both import branches write into the table named by destinationTableName, so one query
        ' table works for either source.
        Using waypointTable = tempGeodatabase.OpenQueryTable(New QueryTableDescription(New QueryDef With {.Tables = destinationTableName}))

        Dim geometryFieldName As String
        Using outputFeatureClassDefinition = OutputFeatureClass.GetDefinition()
            ' The output's shape field name becomes the dictionary key that carries the geometry.
            geometryFieldName = outputFeatureClassDefinition.GetShapeField
        End Using

        ' No filter is given, so every row is read. The cursor is non-recycling, so each Current
        ' is a separate row object.
        Dim waypointCursor = waypointTable.Search(Nothing, False)
        Dim fields = waypointTable.GetDefinition.GetFields
        ' Each pairing maps a source field name to an output field name with a type.
        ' Dictionary.Add below throws if two pairings share an output name.
        Dim fieldsToWrite = FeatureClassHelper.FeatureClassHelper.GetFieldsToWrite(ValidatedFields, OutputFeatureLayer)
        Using waypointCursor
            While waypointCursor.MoveNext()
                Dim outputFeature = New Dictionary(Of String, Object)
                Dim sampleFeature As Feature = DirectCast(waypointCursor.Current, Feature)
                For Each fieldToWrite In fieldsToWrite
                    ' Field matching is exact and case-sensitive, so a source field whose name
                    ' differs only in case is skipped.
                    If Not fields.Any(Function(x) x.Name = fieldToWrite.InputFieldName) Then
                        'DOESN'T EXIST = DON'T COPY VALUE
                        Continue For
                    End If

                    outputFeature.Add(fieldToWrite.OutputFieldName, sampleFeature.ItemNotNull(fieldToWrite.InputFieldName, fieldToWrite.FieldType))
                Next

                Dim waypointGeometry As ArcGIS.Core.Geometry.Geometry = sampleFeature.GetShape
                ' Projects to WGS 84 (4326) only for the coordinate attributes, so X and Y are
                ' longitude and latitude in degrees. The geometry stored later remains
                ' unprojected.
                Dim waypointMapPoint As MapPoint = GeometryEngine.Instance.Project(sampleFeature.GetShape, SpatialReferenceBuilder.CreateSpatialReference(4326))
                outputFeature("FICH_NOM") = fileName
                outputFeature("X_Coord") = waypointMapPoint.X
                outputFeature("Y_Coord") = waypointMapPoint.Y
                ' Only the first present field wins, in the order DateTP, Time, Dtime; if a table
                ' has both Time and Dtime, Time is used. The indexer overwrites any value copied
                ' earlier.
                If fields.Any(Function(x) x.Name = "DateTP") Then
                    outputFeature("Time_") = sampleFeature.Item("DateTP")
                ElseIf (fields.Any(Function(x) x.Name = "Time")) Then
                    outputFeature("Time_") = sampleFeature.Item("Time")
                ElseIf (fields.Any(Function(x) x.Name = "Dtime")) Then
                    outputFeature("Time_") = sampleFeature.Item("Dtime")
                End If

                If fields.Any(Function(x) x.Name = "machine_name") Then
                    outputFeature("Machine") = sampleFeature.Item("machine_name")
                End If

                If fields.Any(Function(x) x.Name = "Operator") Then
                    outputFeature("Operateur") = sampleFeature.Item("Operator")
                End If

                'filter by date
                If _lowerDate IsNot Nothing AndAlso _upperDate IsNot Nothing Then
                    Dim waypointSelected As DateTime
                    ' A missing key or a Nothing value becomes an empty string. A DBNull value
                    ' also turns into an empty string through ToString, so it fails the parse
                    ' below and the row is skipped.
                    Dim waypointDate = If(If(outputFeature.ContainsKey("Time_"), outputFeature("Time_"), Nothing), "")
                    If Not DateTime.TryParse(waypointDate.ToString, waypointSelected) Then Continue While
                    ' Bounds are inclusive: a time exactly equal to _lowerDate or _upperDate is
                    ' kept, because only strictly earlier or later values are rejected.
                    If waypointSelected < _lowerDate Then Continue While
                    If waypointSelected > _upperDate Then Continue While
                End If

                ' Stores the shape in its source spatial reference; the base class receives it
                ' under the output feature class's own shape field name.
                outputFeature(geometryFieldName) = sampleFeature.GetShape
                outputFeatures.Enqueue(outputFeature)
            End While
        End Using
        End Using
        End Using
    End Function
End Class
End Namespace
