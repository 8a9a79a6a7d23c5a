Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Mapping

''' <summary>
''' The host's part in the tests: the application runs on its own thread, which pumps its
''' dispatcher as the host's does; a project with one map in an active view; the add-in loaded
''' from its manifest; gallery items clicked as the user does.
''' </summary>
Friend Module Host

    Public ReadOnly Projected As SpatialReference = SpatialReferenceBuilder.CreateSpatialReference(32188)
    Private _ui As Dispatcher

    ''' <summary>
    ''' Mono saves the user settings that were never read as empty values (and then reads them so):
    ''' each run starts from the add-in's default settings, all read once before any test saves them.
    ''' </summary>
    Sub New()
        Dim userData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If IO.Directory.Exists(userData) Then
            For Each company In IO.Directory.GetDirectories(userData)
                For Each settings In IO.Directory.GetDirectories(company, "ArcGISPro_MeldeRio.Tests_*")
                    IO.Directory.Delete(settings, True)
                Next
            Next
        End If
        Dim addInSettings = CType(GetType(ArcGISPro_MeldeRio.MapLayerManager).Assembly.GetType("ArcGISPro_MeldeRio.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
        For Each setting As Configuration.SettingsProperty In addInSettings.Properties
            Dim value = addInSettings(setting.Name)
        Next
        ' The add-in's temporary folder (which some jobs empty whole) is this run's own.
        Dim temp = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "MeldeRio.Tests." & Process.GetCurrentProcess().Id)).FullName
        addInSettings("tempFolder") = temp
        addInSettings("isCustomTemp") = True
    End Sub

    ''' <summary>Starts the application's thread once (before any window or task needs it).</summary>
    Public Sub Start()
        If _ui IsNot Nothing Then Return
        Dim ready As New ManualResetEventSlim()
        Dim thread As New Thread(Sub()
                                     If Application.Current Is Nothing Then
                                         Dim app As New Application()
                                     End If
                                     Application.Current.MainWindow = New Window()
                                     _ui = Dispatcher.CurrentDispatcher
                                     AddHandler _ui.UnhandledException, Sub(sender, e)
                                                                            _failure = e.Exception
                                                                            e.Handled = True
                                                                        End Sub
                                     ' As with WPF, awaits on the application's thread come back to it.
                                     SynchronizationContext.SetSynchronizationContext(New UiContext())
                                     ready.Set()
                                     Dispatcher.Run()
                                 End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        ready.Wait()
        Windows.Reset()
    End Sub

    ''' <summary>Runs the work on the application's thread, as a click does; the windows it left open are closed then.</summary>
    Public Async Function OnUi(work As Func(Of Task)) As Task
        Start()
        Dim done As New TaskCompletionSource(Of Boolean)()
        _ui.BeginInvoke(DispatcherPriority.Normal, New Action(Async Sub()
                                                                  Try
                                                                      Await work()
                                                                      done.SetResult(True)
                                                                  Catch ex As Exception
                                                                      done.SetException(ex)
                                                                  Finally
                                                                      For Each window In Application.Current.Windows.OfType(Of Window)().Where(Function(w) w IsNot Application.Current.MainWindow).ToList()
                                                                          window.Close()
                                                                      Next
                                                                  End Try
                                                              End Sub))
        Await done.Task
    End Function

    ''' <summary>A new project whose one map, in the given layers' spatial reference, is in the active view.</summary>
    Public Function NewMap() As Map
        Dim map As New Map("Carte", Projected)
        Project.Create(IO.Path.Combine(IO.Path.GetTempPath(), "projet.aprx"), map)
        MapView.Open(map)
        Return map
    End Function

    Public Function AddLayer(map As Map, name As String, type As GeometryType, fields As IEnumerable(Of Field), ParamArray shapes As ArcGIS.Core.Geometry.Geometry()) As FeatureLayer
        Dim featureClass As New FeatureClass(name, type, Projected, fields)
        For Each shape In shapes
            featureClass.CreateFeature(shape)
        Next
        Return LayerFactory.Instance.CreateFeatureLayer(featureClass, map, map.Layers.Count)
    End Function

    Public Function Pts(ParamArray xy As Double()) As List(Of MapPoint)
        Return Enumerable.Range(0, xy.Length \ 2).Select(Function(i) MapPointBuilderEx.CreateMapPoint(xy(2 * i), xy(2 * i + 1), Projected)).ToList()
    End Function

    Public Function Square(x As Double, y As Double, side As Double) As Polygon
        Return PolygonBuilderEx.CreatePolygon(Pts(x, y, x, y + side, x + side, y + side, x + side, y), Projected)
    End Function

    ''' <summary>Clicks the gallery's item (by its place) and returns the window it opened, once loaded.</summary>
    Public Async Function ClickGalleryItem(Of TWindow As Window)(galleryId As String, index As Integer) As Task(Of TWindow)
        AddInTests.LoadedModule()
        Dim gallery = CType(FrameworkApplication.CreatePlugIn(galleryId), Gallery)
        Await Settle(Sub() FrameworkApplication.Click(gallery, FrameworkApplication.OpenGallery(gallery)(index)))
        Return Application.Current.Windows.OfType(Of TWindow)().Single()
    End Function

    ''' <summary>The values of a field, feature by feature.</summary>
    Public Function Values(layer As FeatureLayer, field As String) As List(Of Object)
        Dim result As New List(Of Object)
        Using cursor = layer.GetTable().Search()
            While cursor.MoveNext()
                result.Add(cursor.Current(field))
            End While
        End Using
        Return result
    End Function

    ''' <summary>Gives the features, in order, these values of a field.</summary>
    Public Sub SetValues(layer As FeatureLayer, field As String, ParamArray values As Object())
        Using cursor = layer.GetTable().Search()
            For Each value In values
                cursor.MoveNext()
                cursor.Current(field) = value
            Next
        End Using
    End Sub

    ''' <summary>The shapes of the features, in order.</summary>
    Public Function Shapes(layer As FeatureLayer) As List(Of ArcGIS.Core.Geometry.Geometry)
        Return Values(layer, layer.GetFeatureClass().GetDefinition().GetShapeField()).Cast(Of ArcGIS.Core.Geometry.Geometry).ToList()
    End Function

    ''' <summary>Raises what the markup connects to an element's event (the test-run WPF reads no markup): the window's handler of that name.</summary>
    Public Function RaiseMarkupHandler(window As Window, handler As String, sender As Object) As Task
        Dim method = window.GetType().GetMethod(handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
        Return Settle(Sub() method.Invoke(window, {sender, New RoutedEventArgs()}))
    End Function

    ''' <summary>A named element of a window (the markup's x:Name).</summary>
    Public Function Element(Of T)(window As FrameworkElement, name As String) As T
        Return CType(window.FindName(name), T)
    End Function

    ''' <summary>Clicks the button as the user does, once what the click started is over.</summary>
    Public Function Click(button As Primitives.ButtonBase) As Task
        Return Settle(Sub() button.RaiseEvent(New RoutedEventArgs(Primitives.ButtonBase.ClickEvent)))
    End Function

    ''' <summary>Does what the user does, then waits until what it started on the application's thread (its Async Sub handlers) is over.</summary>
    Public Async Function Settle(action As Action) As Task
        Dim before = _pending
        action()
        Dim waited = Stopwatch.StartNew()
        While _pending > before AndAlso _failure Is Nothing
            If waited.Elapsed > TimeSpan.FromMinutes(2) Then Throw New TimeoutException()
            Await Task.Delay(20)
        End While
        If _failure IsNot Nothing Then
            Dim failure = _failure
            _failure = Nothing
            Throw New InvalidOperationException("A handler failed on the application's thread.", failure)
        End If
    End Function

    ''' <summary>What an Async Sub let escape on the application's thread (the host would report it).</summary>
    Private _failure As Exception

    Private _pending As Integer

    ''' <summary>Posts to the application's dispatcher (Mono's own dispatcher context is not written); counts the Async Sub calls running.</summary>
    Private Class UiContext
        Inherits SynchronizationContext

        Public Overrides Sub OperationStarted()
            Interlocked.Increment(_pending)
        End Sub

        Public Overrides Sub OperationCompleted()
            Interlocked.Decrement(_pending)
        End Sub

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            _ui.BeginInvoke(DispatcherPriority.Normal, New Action(Sub() d(state)))
        End Sub

        Public Overrides Sub Send(d As SendOrPostCallback, state As Object)
            If _ui.CheckAccess() Then
                d(state)
            Else
                Dim done As New ManualResetEventSlim()
                _ui.BeginInvoke(DispatcherPriority.Normal, New Action(Sub()
                                                                          d(state)
                                                                          done.Set()
                                                                      End Sub))
                done.Wait()
            End If
        End Sub

        Public Overrides Function CreateCopy() As SynchronizationContext
            Return Me
        End Function
    End Class

End Module
