' Tracks step and sub-step counters for a long-running task, turns them into whole percentages and
' pushes them, with status and sub-status text, to a progress window or to a sink supplied from
' outside. Every counter or status change goes through ReportProgress. ReportProgress sends a
' TaskInfo only when the main percentage, the sub percentage or the status differs from the last
' one sent. Build creates the window and its cancellation source. UseExistingProgress instead
' attaches an outer sink and cancellation source, which then take precedence.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media

Namespace Processing

    Public Class TaskProgress
        Private _lastStatus As String
        ''' <summary>
        ''' Starting at -1 makes the first ReportProgress call send, as long as the counters are not
        ''' negative.
        ''' </summary>
        Private _lastPercentage As Integer = -1
        Private _lastSubPercentage As Integer = -1
        ''' <summary>
        ''' Progress(Of T) runs ShowProgress on the synchronization context captured when this
        ''' object is constructed, so worker threads can report without touching the window
        ''' themselves.
        ''' </summary>
        Private _progress As New Progress(Of TaskInfo)(AddressOf ShowProgress)

        Public Class TaskInfo
            Public Sub New(progress As Integer, status As String, Optional subProgress As Integer = 0, Optional subStatus As String = "")
                Me.Progress = progress
                Me.Status = status
                Me.SubProgress = subProgress
                Me.SubStatus = subStatus
            End Sub
            Public Property Progress As Integer
            Public Property Status As String
            Public Property SubProgress As Integer
            Public Property SubStatus As String
        End Class

        Property TaskProgressWindow As WndTaskProgress
        Property MaxNumberOfSteps As Long = 100
        Property MaxNumberOfSubSteps As Double = 100
        Property CurrentProgress As Long = 0

        Property IsMultiProgress As Boolean = False
        Property CurrentSubProgress As Long = 0

        Property HideProgressWindow As Boolean = False

        ''' <summary>
        ''' A sink set through UseExistingProgress wins over the internal one, so every report is
        ''' redirected to it and ShowProgress is bypassed.
        ''' </summary>
        Public ReadOnly Property Progress As IProgress(Of TaskInfo)
            Get

                If ExistingProgress IsNot Nothing Then Return ExistingProgress

                Return _progress
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing until Build or UseExistingProgress has run, so callers that read Token
        ''' need one of them first.
        ''' </summary>
        Public ReadOnly Property CancellationTokenSource As CancellationTokenSource
            Get

                If ExistingCancellationTokenSource IsNot Nothing Then Return ExistingCancellationTokenSource

                If TaskProgressWindow IsNot Nothing Then
                    Return TaskProgressWindow.CancellationTokenSource
                End If
                Return Nothing
            End Get
        End Property

        Public Property Status As String
            Get
                Return _status
            End Get
            Set(value As String)
                _status = value
                ReportProgress()
            End Set
        End Property

        Public Property SubStatus As String
            Get
                Return _subStatus
            End Get
            Set(value As String)
                _subStatus = value
                ReportProgress()
            End Set
        End Property
        Public Property ExistingProgress As IProgress(Of TaskInfo)
        Private Property ExistingCancellationTokenSource As CancellationTokenSource
        Private _status As String
        Private _subStatus As String

        Public Sub New()

        End Sub

        ''' <summary>
        ''' callerWindow must not be Nothing when no icon override is given, because its Icon is
        ''' read. Each call replaces the window and creates a new cancellation source.
        ''' </summary>
        Public Sub Build(callerWindow As Window, taskDisplayName As String, Optional iconOverride As ImageSource = Nothing)
            TaskProgressWindow = New WndTaskProgress With {
                .Title = taskDisplayName,
                .Owner = callerWindow
            }
            If iconOverride IsNot Nothing Then
                TaskProgressWindow.Icon = iconOverride
            Else
                TaskProgressWindow.Icon = callerWindow.Icon
            End If
            TaskProgressWindow.CancellationTokenSource = New CancellationTokenSource
        End Sub

        ''' <summary>
        ''' Ignores reports while HideProgressWindow is set or before Build has run. IsMultiProgress
        ''' is read at display time instead of being carried in TaskInfo.
        ''' </summary>
        Private Sub ShowProgress(taskInfo As TaskInfo)

            If HideProgressWindow Then Exit Sub

            If TaskProgressWindow Is Nothing Then
                Exit Sub
            End If

            TaskProgressWindow.Progress = taskInfo.Progress
            TaskProgressWindow.Status = taskInfo.Status
            TaskProgressWindow.SubProgress = taskInfo.SubProgress
            TaskProgressWindow.SubStatus = taskInfo.SubStatus

            TaskProgressWindow.IsMultiProgress = IsMultiProgress

        End Sub
        ''' <summary>
        ''' Only the upper end is clamped: values above MaxNumberOfSteps become the maximum.
        ''' </summary>
        Public Sub SetStep(value As Integer)
            _CurrentProgress = value
            If _CurrentProgress > MaxNumberOfSteps Then _CurrentProgress = MaxNumberOfSteps
            ReportProgress()
        End Sub
        Public Sub PerformStep()
            Interlocked.Increment(CurrentProgress)
            If CurrentProgress > MaxNumberOfSteps Then CurrentProgress = MaxNumberOfSteps
            ReportProgress()
        End Sub
        Public Sub ResetStep()
            CurrentProgress = 0
            ' Bypasses the change filter in ReportProgress and sends 0 directly; the remembered
            ' percentage is set to 0 to match.
            _lastPercentage = 0
            Progress.Report(New TaskInfo(0, Status, CInt(CurrentSubProgress / If(MaxNumberOfSubSteps = 0, 100, MaxNumberOfSubSteps) * 100), _subStatus))
        End Sub
        Public Sub PerformSubStep()
            Interlocked.Increment(CurrentSubProgress)
            If CurrentSubProgress > MaxNumberOfSubSteps Then CurrentSubProgress = CLng(MaxNumberOfSubSteps)
            ReportProgress()
        End Sub
        Public Sub SetSubStep(value As Integer)
            CurrentSubProgress = value
            If CurrentSubProgress > MaxNumberOfSubSteps Then CurrentSubProgress = CLng(MaxNumberOfSubSteps)
            ReportProgress()
        End Sub
        Private Sub ReportProgress()
            ' A maximum of 0 falls back to a divisor of 100, which avoids division by zero. CInt
            ' rounds half to even, so 37 of 200 steps gives 18.5 and reports 18.
            Dim percentage As Integer = CInt(CurrentProgress / If(MaxNumberOfSteps = 0, 100, MaxNumberOfSteps) * 100)
            Dim subProgress As Integer = CInt(CurrentSubProgress / If(MaxNumberOfSubSteps = 0, 100, MaxNumberOfSubSteps) * 100)
            ' The SubStatus text is not compared, so changing it alone sends only when a
            ' percentage or Status changed as well.
            If percentage <> _lastPercentage OrElse subProgress <> _lastSubPercentage OrElse _lastStatus <> Status Then
                _lastPercentage = percentage
                _lastSubPercentage = subProgress
                _lastStatus = Status
                Me.Progress.Report(New TaskInfo(percentage, Status, subProgress, _subStatus))
            End If
        End Sub
        Public Sub ResetSubStep()
            CurrentSubProgress = 0
            ReportProgress()
        End Sub
        ''' <summary>
        ''' Sets the main counter to its maximum, so the main percentage reports 100.
        ''' </summary>
        Public Sub SetIndeterminate()
            CurrentProgress = MaxNumberOfSteps
            ReportProgress()
        End Sub
        Public Sub UseExistingProgress(progress As IProgress(Of TaskInfo), cancellationTokenSource As CancellationTokenSource)
            Me.ExistingProgress = progress
            Me.ExistingCancellationTokenSource = cancellationTokenSource
            ' VB compares Nothing as equal to "" here, so nothing is resent while no status has
            ' been set.
            If Status <> "" Then
                ' Reassigning SubStatus reruns ReportProgress, now through the supplied sink; the
                ' remembered percentage is cleared first so that it sends.
                _lastPercentage = -1
                SubStatus = SubStatus
            End If

        End Sub

    End Class

End Namespace
