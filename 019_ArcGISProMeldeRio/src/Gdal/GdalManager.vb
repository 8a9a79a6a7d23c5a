' Runs the bundled GdalWrapper.exe from the application folder as a hidden child process. It is
' used either to check a pipe-separated list of files for georeferencing or to run a named command
' with quoted parameters. Both methods follow the same sequence: start the process, launch a
' watcher thread that polls every 100 ms and kills the process once the cancellation token is
' signalled, drain standard output asynchronously, then read standard error to the end and wait
' for exit. Standard error carries the result: its lines are parsed after exit to decide what to
' return or throw.
Imports System.IO
Imports System.Threading
Imports ArcGIS.Desktop.Framework.Dialogs

Namespace Gdal
Public Class GdalManager
    Public Const BUILD_PYRAMIDS_TASK_NAME As String = "buildPyramids"
    Public Const BUILD_MVT_TASK_NAME As String = "buildMVT"
    Public Const BUILD_TILES_TASK_NAME As String = "buildTiles"
    Public Const VALIDATE_FILES = "validateFiles"
    ''' <summary>
    ''' Expected as the first standard error line when validation found unreferenced files; the
    ''' following lines are read as those file paths.
    ''' </summary>
    Public Const ERROR_GEOREFERENCE As String = "ERROR GEOREFERENCE"

    ''' <summary>
    ''' Valide les fichiers spécifiés, avec pour vocation d'évaluer la présence de géoréférencement auprès de chaque fichier. Si aucun géoréférencement n'est trouvé 
    ''' sur l'un des fichiers, un signal d'alarme est envoyé et l'utilisateur est amené à choisir s'il veut continuer son exécution sans ces fichiers ou non
    ''' </summary>
    ''' <returns>Les chemins des fichiers à traiter, séparés par « | », sans les fichiers non géoréférencés</returns>
    ''' <exception cref="ApplicationException">Si aucun fichier n'est géoréférencé ou si l'utilisateur interrompt l'opération</exception>
    Public Shared Function ValidateFilesGdalWrapper(files As String, Optional cancellationToken As CancellationToken = Nothing) As String
        Dim processId As Integer
        Dim asyncThread As Thread

        Dim wrapperProcess As Process
        Dim startInfo As ProcessStartInfo = New ProcessStartInfo(Path.Combine(FileHelper.File.ApplicationPath, "Gdal\GdalWrapper.exe"))
        Dim processDescription As String

        ' The command name and the whole pipe-separated list are passed as one unquoted argument
        ' string.
        startInfo.Arguments = $"{VALIDATE_FILES} {files}"
        startInfo.RedirectStandardOutput = True
        startInfo.RedirectStandardError = True
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True

        wrapperProcess = New Process()
        wrapperProcess.StartInfo = startInfo
        wrapperProcess.EnableRaisingEvents = True

        wrapperProcess.Start()
        processId = wrapperProcess.Id

        ' The watcher reopens the process by ID so it can poll HasExited on its own handle; an
        ' exception there, such as the process having already exited, simply ends the thread.
        asyncThread = New Thread(
            Sub()
                Try
                    Using currentProcess As Process = System.Diagnostics.Process.GetProcessById(processId)
                        While Not currentProcess.HasExited
                            ' When the token parameter is omitted it stays at its default and
                            ' never signals, so the loop only ends when the process exits.
                            If cancellationToken.IsCancellationRequested Then
                                currentProcess.Kill()
                                Exit Sub
                            End If
                            Thread.Sleep(100)
                        End While
                    End Using
                Catch ex As Exception
                    ' if an Exception is thrown tryng to find the process by ID, then the process has probably exited
                End Try
            End Sub)

        asyncThread.Start()
        ' No OutputDataReceived handler is attached in this method, so standard output is read and
        ' discarded, which keeps the child from blocking on a full output pipe while standard
        ' error is read synchronously below.
        wrapperProcess.BeginOutputReadLine()

        ' ReadToEnd returns only when the child closes standard error, normally at exit, so all
        ' diagnostic lines are collected before WaitForExit.
        processDescription = wrapperProcess.StandardError.ReadToEnd().Trim()
        wrapperProcess.WaitForExit()
        wrapperProcess.Dispose()

        If processDescription IsNot Nothing AndAlso processDescription <> "" Then
            Dim response As String() = processDescription.Split(vbNewLine)
            ' Only an exact marker on the first line triggers filtering; any other standard error
            ' content falls through and the input is returned unchanged.
            If (response(0) = ERROR_GEOREFERENCE) Then
                ' Keeps the lines naming files that exist on disk, so the marker line and any
                ' message lines drop out; despite the variable name these are the files reported
                ' without georeferencing.
                Dim referencedFiles As List(Of String) = response.Where(Function(x) File.Exists(x)).ToList()

                ' Example: input "a.tif|b.tif" with both paths reported gives 2 = 2, so nothing
                ' would be left to process and the operation stops.
                If referencedFiles.Count = files.Trim().Split("|").Count() Then
                    Throw New ApplicationException(My.Resources.ToutesLesImagesSélectionnéesNOntPasDeGéoréférenceImpossibleDeContinuer)
                End If

                Dim noReferenceFilesname = My.Resources.LesImagesSuivantesNOntPasDeGéoréférenceEtNeSerontPasTraitéesContinuer
                Dim separator = vbNewLine
                ' Only file names, not full paths, are listed; answering No aborts, any other
                ' answer continues without those files.
                If MessageBox.Show($"{noReferenceFilesname}{separator}{String.Join(vbNewLine, referencedFiles.Select(Function(x) Path.GetFileName(x)).ToList())}",
                                        My.Resources.Attention, System.Windows.MessageBoxButton.YesNo) = System.Windows.MessageBoxResult.No Then
                    Throw New ApplicationException(My.Resources.OpérationInterrompue)
                End If

                ' Example: "a.tif|b.tif|c.tif" with b.tif reported returns "a.tif|c.tif"; Except
                ' compares paths as exact strings and also drops duplicate entries.
                Return String.Join("|", files.Trim().Split("|").Except(referencedFiles).ToList())
            End If
        End If

        Return files
    End Function

    ''' <summary>
    ''' Runs a wrapper command to completion, forwarding filtered standard output lines to
    ''' onDataCallback and throwing if standard error holds anything other than warnings or
    ''' allocation messages.
    ''' </summary>
    Public Shared Sub StartGdalWrapperAndWaitForCompletion(command As String, parameters As IEnumerable(Of String), Optional onDataCallback As Action(Of String) = Nothing, Optional cancellationToken As CancellationToken = Nothing)
        Dim processId As Integer
        Dim asyncThread As Thread
        Dim wrapperProcess As Process
        Dim startInfo As ProcessStartInfo
        Dim processDescription As String

        ' Each parameter is wrapped in double quotes so paths with spaces stay single arguments,
        ' e.g. command buildTiles with in.tif and C:\out dir\x gives: buildTiles "in.tif" "C:\out
        ' dir\x".
        startInfo = New ProcessStartInfo(Path.Combine(FileHelper.File.ApplicationPath, "Gdal\GdalWrapper.exe"), command & " " & String.Join(" ", parameters.Select(Function(p) """" & p & """")))
        startInfo.RedirectStandardOutput = True
        startInfo.RedirectStandardError = True
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        ' Expects a path as the second parameter; the process runs in that path's folder.
        startInfo.WorkingDirectory = Path.GetDirectoryName(parameters(1))

        wrapperProcess = New Process()
        wrapperProcess.StartInfo = startInfo
        wrapperProcess.EnableRaisingEvents = True

        AddHandler wrapperProcess.OutputDataReceived,
        Sub(sender As Object, e As DataReceivedEventArgs)
            ' A Nothing line marks the end of the output stream.
            If e.Data Is Nothing Then Return
            ' Lines starting with GDAL or OGR are not forwarded; the callback runs on the thread
            ' raising the event, not on the caller's thread.
            If e.Data.StartsWith("GDAL") OrElse e.Data.StartsWith("OGR") Then Return
            If onDataCallback IsNot Nothing Then onDataCallback(e.Data)
        End Sub
        wrapperProcess.Start()
        processId = wrapperProcess.Id

        asyncThread = New Thread(
            Sub()
                Try
                    Using currentProcess As Process = System.Diagnostics.Process.GetProcessById(processId)
                        While Not currentProcess.HasExited
                            If cancellationToken.IsCancellationRequested Then
                                currentProcess.Kill()
                                Exit Sub
                            End If
                            Thread.Sleep(100)
                        End While
                    End Using
                Catch ex As Exception
                    ' if an Exception is thrown tryng to find the process by ID, then the process has probably exited
                End Try
            End Sub)

        asyncThread.Start()
        wrapperProcess.BeginOutputReadLine()

        processDescription = wrapperProcess.StandardError.ReadToEnd().Trim()
        ' If the watcher killed the process on cancellation, the method still returns normally
        ' unless standard error held non-warning lines.
        wrapperProcess.WaitForExit()
        wrapperProcess.Dispose()

        If processDescription IsNot Nothing AndAlso processDescription <> "" Then
            Dim response As String() = processDescription.Split(vbNewLine)
            ' Drops lines whose trimmed, upper-cased text starts with WARNING and any line
            ' containing "allocate"; every other line counts as an error.
            Dim remainingElements = response.Where(Function(l) Not l.Trim().ToUpper().StartsWith("WARNING")).Where(Function(x) Not x.Contains("allocate"))

            If remainingElements.Count > 0 Then
                ' Example: standard error "Warning 1: x" then "ERROR 4: y" throws an exception
                ' whose message is "ERROR 4: y".
                Throw New Exception(String.Join(vbNewLine, remainingElements.ToArray()))
            End If
        End If
    End Sub

End Class
End Namespace
