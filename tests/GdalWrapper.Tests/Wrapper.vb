Imports System.Data.SQLite
Imports System.Diagnostics

' The test classes run one after another: run side by side, their first calls on several threads at once
' now and then crashed Debian's Mono (6.8) with a SIGSEGV.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What a run of a program printed and returned.
''' </summary>
Public Class RunResult
    Public Property ExitCode As Integer
    Public Property Output As String
    Public Property Errors As String

    Public ReadOnly Property OutputLines As String()
        Get
            Return Output.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Get
    End Property
End Class

''' <summary>
''' Starts GdalWrapper.exe as its users do (mono GdalWrapper.exe task arguments), and the GDAL
''' command-line tools (gdal-bin) that make the test inputs, in a temp folder of the test class.
''' </summary>
Public Class Wrapper
    Implements IDisposable

    Public ReadOnly Property Folder As String = Path.Combine(Path.GetTempPath(), "gdalwrapper-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Function InFolder(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Function Run(ParamArray args As String()) As RunResult
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GdalWrapper.exe")
        Return Start("mono", {exe}.Concat(args))
    End Function

    ''' <summary>Runs a GDAL tool that must succeed (gdal_create, ogr2ogr).</summary>
    Public Sub Tool(program As String, ParamArray args As String())
        Dim result As RunResult = Start(program, args)
        If result.ExitCode <> 0 Then
            Throw New InvalidOperationException(program & " failed: " & result.Errors)
        End If
    End Sub

    Public Function Start(program As String, args As IEnumerable(Of String)) As RunResult
        Dim startInfo As New ProcessStartInfo(program, String.Join(" ", args.Select(Function(a) """" & a.Replace("""", "\""") & """"))) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .WorkingDirectory = Folder
        }
        Using process As Process = Process.Start(startInfo)
            Dim output = process.StandardOutput.ReadToEndAsync()
            Dim errors = process.StandardError.ReadToEndAsync()
            If Not process.WaitForExit(300000) Then
                process.Kill()
                Throw New TimeoutException(program & " did not end")
            End If
            Return New RunResult With {.ExitCode = process.ExitCode, .Output = output.Result, .Errors = errors.Result}
        End Using
    End Function

    ''' <summary>A GeoTIFF of one colour in Web Mercator, or without georeferencing when no extent is given.</summary>
    Public Function GeoTiff(name As String, size As Integer, r As Integer, g As Integer, b As Integer, ParamArray extent As Double()) As String
        Dim file As String = InFolder(name)
        Dim args As New List(Of String) From {"-of", "GTiff", "-outsize", size, size, "-bands", "3", "-burn", r, "-burn", g, "-burn", b}
        If extent.Length = 4 Then
            args.AddRange({"-a_srs", "EPSG:3857", "-a_ullr"})
            args.AddRange(extent.Select(Function(v) v.ToString(Globalization.CultureInfo.InvariantCulture)))
        End If
        args.Add(file)
        Tool("gdal_create", args.ToArray())
        Return file
    End Function

    ''' <summary>A GeoPackage with a point layer "points" (names a, b, c) and a line layer "roads".</summary>
    Public Function GeoPackage(name As String) As String
        Dim file As String = InFolder(name)
        IO.File.WriteAllText(InFolder("points.geojson"),
            "{""type"":""FeatureCollection"",""features"":[" &
            "{""type"":""Feature"",""properties"":{""name"":""a""},""geometry"":{""type"":""Point"",""coordinates"":[-71.2,46.8]}}," &
            "{""type"":""Feature"",""properties"":{""name"":""b""},""geometry"":{""type"":""Point"",""coordinates"":[-71.3,46.9]}}," &
            "{""type"":""Feature"",""properties"":{""name"":""c""},""geometry"":{""type"":""Point"",""coordinates"":[-71.25,46.85]}}]}")
        IO.File.WriteAllText(InFolder("roads.geojson"),
            "{""type"":""FeatureCollection"",""features"":[" &
            "{""type"":""Feature"",""properties"":{""id"":1},""geometry"":{""type"":""LineString"",""coordinates"":[[-71.2,46.8],[-71.3,46.9]]}}]}")
        Tool("ogr2ogr", "-f", "GPKG", file, InFolder("points.geojson"), "-nln", "points")
        Tool("ogr2ogr", "-update", "-f", "GPKG", file, InFolder("roads.geojson"), "-nln", "roads")
        Return file
    End Function

    ''' <summary>Runs SQL on a SQLite file (MBTiles, gsflogdb); returns the first column of every row.</summary>
    Public Shared Function Sql(file As String, commandText As String) As List(Of Object)
        Dim rows As New List(Of Object)
        Using connection As New SQLiteConnection(New SQLiteConnectionStringBuilder With {.DataSource = file}.ToString())
            connection.Open()
            Using command As New SQLiteCommand(commandText, connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        rows.Add(If(reader.FieldCount > 0, reader(0), Nothing))
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
