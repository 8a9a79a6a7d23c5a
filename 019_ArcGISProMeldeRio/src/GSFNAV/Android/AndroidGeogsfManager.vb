Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Data.SQLite

Namespace GSFNAV.Android
Public Class AndroidGeogsfManager

    ''' <summary>
    ''' Checks if the geogsf was generated from an Android device.
    ''' </summary>
    ''' <param name="geogsfPath">The file path to the geogsf file.</param>
    ''' <returns>A boolean</returns>
    Public Shared Function IsGeogsfFromAndroid(ByVal geogsfPath As String) As Boolean
        ' Any failure, such as a missing file or a file that is not SQLite, returns False. A file
        ' counts as an Android geogsf only when it has a "features" table.
        Try
            Dim tables = SQLite.SQLiteEditor.GetListOfTableNames(geogsfPath)
            Return tables.Contains("features")
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends the necessary strings to a path to make it into a sqlite connection string
    ''' </summary>
    ''' <param name="path">The file path to convert</param>
    ''' <returns>The SQLite connection string</returns>
    Private Shared Function GetConnectionString(ByVal path As String) As String
        Dim sb As New SQLiteConnectionStringBuilder()
        sb.DataSource = path
        ' Tells the provider that stored DateTime values are in ticks when it parses them.
        sb.DateTimeFormat = SQLiteDateFormats.Ticks
        sb.DefaultTimeout = 0
        sb.Version = 3
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Get the fields from the data table
    ''' </summary>
    ''' <param name="dataTable">The DataTable to be queried</param>
    ''' <returns>A list of fields</returns>
    Public Shared Function GetFields(ByVal dataTable As DataTable) As IEnumerable(Of ArcGISPro_MeldeRio.FeatureClassHelper.FeatureClassFieldPairing)
        Dim fields As New List(Of ArcGISPro_MeldeRio.FeatureClassHelper.FeatureClassFieldPairing)()
        For Each column As DataColumn In dataTable.Columns
            ' Reserved names are matched in lower case, but valvobex_objectid is matched exactly as
            ' written.
            If Android.GEOGSF_RESERVED_FIELD_NAMES.Contains(column.ColumnName.ToLower()) Or column.ColumnName = "valvobex_objectid" Then
                Continue For
            End If

            Dim fieldType As FieldType
            Select Case column.DataType
                Case GetType(DateTime)
                    fieldType = FieldType.Date
                Case GetType(Double)
                    fieldType = FieldType.Double
                ' Long and Short columns both become FieldType.Integer.
                Case GetType(Integer), GetType(Long), GetType(Short)
                    fieldType = FieldType.Integer
                Case GetType(Single)
                    fieldType = FieldType.Single
                Case GetType(String)
                    fieldType = FieldType.String
                Case Else
                    ' Columns of any other type, such as Boolean or byte arrays, get no output
                    ' field.
                    Continue For
            End Select

            If fieldType = FieldType.String Then
                ' String fields get a length of 255; other types pass 0.
                fields.Add(New ArcGISPro_MeldeRio.FeatureClassHelper.FeatureClassFieldPairing(fieldType, column.ColumnName, 255, -1))
            Else
                fields.Add(New ArcGISPro_MeldeRio.FeatureClassHelper.FeatureClassFieldPairing(fieldType, column.ColumnName, 0, -1))
            End If
        Next column

        Return fields
    End Function
    ''' <summary>
    ''' Gets a table name from a datatable (be specific)
    ''' </summary>
    ''' <param name="dataTable">The datatable to be queried</param>
    Public Shared Function GetOutputName(ByVal dataTable As DataTable) As String
        ' The layer name comes from the first row only. An empty table throws here.
        Return CStr(dataTable.Rows(0)("layer"))
    End Function
    ''' <summary>
    ''' Get the geometry object type from a datarow
    ''' </summary>
    ''' <param name="dataRow">Row to be queried</param>
    ''' <returns>The geometry type enumeration</returns>
    Public Shared Function GetGeometryType(ByVal dataRow As DataRow) As ArcGIS.Core.Geometry.GeometryType
        ' The match ignores case. A null or unknown value throws instead of returning a default.
        Select Case dataRow("valvobex_geometry_type").ToString().ToUpper()
            Case "POINT"
                Return GeometryType.Point
            Case "POLYLINE"
                Return GeometryType.Polyline
            Case "POLYGON"
                Return GeometryType.Polygon
            Case Else
                Throw New ApplicationException(My.Resources.LeTypeDeGéométrieEstInvalide)
        End Select
    End Function
    ''' <summary>
    ''' Get the esriGeometry variant from a datatable
    ''' </summary>
    ''' <param name="dataTable">The datatable to be queried</param>
    ''' <returns>An esriGeometry type</returns>
    ''' <exception cref="ApplicationException">Something wrong happened</exception>
    Public Shared Function GetGeometryType(ByVal dataTable As DataTable) As ArcGIS.Core.CIM.esriGeometryType
        ' Only the first row decides the type for the whole table, and an empty table throws.
        Select Case dataTable.Rows(0)("valvobex_geometry_type").ToString().ToUpper()
            Case "POINT"
                Return ArcGIS.Core.CIM.esriGeometryType.esriGeometryPoint
            Case "POLYLINE"
                Return ArcGIS.Core.CIM.esriGeometryType.esriGeometryPolyline
            Case "POLYGON"
                Return ArcGIS.Core.CIM.esriGeometryType.esriGeometryPolygon
            Case Else
                Throw New ApplicationException(My.Resources.LeTypeDeGéométrieEstInvalide)
        End Select
    End Function
    ''' <summary>
    ''' Get the esriGeometry variant from a path asynchronously
    ''' </summary>
    ''' <param name="path">The file path to the .geogsf</param>
    ''' <returns>An esriGeometry type</returns>
    ''' <exception cref="ApplicationException">Something wrong happened</exception>
    Public Shared Async Function GetGeometryType(ByVal path As String) As Task(Of ArcGIS.Core.CIM.esriGeometryType)
        ' The full table is read here, then disposed once the type has been taken from it.
        Using tbl = Await GetDataTable(path)
            Return GetGeometryType(tbl)
        End Using
    End Function
    ''' <summary>
    ''' Get the count of the features in a .geogsf
    ''' </summary>
    ''' <param name="path">The path to the .geogsf</param>
    ''' <returns>A number</returns>
    Public Shared Async Function GetFeatureCount(ByVal path As String) As Task(Of Long)
        Using connection = New SQLiteConnection(GetConnectionString(path))
            Await connection.OpenAsync()
            ' Counts every row in "features", whatever its contents.
            Using command = New SQLiteCommand("SELECT count(_rowid_) FROM features;", connection)
                Dim result = Await command.ExecuteScalarAsync()
                Return CLng(result)
            End Using
        End Using

    End Function
    ''' <summary>
    ''' Returns a tuple containing information about a .geogsf
    ''' </summary>
    ''' <param name="path">The path to the .geogsf</param>
    ''' <returns>A tuple containing: Name(String), Count(integer), GeometryType(element assorted)</returns>
    Public Shared Async Function GetGeogsfInfo(ByVal path As String) As Task(Of (String, Integer, GeometryType))
        Dim layer As String
        ' The first row and the count are read over two separate connections.
        Dim firstRow = Await GetDataTableFirstRow(path)
        layer = firstRow("layer").ToString()
        Dim objectCount = Await GetFeatureCount(path)
        ' CInt throws OverflowException when the count exceeds Int32.MaxValue.
        Return (layer, CInt(objectCount), GetGeometryType(firstRow))
    End Function
    ''' <summary>
    ''' Gets a datatable from a geogsf
    ''' </summary>
    ''' <param name="geogsfPath">The path to the .geogsf</param>
    ''' <returns>The DataTable</returns>
    Public Shared Async Function GetDataTable(ByVal geogsfPath As String) As Task(Of DataTable)
        Return Await ExecuteQuery(geogsfPath, False)
    End Function
    ''' <summary>
    ''' Get the first row of the geogsf
    ''' </summary>
    ''' <param name="geogsfPath">The path to the .geogsf</param>
    ''' <returns>A datarow</returns>
    Public Shared Async Function GetDataTableFirstRow(ByVal geogsfPath As String) As Task(Of DataRow)
        Dim table = Await ExecuteQuery(geogsfPath, True)
        ' Throws when the features table has no rows.
        Return table.Rows(0)
    End Function
    ''' <summary>
    ''' Performs a query on the SQLiteConnection
    ''' </summary>
    ''' <param name="geogsfPath">The path to the .geogsf</param>
    ''' <param name="firstRowOnly">Whether to include the first row only or not</param>
    ''' <returns>A Datatable</returns>
    Private Shared Async Function ExecuteQuery(ByVal geogsfPath As String, ByVal firstRowOnly As Boolean) As Task(Of DataTable)
        Using connection = New SQLiteConnection(GetConnectionString(geogsfPath))
            Await connection.OpenAsync()
            ' This first select only supplies the schema; its command text is replaced below
            ' before any rows are read.
            Using adapter = New SQLiteDataAdapter(String.Format("SELECT * FROM features {0};",
                                                           If(firstRowOnly, " LIMIT 1", "")), connection)
                Dim result = New DataTable()
                ' FillSchema loads only the column names and declared types, with no rows, so date
                ' columns can be found before the real select is built.
                adapter.FillSchema(result, SchemaType.Source)
                Dim selectColumns = New List(Of String)()
                For Each column As DataColumn In result.Columns
                    Dim quotedName = """" & column.ColumnName.Replace("""", """""") & """"
                    If (column.DataType Is GetType(DateTime)) Then
                        selectColumns.Add(String.Format(
                                      "CASE WHEN date({0}, 'unixepoch') IS NULL THEN {0} ELSE date({0}, 'unixepoch') END " &
                                      " AS {0}", quotedName))
                    Else
                        selectColumns.Add(quotedName)
                    End If
                Next
                ' The query is rebuilt after FillSchema so that DateTime columns holding Unix
                ' epoch seconds are converted with date(). A value that date() cannot read yields
                ' NULL, and the stored value is then kept as it is. Only the date part of a
                ' converted value survives.
                adapter.SelectCommand.CommandText =
                    String.Format("SELECT {0} FROM features {1};", String.Join(", ", selectColumns),
                                  If(firstRowOnly, " LIMIT 1", ""))
                adapter.Fill(result)
                Return result
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Get a spatial reference from a datatable asynchronously
    ''' </summary>
    ''' <param name="dataTable">The datatable to be queried from</param>
    ''' <returns>The spatial reference</returns>
    Public Shared Async Function GetSpatialReferenceAsync(ByVal dataTable As DataTable) As Task(Of SpatialReference)
        ' CreateSpatialReference must run on the QueuedTask thread. The WKID comes from the first
        ' row only.
        Return Await QueuedTask.Run(Function() SpatialReferenceBuilder.CreateSpatialReference(CInt(dataTable.Rows(0)("valvobex_prj_wkid"))))
    End Function

End Class
End Namespace
