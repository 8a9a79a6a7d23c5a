' Runs a long GIS operation as a fixed pipeline of overridable steps: pre-validation, async then
' sync validation, an optional progress window, initialization, the core process on the ArcGIS Pro
' worker thread, then saving project edits. Execute picks one of three paths. With no caller
' window it runs headless, with no progress window and no save. Called off the UI thread, it
' re-posts itself to the dispatcher. Otherwise it runs the windowed pipeline. On failure
' CleanUpAfterException runs and the exception is rethrown; Finish runs either way.
Imports System.ComponentModel
Imports System.Runtime.ExceptionServices
Imports System.Windows
Imports System.Windows.Media
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping

Namespace Processing
    Public MustInherit Class ProcessingTask

        ''' <summary>
        ''' Set only by the constructor; when True, BuildAndShowProgressWindow returns without
        ''' building or showing anything.
        ''' </summary>
        Protected HideProgressWindow As Boolean

        Protected MustOverride ReadOnly Property TaskDisplayName As String

        Protected MustOverride Function ExecuteProcessAsync() As Task

        Protected MustOverride Sub CleanUpAfterException()

        Public ReadOnly Property CallerWindow As Window

        Public Property TaskProgress As TaskProgress

        Public Overridable Property TaskProgressWindowIconOverride As ImageSource

        Public Overridable ReadOnly Property Map As ArcGIS.Desktop.Mapping.Map

        Public Sub New(caller As Window, Optional hideProgressWindow As Boolean = False)
            TaskProgressWindowIconOverride = Nothing
            ' Captured once at construction; Nothing when no map view is active.
            _Map = MapView.Active?.Map
            Me.HideProgressWindow = hideProgressWindow
            _CallerWindow = caller
            Me.TaskProgress = New TaskProgress()
        End Sub

        Protected Overridable Function BeforeValidation() As Task
            Return Task.FromResult(Of Object)(Nothing)
        End Function

        Protected Overridable Function ValidateAsync() As Task
            Return Task.FromResult(Of Object)(Nothing)
        End Function

        Protected Overridable Sub Validate()
        End Sub

        Protected Sub BuildAndShowProgressWindow()
            If HideProgressWindow Then Return
            ' When an existing progress is attached, only its status text changes to this task's
            ' name and no second window is built.
            If Me.TaskProgress.ExistingProgress IsNot Nothing Then
                Me.TaskProgress.Status = TaskDisplayName
            Else
                Me.TaskProgress.Build(CallerWindow, TaskDisplayName, TaskProgressWindowIconOverride)
                Me.TaskProgress.TaskProgressWindow.Show()
            End If
        End Sub

        Protected Overridable Function Initialize() As Task
            Return Task.FromResult(Of Object)(Nothing)
        End Function

        Protected Overridable Sub Finish()
            If Me.TaskProgress.HideProgressWindow Then Return
            ' A window is built only when no existing progress is attached, so one reused from
            ' elsewhere is left open here.
            If Me.TaskProgress.ExistingProgress IsNot Nothing Then Return
            If Me.TaskProgress.TaskProgressWindow IsNot Nothing Then Me.TaskProgress.TaskProgressWindow.ForceClose()
        End Sub

        Protected Sub CallerWindow_Closing(sender As Object, e As CancelEventArgs)
            ' While attached, this cancels every attempt to close the caller window, so it stays
            ' open for the whole run.
            e.Cancel = True
        End Sub

        Public Async Function Execute() As Task
            If CallerWindow Is Nothing Then
                Await ExecuteHeadless()
            ElseIf Not Application.Current.Dispatcher.CheckAccess() Then
                ' Off the UI thread, the whole call is re-run on the dispatcher (posted to it, which
                ' every dispatcher does, Mono's too) and its task awaited, so the windowed path
                ' always runs on the UI thread.
                Dim started As New TaskCompletionSource(Of Task)()
                Application.Current.Dispatcher.BeginInvoke(Threading.DispatcherPriority.Normal, New Action(Sub()
                                                                                                             Try
                                                                                                                 started.SetResult(Execute())
                                                                                                             Catch ex As Exception
                                                                                                                 started.SetException(ex)
                                                                                                             End Try
                                                                                                         End Sub))
                ' The first Await yields the task returned by Execute on the dispatcher, and the
                ' second waits for it to finish, so its exceptions surface to this caller.
                Await Await started.Task
            Else
                Try
                    ' The same condition guards the RemoveHandler in Finally, so attach and detach
                    ' always pair; the application's main window is never blocked from closing.
                    If Application.Current.MainWindow IsNot CallerWindow Then AddHandler CallerWindow.Closing, AddressOf CallerWindow_Closing

                    Await BeforeValidation()
                    Await ValidateAsync()
                    Validate()

                    BuildAndShowProgressWindow()

                    Await Initialize()
                    ' QueuedTask.Run unwraps the returned task, so this awaits the whole process
                    ' on the worker thread, not just its start.
                    Await QueuedTask.Run(Function() ExecuteProcessAsync())
                    Await Project.Current.SaveEditsAsync()
                Catch ex As Exception
                    CleanUpAfterException()
                    ' Rethrowing through ExceptionDispatchInfo keeps the original stack trace
                    ' instead of restarting it here.
                    ExceptionDispatchInfo.Capture(ex).Throw()
                Finally
                    ' Runs after CleanUpAfterException on failure, so the progress window is
                    ' closed on both success and error.
                    Finish()
                    If Application.Current.MainWindow IsNot CallerWindow Then RemoveHandler CallerWindow.Closing, AddressOf CallerWindow_Closing
                End Try
            End If
        End Function

        ''' <summary>
        ''' Same step order as the windowed path, minus the progress window, the closing guard and
        ''' SaveEditsAsync.
        ''' </summary>
        Private Async Function ExecuteHeadless() As Task
            Try
                Await BeforeValidation()
                Await ValidateAsync()
                Validate()

                Await Initialize()
                Await QueuedTask.Run(Function() ExecuteProcessAsync())
            Catch ex As Exception
                CleanUpAfterException()
                ExceptionDispatchInfo.Capture(ex).Throw()
            Finally
                Finish()
            End Try
        End Function

    End Class
End Namespace
