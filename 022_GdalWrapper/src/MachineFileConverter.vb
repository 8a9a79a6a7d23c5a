' Reads point records from two SQLite-based log formats and writes them as point features to a
' shapefile. Each record becomes an Entry that holds geographic EPSG:4326 coordinates plus
' coordinates reprojected into a caller-chosen EPSG code. ConvertToShapefile picks the reader by
' file extension and opens a writer whose projection text comes from the same EPSG code. It then
' passes the features built by ConvertEntriesToFeatures to that writer. Each reader collects all
' geographic coordinates first and then runs one batch reprojection over the whole list, so the
' projected properties are only set once the list is complete. Timestamps are converted to a given
' time zone only at export.
Imports System.Data.SQLite
Imports System.IO
Imports DotSpatial.Projections
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

Public Class MachineFileConverter
    ''' <summary>
    ''' One survey record. The constructor sets only the geographic coordinates, so
    ''' ProjectedLongitude and ProjectedLatitude stay at 0 until a reader function assigns them
    ''' after its batch reprojection.
    ''' </summary>
    Public Class Entry
        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property TimeStamp As Date
        Public Property GeographicLongitude As Double
        Public Property GeographicLatitude As Double
        Public Property ProjectedLongitude As Double
        Public Property ProjectedLatitude As Double
        Public ReadOnly Property Operateur As String

        ''' <summary>
        ''' The longitude and latitude parameters are stored as geographic values, which the readers
        ''' expect to be EPSG:4326 degrees.
        ''' </summary>
        Public Sub New(id As String, name As String, timeStamp As DateTime, longitude As Double, latitude As Double, operateur As String)
            Me.Id = id
            Me.Name = name
            Me.TimeStamp = timeStamp
            Me.GeographicLongitude = longitude
            Me.GeographicLatitude = latitude
            Me.Operateur = operateur
        End Sub
    End Class

    ''' <summary>
    ''' 'gsflogdb' files are files of stakens. 
    ''' The geographic coordinates are in 'Longitude'|'Latitude' values of the table "Shakes".
    ''' These coordinates are supposedly WGS84 (but they never provide the actual datum).
    ''' </summary>
    Public Shared Async Function GetEntriesFromValvobexLogDB(gsflogdbFilePath As String, targetWkid As Integer) As Task(Of List(Of Entry))
        Dim entriesList As New List(Of Entry)
        Dim SQLbuilder As New SQLiteConnectionStringBuilder
        SQLbuilder.DataSource = gsflogdbFilePath
        ' The connection string carries only the data source, so every other connection setting is
        ' the provider default.
        Using SQLconnection As New SQLiteConnection(SQLbuilder.ToString)
            Await SQLconnection.OpenAsync

            Dim commandText As String = "SELECT " &
                "MachineID, MachineName, TimeStamp, Longitude, Latitude, Operator " &
                "FROM Shakes;"
            Using SQLcommand As New SQLiteCommand(commandText, SQLconnection)
                Using reader = Await SQLcommand.ExecuteReaderAsync
                    ' Ordinals are resolved once before the loop; GetOrdinal throws if a column is
                    ' absent, which fails the whole read rather than single rows.
                    Dim idFieldIndex As Integer = reader.GetOrdinal("MachineID")
                    Dim nameFieldIndex As Integer = reader.GetOrdinal("MachineName")
                    Dim timestampFieldIndex As Integer = reader.GetOrdinal("TimeStamp")
                    Dim longFieldIndex As Integer = reader.GetOrdinal("Longitude")
                    Dim latFieldIndex As Integer = reader.GetOrdinal("Latitude")
                    Dim operatorFieldIndex As Integer = reader.GetOrdinal("Operator")

                    While Await reader.ReadAsync
                        ' Rows missing either coordinate are skipped. Other columns are not
                        ' checked here and there is no per-row Try, so a null MachineID,
                        ' MachineName or TimeStamp makes the Get call throw and ends the whole
                        ' read.
                        If reader.IsDBNull(longFieldIndex) OrElse reader.IsDBNull(latFieldIndex) Then Continue While
                        Dim id As String = reader.GetString(idFieldIndex)
                        Dim name As String = reader.GetString(nameFieldIndex)
                        Dim timeStamp As Date = reader.GetDateTime(timestampFieldIndex)
                        Dim longitude As Double = reader.GetDouble(longFieldIndex)
                        Dim latitude As Double = reader.GetDouble(latFieldIndex)
                        ' Operator is optional; a null value becomes an empty string.
                        Dim operateur As String = ""
                        If Not reader.IsDBNull(operatorFieldIndex) Then operateur = reader.GetString(operatorFieldIndex)
                        Dim newEntry As New Entry(id, name, timeStamp, longitude, latitude, operateur)
                        entriesList.Add(newEntry)
                    End While
                End Using
            End Using

        End Using

        'Projection lists of coordinates
        Dim projectedCoord As New List(Of Double)
        ' Coordinates are flattened into interleaved pairs [lon0, lat0, lon1, lat1, ...], the
        ' layout ReprojectPoints reads. For example, three entries give a six-element array and a
        ' point count of 3.
        For Each e In entriesList
            projectedCoord.Add(e.GeographicLongitude)
            projectedCoord.Add(e.GeographicLatitude)
        Next
        Dim projectedCoordArray() As Double = projectedCoord.ToArray

        ' The source is fixed at EPSG:4326, so the Longitude and Latitude columns are treated as
        ' WGS84 degrees.
        Dim source As ProjectionInfo = ProjectionInfo.FromEpsgCode(4326)
        Dim target As ProjectionInfo = ProjectionInfo.FromEpsgCode(targetWkid)
        ' The array is reprojected in place. Length / 2 is a Double division that converts
        ' implicitly to the Integer count, and it is exact because the array length is always
        ' even. An empty list gives a count of 0.
        Reproject.ReprojectPoints(projectedCoordArray, Nothing, source, target, 0, projectedCoordArray.Length / 2)

        ' Both loops walk the same list in the same order, so pair i/2 of the array belongs to the
        ' i/2-th entry.
        Dim i As Integer = 0
        For Each e In entriesList
            e.ProjectedLongitude = projectedCoordArray(i)
            e.ProjectedLatitude = projectedCoordArray(i + 1)
            i += 2
        Next

        Return entriesList
    End Function

    ''' <summary>
    ''' Deffinition of the fields of the Geogsf TRACKLOG table:
    ''' 
    ''' Machine_ID -> Serial Number of GPS ?
    ''' Points -> "Incliné 06" ? -> translated by google as "Tilt 06". Does it make sense ?
    ''' Machine -> Name of the diver
    ''' Double_Flag -> may or may not be a double flag mark at min 10sec and 50sec of the minute.
    ''' X_coord -> geographic coordinate in Longitude (to be confirmed) in the datum specified by the "valvobex_prj_wkid" entry of table "Setup". 
    ''' Y_coord -> geographic coordinate in Latitude (to be confirmed) in the datum specified by the "valvobex_prj_wkid" entry of table "Setup".
    ''' Since existing wkid maybe duplicates in the "Setup" table, whe MUST reproject each entry according to the wkid returned 
    ''' for each row.
    ''' Other_obs -> Date|Time_ -> date and time of observation
    ''' Vessel -> Name of the diving ship
    ''' Weather -> Type of weather (text)
    ''' Temp_field -> Water surface temperature (or maybe water botton temperature?)
    ''' Machine_type -> type of GPS on board
    ''' Version -> Version of Logiciel for COMBINE treatment.
    ''' 
    ''' Setup_ID -> Relation with "Setup" table.
    ''' Setup_Text -> "Survey Mode"
    ''' valvobex_units_id -> 
    ''' valvobex_proj_id -> unit of the coordinates
    ''' COMMENTS
    ''' valvobex_prj_wkid -> wkid of the GEOGRAPHIC coordinates of the Tracklog table ???
    ''' valvobex_prj_zone 
    ''' valvobex_prj_NearestCNTMerid
    ''' ProjectionSrid
    ''' 
    ''' </summary>
    Public Shared Async Function GetEntriesFromGeogsf(geogsfFilePath As String, targetWkid As Integer) As Task(Of List(Of Entry))

        Dim entriesList As New List(Of Entry)
        ' EPSG:4326 serves as the pivot here: each row goes from its own wkid to geographic, then
        ' all rows go together from geographic to the target.
        Dim source As ProjectionInfo = ProjectionInfo.FromEpsgCode(4326)

        Dim SQLbuilder As New SQLiteConnectionStringBuilder
        SQLbuilder.DataSource = geogsfFilePath
        Using SQLconnection As New SQLiteConnection(SQLbuilder.ToString)
            Await SQLconnection.OpenAsync

            Dim commandText As String = "SELECT " &
                "Machine, Machine_ID, X_coord, Y_coord, Time_, valvobex_prj_wkid " &
                "FROM Tracklog;"
            Using SQLcommand As New SQLiteCommand(commandText, SQLconnection)
                Using reader = Await SQLcommand.ExecuteReaderAsync
                    Dim machineFieldIndex As Integer = reader.GetOrdinal("Machine")
                    Dim machineIdFieldIndex As Integer = reader.GetOrdinal("Machine_ID")
                    Dim timestampFieldIndex As Integer = reader.GetOrdinal("Time_")
                    Dim longFieldIndex As Integer = reader.GetOrdinal("X_coord")
                    Dim latFieldIndex As Integer = reader.GetOrdinal("Y_coord")
                    Dim epsgFieldIndex As Integer = reader.GetOrdinal("valvobex_prj_wkid")

                    ' Rows can carry different wkids, so each distinct code's ProjectionInfo is
                    ' built once and reused for later rows.
                    Dim projectionInfosByWkid As New Dictionary(Of Integer, ProjectionInfo)

                    While Await reader.ReadAsync()
                        ' Any failure in a row (null column, wrong type, unparsable time, unknown
                        ' wkid) is swallowed, and only that row is dropped without notice.
                        Try
                            Dim machine As String = reader.GetString(machineFieldIndex)
                            Dim entryId As String = reader.GetString(machineIdFieldIndex)
                            Dim timeString As String = reader.GetString(timestampFieldIndex)
                            Dim easting As Double = reader.GetDouble(longFieldIndex)
                            Dim northing As Double = reader.GetDouble(latFieldIndex)
                            Dim sourceWkid As Integer = reader.GetInt32(epsgFieldIndex)

                            ' Time_ must match "yyyy MM dd HH:mm:ss" exactly under the invariant
                            ' culture; the result has an unspecified DateTimeKind.
                            Dim entryDate As DateTime = DateTime.ParseExact(timeString, "yyyy MM dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                            Dim entryName As String = ""
                            Dim entryOperator As String = ""
                            ' Machine may pack name and operator around a semicolon: "A ; B" gives
                            ' name "A" and operator "B". With more parts, the middle ones are
                            ' dropped: "A;B;C" gives "A" and "C".
                            If machine.Contains(";") Then
                                entryName = machine.Split(";").First.Trim
                                entryOperator = machine.Split(";").Last.Trim
                            Else
                                entryName = machine.Trim
                            End If

                            If Not projectionInfosByWkid.ContainsKey(sourceWkid) Then projectionInfosByWkid(sourceWkid) = ProjectionInfo.FromEpsgCode(sourceWkid)
                            Dim entryProjection As ProjectionInfo = projectionInfosByWkid(sourceWkid)

                            Dim coordArray() As Double = {easting, northing}
                            ' The single point is converted in place from the row's wkid to
                            ' geographic, so coordArray then holds longitude and latitude for the
                            ' Entry constructor.
                            Reproject.ReprojectPoints(coordArray, Nothing, entryProjection, source, 0, 1)

                            Dim newEntry As New Entry(entryId, entryName, entryDate, coordArray(0), coordArray(1), entryOperator)
                            entriesList.Add(newEntry)
                        Catch ex As Exception
                        End Try
                    End While
                End Using
            End Using
        End Using

        'Projection lists of coordinates
        Dim projectedCoord As New List(Of Double)
        For Each e In entriesList
            projectedCoord.Add(e.GeographicLongitude)
            projectedCoord.Add(e.GeographicLatitude)
        Next
        Dim projectedCoordArray() As Double = projectedCoord.ToArray

        Dim target As ProjectionInfo = ProjectionInfo.FromEpsgCode(targetWkid)
        ' This second pass mirrors the other reader: one in-place batch from EPSG:4326 to the
        ' target, with the pair count derived from the array length.
        Reproject.ReprojectPoints(projectedCoordArray, Nothing, source, target, 0, projectedCoordArray.Length / 2)

        Dim i As Integer = 0
        For Each e In entriesList
            e.ProjectedLongitude = projectedCoordArray(i)
            e.ProjectedLatitude = projectedCoordArray(i + 1)
            i += 2
        Next

        Return entriesList
    End Function

    Public Shared Function GetShapefileWriter(shpPath As String, wkid As Integer) As ShapefileWriter
        Dim wkt As String

        ' For 32198, a fixed ESRI WKT string is written as the projection text instead of the
        ' ToEsriString output used for every other code.
        If wkid = 32198 Then
            wkt = "PROJCS[""NAD_1983_Quebec_Lambert"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Lambert_Conformal_Conic""],PARAMETER[""False_Easting"",0.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-68.5],PARAMETER[""Standard_Parallel_1"",60.0],PARAMETER[""Standard_Parallel_2"",46.0],PARAMETER[""Latitude_Of_Origin"",44.0],UNIT[""Meter"",1.0]]"
        Else
            Dim pInfo As ProjectionInfo = ProjectionInfo.FromEpsgCode(wkid)
            wkt = pInfo.ToEsriString
        End If

        ' The field names must match the attribute keys used in ConvertEntriesToFeatures, since
        ' features are written against these columns.
        Dim columns As New List(Of DbfField) From {
            DbfField.Create("X_coord", GetType(Double)),
            DbfField.Create("Y_coord", GetType(Double)),
            DbfField.Create("Date_", GetType(String)),
            DbfField.Create("Time_", GetType(String)),
            DbfField.Create("Machine", GetType(String)),
            DbfField.Create("Operator", GetType(String))
        }

        ' The Projection text is what ends up describing the coordinate system of the written
        ' point geometries.
        Dim shpOptions As New ShapefileWriterOptions(ShapeType.Point, columns.ToArray) With {
            .Projection = wkt
        }
        ' The caller owns the returned writer and must dispose it to finish the output files, as
        ' ConvertToShapefile does with Using.
        Return Shapefile.OpenWrite(shpPath, shpOptions)
    End Function

    Public Shared Sub ExportEntriesToShapefile(entries As IEnumerable(Of Entry), timeZone As TimeZoneInfo,
                                               shapefileWriter As ShapefileWriter)
        ' The feature query is lazy, so conversion and the time-zone shift actually run here while
        ' Write enumerates it.
        shapefileWriter.Write(ConvertEntriesToFeatures(entries, timeZone))
    End Sub

    Public Shared Function ConvertEntriesToFeatures(entries As IEnumerable(Of Entry), timeZone As TimeZoneInfo) As IEnumerable(Of Feature)
        ' Point geometry uses the projected coordinates, while the X_coord and Y_coord attributes
        ' keep the geographic ones. ConvertTime treats an unspecified-kind timestamp as local time
        ' before shifting it. Date_ gets the date alone, and Time_ gets the full date and time.
        Return From e In entries
               Let ts = TimeZoneInfo.ConvertTime(e.TimeStamp, timeZone)
               Let point = New Point(e.ProjectedLongitude, e.ProjectedLatitude)
               Let attributes = New Dictionary(Of String, Object) From {
                    {"X_coord", e.GeographicLongitude},
                    {"Y_coord", e.GeographicLatitude},
                    {"Date_", ts.ToString("yyyy MM dd")},
                    {"Time_", ts.ToString("yyyy MM dd HH:mm:ss")},
                    {"Machine", e.Name},
                    {"Operator", e.Operateur}
               }
               Select New Feature(point, New AttributesTable(attributes))
    End Function

    ''' <summary>
    ''' Takes a .gsflogdb or a .geogsf file and convert it to shapefile.
    ''' </summary>
    Public Shared Async Function ConvertToShapefile(inputPath As String, epsg As Integer, outputPath As String) As Task
        ' The extension is lowercased, so ".GEOGSF" and ".geogsf" select the same reader.
        Dim ext As String = Path.GetExtension(inputPath).ToLower
        Dim entries As IEnumerable(Of Entry)
        Select Case ext
            Case ".gsflogdb"
                entries = Await GetEntriesFromValvobexLogDB(inputPath, epsg)
            Case ".geogsf"
                entries = Await GetEntriesFromGeogsf(inputPath, epsg)
            Case Else
                ' An unsupported extension throws with the extension as the message before any
                ' output file is opened.
                Throw New NotSupportedException(ext)
        End Select

        ' The same EPSG code drives both the reprojection and the projection text, so the geometry
        ' and its declared coordinate system agree.
        Using shpWriter = GetShapefileWriter(outputPath, epsg)
            ' The machine's local time zone decides the Date_ and Time_ text in the output.
            ExportEntriesToShapefile(entries, TimeZoneInfo.Local, shpWriter)
        End Using
    End Function

End Class
