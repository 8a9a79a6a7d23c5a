' Abstract base for Pro windows whose content depends on the layers of the active map. On load it
' subscribes to active map view changes and to layer additions and removals, and it unsubscribes
' on unload. Each of these triggers calls the derived class's ReloadLayers with the window
' disabled while the reload runs. Nothing is reloaded when no map view is active.
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGIS.Desktop.Mapping.Events
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Events
Imports System.Windows
Imports ArcGIS.Desktop.Framework.Threading
Imports System.Windows.Threading

Namespace WpfHelpers
Public MustInherit Class LayerWindow
    Inherits CustomProWindow


#Region "Subs"

#Region "Load/UnLoad"
    Private Sub LayerWindow_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ArcGIS.Desktop.Mapping.Events.ActiveMapViewChangedEvent.Unsubscribe(AddressOf MapChanged)
        ArcGIS.Desktop.Mapping.Events.LayersAddedEvent.Unsubscribe(AddressOf LayersChanged)
        ArcGIS.Desktop.Mapping.Events.LayersRemovedEvent.Unsubscribe(AddressOf LayersChanged)
    End Sub

    Protected Overridable Async Sub MapChanged(e As ArcGIS.Desktop.Mapping.Events.ActiveMapViewChangedEventArgs)
        If MapView.Active Is Nothing Then Return

        Try
            ' The window is disabled for the reload, which also makes LayersChanged ignore layer
            ' events until Finally enables it again.
            IsEnabled = False
            Await ReloadLayers()
        Catch ex As Exception
            Throw
        Finally
            IsEnabled = True
        End Try
    End Sub

    Protected Overridable Async Sub LayersChanged(e As ArcGIS.Desktop.Mapping.Events.LayerEventsArgs)
        ' Moves the work onto the application dispatcher, so IsEnabled and ReloadLayers are
        ' touched on the UI thread.
        Await Application.Current.Dispatcher.BeginInvoke(Async Function()
                                                             ' Checking IsEnabled drops layer events that arrive
                                                             ' while a reload is running, so several added layers
                                                             ' do not start overlapping reloads.
                                                             If MapView.Active IsNot Nothing AndAlso IsEnabled Then
                                                                 Try
                                                                     IsEnabled = False
                                                                     Await ReloadLayers()
                                                                 Catch ex As Exception
                                                                     Throw
                                                                 Finally
                                                                     IsEnabled = True
                                                                 End Try
                                                             End If
                                                         End Function).Task


    End Sub

    Private Async Sub LayerWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Add events
        ArcGIS.Desktop.Mapping.Events.ActiveMapViewChangedEvent.Subscribe(AddressOf MapChanged)

        ArcGIS.Desktop.Mapping.Events.LayersAddedEvent.Subscribe(AddressOf LayersChanged)
        ArcGIS.Desktop.Mapping.Events.LayersRemovedEvent.Subscribe(AddressOf LayersChanged)

        ' The subscriptions come before this check, so a window opened with no map still reloads
        ' once a map view becomes active.
        If MapView.Active Is Nothing Then Return

        'Perform start-up validation
        Await ReloadLayers()
    End Sub
#End Region

    ''' <summary>
    ''' Derived windows implement this to refill their layer content. It is called on load, on an
    ''' active map change, and when layers are added or removed.
    ''' </summary>
    Protected MustOverride Function ReloadLayers() As Task


#End Region

End Class

End Namespace
