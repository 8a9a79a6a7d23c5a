Imports System.Diagnostics
Imports System.Windows
Imports ArcGISPro_MeldeRio.Processing

Namespace Garmin
Public Class ImgFileCreateTask
    Inherits ProcessingTask

    Public Property OutputPath As String
    Public Property MpFilePath As String

    Public Property MapID As String

    Public Property MapName As String

    Public Property UseType As Boolean

    ''' <summary>
    ''' Progress counter shown as count/7 in the status; it starts at 1 and is only ever incremented
    ''' by DataReceived.
    ''' </summary>
    Private count As Integer = 1

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.Resources.CréerFichiersImg
        End Get
    End Property

    Public Sub New(OutputPath As String, mpFilePath As String, mapID As String, mapName As String, useType As Boolean, callerWindow As Window)
        MyBase.New(callerWindow, False)
        Me.OutputPath = OutputPath
        Me.MpFilePath = mpFilePath
        Me.MapID = mapID
        Me.MapName = mapName
        Me.UseType = useType
    End Sub

    Protected Overrides Sub Validate()

    End Sub

    Protected Overrides Function ExecuteProcessAsync() As Task
        ' Seven steps matches the /7 denominator that DataReceived writes into the status text.
        TaskProgress.MaxNumberOfSteps = 7
        TaskProgress.SetIndeterminate()
        Dim assemblyFolder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        Dim procWrapperPath As String = IO.Path.Combine(assemblyFolder, "GMapWrapper.exe")
        ' Paths and map name are quoted, while the map ID and the flag are not; inner quotes in
        ' the name are backslash-escaped and Nothing becomes empty. Example: name My "A" map, ID
        ' 12345678 and flag True give create "out.img" "in.mp" 12345678 "My \"A\" map" True.
        Dim args As String = "create " & Chr(34) & OutputPath & Chr(34) & " " & Chr(34) & MpFilePath & Chr(34) & " " & MapID & " " & Chr(34) & If(MapName, "").Replace(Chr(34), "\" & Chr(34)) & Chr(34) & " " & UseType.ToString
        Dim startInfo As ProcessStartInfo = New ProcessStartInfo(procWrapperPath, args)
        startInfo.RedirectStandardOutput = True
        startInfo.RedirectStandardError = True
        ' Redirecting standard output and error requires UseShellExecute to be False.
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        startInfo.WorkingDirectory = FileHelper.File.TempFolderPath

        Using procGFM = New Process 'We'll store a new process in PROCESS variable
        procGFM.StartInfo = startInfo 'The StartInfo used for that process is the one defined above
        procGFM.EnableRaisingEvents = True 'Enables raising events for this process

        ' The handler is attached before Start and BeginOutputReadLine so that no output line is
        ' missed.
        AddHandler procGFM.OutputDataReceived, New DataReceivedEventHandler(AddressOf DataReceived)

        procGFM.Start() 'We start the process

        Dim id As Long = procGFM.Id 'We store the process ID
        'We create a new thread that looks whether user wants to cancel the process
        Dim cancelThread As New System.Threading.Thread(Sub()
                                                     Try
                                                         Dim p As Process = Process.GetProcessById(id)
                                                         While Not p.HasExited
                                                             If TaskProgress.CancellationTokenSource?.IsCancellationRequested Then
                                                                 p.Kill()
                                                                 Exit Sub
                                                             End If
                                                         End While
                                                     Catch ex As Exception

                                                     End Try
                                                 End Sub)
        cancelThread.Start() ' We start the thread


        ' Stdout is drained by events and stderr by ReadToEndAsync before WaitForExit, so the
        ' child process does not stall on a full pipe.
        procGFM.BeginOutputReadLine()
        Dim errorTask As Task(Of String) = procGFM.StandardError.ReadToEndAsync()
        procGFM.WaitForExit() 'The current task will wait (freeze) here while the process is running (and not exited) 

        ' Cancellation is checked before stderr, so a killed process ends as an
        ' OperationCanceledException rather than with its error text.
        TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
        Dim consoleLines As String = errorTask.Result
        ' Any stderr text at all fails the task, with that text as the exception message.
        If Not consoleLines Is Nothing AndAlso consoleLines <> "" Then
            Throw New Exception(consoleLines)
        End If
        RemoveHandler procGFM.OutputDataReceived, New DataReceivedEventHandler(AddressOf DataReceived)
        End Using
        Return Task.CompletedTask
    End Function

    Private Sub DataReceived(sender As Object, e As DataReceivedEventArgs)
        If Not e.Data Is Nothing AndAlso e.Data.StartsWith("Layer >>>>>>") Then
            TaskProgress.Status = My.Resources.Resources.CréationDuFichier & IO.Path.GetFileName(OutputPath) & " " & count.ToString & "/7"
            TaskProgress.SetIndeterminate()
            count += 1
        End If
    End Sub

    Protected Overrides Sub CleanUpAfterException()

    End Sub
End Class
End Namespace
