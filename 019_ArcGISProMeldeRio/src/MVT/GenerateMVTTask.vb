' Runs the "buildMVT" command of the GDAL wrapper as a ProcessingTask to turn a GeoPackage into
' output at the given path. ExecuteProcessAsync counts the layers listed in gpkg_contents to size
' the progress bar, then blocks on the wrapper. It shows each message as the status and advances
' progress between messages. Validate and CleanUpAfterException do nothing, so a bad path only
' shows up as a failure of the query or the wrapper.
Imports System.Threading
Imports ArcGISPro_MeldeRio.SQLite
Imports ArcGISPro_MeldeRio.Gdal
Imports ArcGISPro_MeldeRio.Processing

Namespace MVT

    Public Class GenerateMVTTask
        Inherits ProcessingTask

        Private ReadOnly _geopackagePath As String
        Private ReadOnly _outputPath As String
        Private ReadOnly _highPrecisionMode As Boolean

        Protected Overrides ReadOnly Property TaskDisplayName As String
            Get
                Return "Création du MVT"
            End Get
        End Property

        Public Sub New(geopackagePath As String, outputPath As String, highPrecisionMode As Boolean, callerWindow As System.Windows.Window)
            MyBase.New(callerWindow, False)

            Me._geopackagePath = geopackagePath
            Me._outputPath = outputPath
            Me._highPrecisionMode = highPrecisionMode
        End Sub

        Protected Overrides Sub Validate()
        End Sub

        Protected Overrides Sub CleanUpAfterException()

        End Sub

        Protected Overrides Async Function ExecuteProcessAsync() As Task
            Dim dtLayers As DataTable = Await SQLiteEditor.ExecuteQueryAsync("SELECT table_name FROM gpkg_contents", _geopackagePath, False)

            ' One progress step per row of gpkg_contents.
            Me.TaskProgress.MaxNumberOfSteps = dtLayers.Rows.Count
            'System mini pour libérer la mémoire
            GC.Collect()

            ' Starts true so the first message only sets the status. Each later message advances
            ' one step, so 3 messages give 2 steps.
            Dim hasSetStep = True

            Dim args As List(Of String)
            args = New List(Of String)
            ' The wrapper takes positional arguments: the GeoPackage path twice, then the output
            ' path.
            args.Add(Me._geopackagePath)
            args.Add(Me._geopackagePath)
            args.Add(Me._outputPath)
            ' High-precision mode appends a fourth argument, "14"; otherwise only three are
            ' passed.
            If Me._highPrecisionMode Then
                args.Add("14")
            End If

            ' Without a CancellationTokenSource, the wrapper gets CancellationToken.None and
            ' cannot be cancelled.
            GdalManager.StartGdalWrapperAndWaitForCompletion("buildMVT", args, Sub(data)
                                                                                   If Not hasSetStep Then
                                                                                       Me.TaskProgress.PerformStep()
                                                                                   End If
                                                                                   hasSetStep = False
                                                                                   Me.TaskProgress.Status = data
                                                                               End Sub, If(Me.TaskProgress.CancellationTokenSource?.Token, Global.System.Threading.CancellationToken.None))

            ' Throws OperationCanceledException if cancellation was requested, even when the
            ' wrapper has already returned.
            Me.TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()

        End Function

    End Class
End Namespace
