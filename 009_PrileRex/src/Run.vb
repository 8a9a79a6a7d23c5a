' Runs a command-line export of an ArcGIS Pro project's first map into one of three output formats
' chosen by the first argument. Execute checks the license and the arguments, then opens the
' project. On a QueuedTask it stores the map and its feature layers in shared fields, and then
' hands off to one creation function. Those functions read the shared fields, so Execute must fill
' them first. Each function validates its output location, builds layer entries and the map extent
' on a QueuedTask, and then runs an export task. Any exception ends the run with only its message
' printed.
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio
Imports ArcGISPro_MeldeRio.FieldBasemap.FieldBasemapManager
Imports ArcGISPro_MeldeRio.GSFLOG
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGISPro_MeldeRio.GSFNAV.Windows
Imports LanviNia
Imports System.IO
Imports System.Text
Imports System.Windows

Public Class Run
    ''' <summary>
    ''' Matched against args(0) after ToUpper, so "android_map" also selects this command; an
    ''' unrecognized command runs no export and only prints the completion message.
    ''' </summary>
    Private Const ANDROID_COMMAND As String = "ANDROID_MAP"
    Private Const WINDOWS_COMMAND As String = "WINDOWS_MAP"
    Private Const LOG_COMMAND As String = "GSFLOG_MAP"

    ''' <summary>
    ''' Set only by Execute; the creation functions assume both are already filled.
    ''' </summary>
    Private Shared _map As Map = Nothing
    Private Shared _layers As IEnumerable(Of Layer) = Nothing

    ''' <summary>
    ''' Expected arguments are the command, project path, output folder and map name, plus username
    ''' and password for GSFLOG_MAP.
    ''' </summary>
    Public Shared Sub Execute(args As List(Of String))
        Try
            ' Both license checks run before any project is opened, so an invalid license stops
            ' the run without touching the project.
            If LicenseManager.Instance("MeldeRioPro") Is Nothing Then
                Throw New Exception($"Différence de version entre les dll VALVOBEXLicences.")
            End If

            If Not LicenseManager.Instance("MeldeRioPro").ValidateLicense() Then
                Throw New Exception("Invalid VALVOBEXTools license.")
            End If

            If args.Count < 4 Then
                Throw New Exception("Invalid number of arguments in the command line.")
            End If

            Dim command = args(0).ToUpper()
            Dim projectPath = args(1)
            Dim outputPath = args(2)
            Dim mapname = args(3)

            Dim username As String = Nothing
            Dim password As String = Nothing
            If command = LOG_COMMAND Then
                ' GSFLOG_MAP needs six arguments; the other commands need only four, and any extra
                ' arguments are ignored.
                If args.Count < 6 Then Throw New Exception("You must specify the username and password for the VALVOBEXLog command.")
                username = args(4)
                password = args(5)
            End If

            Dim project As Project = Project.OpenAsync(projectPath).Result

            If project Is Nothing Then
                Throw New Exception("Error with project file.")
            End If

            QueuedTask.Run(
                Async Function() As Task

                    ' First() throws when the project holds no map item; the Catch below turns
                    ' that into a printed message.
                    _map = project.GetItems(Of MapProjectItem).First().GetMap()

                    ' We need to preload the layers because of the task not working in a queue task
                    _layers = Await MapLayerManager.GetMapFeatureLayersAsync(esriGeometryType.esriGeometryAny, _map)
                End Function).Wait()

            ' Makes code-page encodings available through Encoding before any export code runs.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

            ' GetAwaiter().GetResult() blocks until the export finishes and rethrows its original
            ' exception rather than an AggregateException, so the printed message is the export's
            ' own.
            If command = LOG_COMMAND Then
                ' Does not always exit ...
                Task.Run(Function() CreationCarteVALVOBEXLog(outputPath, mapname, username, password)).GetAwaiter().GetResult()
            ElseIf command = ANDROID_COMMAND Then
                ' Does not always exit ...
                Task.Run(Function() CreationCarteVALVOBEXNavAndroid(outputPath, mapname)).GetAwaiter().GetResult()
            ElseIf command = WINDOWS_COMMAND Then
                ' Does not always exit ...
                Task.Run(Function() CreationCarteVALVOBEXNavWindows(outputPath, mapname)).GetAwaiter().GetResult()
            End If

        Catch ex As Exception
            ' Every failure, including the validation ApplicationExceptions, ends here, and
            ' Execute returns normally either way.
            Console.WriteLine(ex.Message)
        Finally
            ' Runs after both success and failure, before the completion message.
            Environment.AssemblyCleanup()

            Console.WriteLine("Operation completed.")
        End Try

    End Sub

    ''' <summary>
    ''' Fails only when a file exists at the path; File.Exists returns False for a directory path.
    ''' </summary>
    Public Shared Sub ValidateOutputPath(path As String)
        If File.Exists(path) Then
            Throw New ApplicationException($"The file {path} already exists. Unable to continue.")
        End If
    End Sub

    ''' <summary>
    ''' Requires the output folder to exist and the map-named subfolder not to exist yet.
    ''' </summary>
    Public Shared Sub ValidateEmptyDirectory(path As String, mapname As String)
        If Not Directory.Exists(path) Then
            Throw New ApplicationException($"The directory {path} doesn't exists. Unable to continue.")
        Else
            Dim mapPath As String = IO.Path.Combine(path, mapname)
            If Directory.Exists(mapPath) Then
                Throw New ApplicationException($"A directory with the name {mapname} already exists at the location. Unable to continue.")
            End If
        End If
    End Sub

    Public Async Shared Function CreationCarteVALVOBEXNavWindows(outputPath As String, mapname As String) As Task

        ' Validation comes first, so nothing is generated when the target folder is already taken.
        ValidateEmptyDirectory(outputPath, mapname)

        Dim gsfentries As List(Of GSFNAVWindowsLayerEntry) = Nothing
        Dim extent As Envelope = Nothing

        ' Make sure the layers are available
        Await QueuedTask.Run(
            Async Function() As Task

                ' Layer entries and the extent are read inside QueuedTask.Run because ArcGIS Pro
                ' map objects must be accessed on that thread.
                gsfentries = Await GSFNAVWindows.GenerateLayerEntries(_layers, Nothing)

                extent = _map.CalculateFullExtent()

            End Function)

        Dim exportTask = New ExportGSFNAVWindowsTask(gsfentries, outputPath, mapname, False, _map.SpatialReference, extent, Nothing)
        Await exportTask.Execute()

    End Function

    Public Async Shared Function CreationCarteVALVOBEXNavAndroid(outputPath As String, mapname As String) As Task

        ' With outputPath C:\out and mapname M, the checks cover C:\out\M.nav and C:\out\M.geo.
        Dim folderName As String = $"{mapname}.nav"

        ValidateOutputPath(Path.Combine(outputPath, folderName))
        ValidateOutputPath(Replace(Path.Combine(outputPath, folderName), ".nav", ".geo"))

        Dim androidlayers As List(Of GSFNAV.Android.AndroidLayer) = Nothing
        Dim extent As Envelope = Nothing

        ' Make sure the layers are available
        Await QueuedTask.Run(
            Sub()

                ' Each preloaded layer is wrapped with the same fixed flags, and the Log export
                ' below uses the same wrapping.
                androidlayers = _layers.Select(Function(x) New AndroidLayer(True, x, False, False)).ToList()
                extent = _map.CalculateFullExtent()

            End Sub)

        Dim exportAndroid = New ExportAndroidTask(androidlayers, False, extent, Path.Combine(outputPath, folderName), Nothing, _map, Nothing, False)
        Await exportAndroid.Execute()

    End Function

    Public Async Shared Function CreationCarteVALVOBEXLog(outputPath As String, mapname As String, username As String, password As String) As Task

        ' With mapname M, only outputPath\M.basemap is checked before exporting.
        Dim folderName As String = $"{mapname}.basemap"

        ValidateOutputPath(Path.Combine(outputPath, folderName))

        Dim layers As List(Of AndroidLayer) = Nothing

        ' Make sure the layers are available
        Await QueuedTask.Run(
            Sub()

                layers = _layers.Select(Function(x) New AndroidLayer(True, x, False, False)).ToList()

            End Sub)

        ' The local copy is written to the same output folder, and the list of alerts starts
        ' empty.
        Dim settings = New FieldBasemapSettings() With {.KeepLocalCopy = True, .LocalCopyPath = outputPath, .Alerts = New List(Of Alert)}
        ' The username and password come straight from the fifth and sixth command-line arguments.
        Dim exportTask = New ExportGSFLOGTask(folderName, outputPath, layers, settings, False, Nothing, _map, False, username, password)
        Await exportTask.Execute()

    End Function
End Class
