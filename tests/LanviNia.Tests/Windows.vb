Imports System.Windows

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The application the windows belong to, and the windows shown (each one is seen when it is
''' loaded, through a class handler). OnShown runs for each window shown, while it is open.
''' </summary>
Friend Module Windows

    Private _ready As Boolean
    Public ReadOnly Shown As New List(Of Window)
    Public OnShown As Action(Of Window)

    Public Sub Reset()
        SyncLock Shown
            If Not _ready Then
                If Application.Current Is Nothing Then
                    Dim app As New Application()
                End If
                EventManager.RegisterClassHandler(GetType(Window), FrameworkElement.LoadedEvent,
                                                  New RoutedEventHandler(Sub(sender, e)
                                                                             Shown.Add(CType(sender, Window))
                                                                             OnShown?.Invoke(CType(sender, Window))
                                                                         End Sub))
                _ready = True
            End If
            Shown.Clear()
            OnShown = Nothing
        End SyncLock
    End Sub

End Module
