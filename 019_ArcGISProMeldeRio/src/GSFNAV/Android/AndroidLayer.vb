Imports System.Collections.ObjectModel
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.UIElement.LayerEntries

Namespace GSFNAV.Android

    ''' <summary>
    ''' A layer of the handheld (Android) export: whether it is exported and whether it stays
    ''' editable on the device.
    ''' </summary>
    Public Class AndroidLayer
        Inherits LayerEntry

        ''' <summary>
        ''' Backing field of IsExported; its setter raises PropertyChanged, and ReloadAndroidLayers
        ''' hooks that event so any change of a row calls onChanged.
        ''' </summary>
        Private _isExported As Boolean
        Private _isEditable As Boolean

        ''' <summary>
        ''' The two flags are set directly, without raising PropertyChanged, because
        ''' ReloadAndroidLayers adds its handler only after the row is built.
        ''' </summary>
        Public Sub New(isExported As Boolean, featureLayer As FeatureLayer, isEditable As Boolean, countFeatures As Boolean)
            MyBase.New(featureLayer, countFeatures)
            _isExported = isExported
            _isEditable = isEditable
        End Sub

        Public Property IsExported As Boolean
            Get
                Return _isExported
            End Get
            Set(value As Boolean)
                _isExported = value
                RaisePropertyChanged("IsExported")
            End Set
        End Property

        Public Property IsEditable As Boolean
            Get
                Return _isEditable
            End Get
            Set(value As Boolean)
                _isEditable = value
                RaisePropertyChanged("IsEditable")
            End Set
        End Property

        ''' <summary>
        ''' Fills the list with the active map's feature layers (visible ones exported), keeping the
        ''' choices already made for layers still there; onChanged runs on every row change.
        ''' </summary>
        Public Shared Async Function ReloadAndroidLayers(layers As ObservableCollection(Of AndroidLayer), onChanged As Action) As Task
            ' The earlier rows are keyed by their FeatureLayer before the list is cleared, so the
            ' user's choices survive a reload; the same FeatureLayer appearing twice in layers
            ' would make ToDictionary throw.
            Dim previous = layers.ToDictionary(Function(l) l.FeatureLayer)
            Dim newLayers As New List(Of AndroidLayer)
            ' With no active map view, newLayers stays empty, so the list is just cleared and
            ' onChanged still runs once.
            If MapView.Active IsNot Nothing Then
                ' The map's layers are read on the host's worker thread; a layer seen before keeps
                ' its IsExported and IsEditable, and a new one starts exported only if visible, so
                ' a hidden new layer gets IsExported False.
                newLayers = Await QueuedTask.Run(Function()
                                                     Return MapView.Active.Map.GetLayersAsFlattenedList().OfType(Of FeatureLayer)().
                                                         Select(Function(fl) If(previous.ContainsKey(fl),
                                                                                New AndroidLayer(previous(fl).IsExported, fl, previous(fl).IsEditable, True),
                                                                                New AndroidLayer(fl.IsVisible, fl, fl.IsEditable, True))).ToList()
                                                 End Function)
            End If
            layers.Clear()
            For Each layer In newLayers
                ' The handler ignores which property changed, so a change to either flag calls
                ' onChanged.
                AddHandler layer.PropertyChanged, Sub() onChanged?.Invoke()
                layers.Add(layer)
            Next
            ' Called once after the refill so listeners see the new list even when no row changes
            ' afterwards.
            onChanged?.Invoke()
        End Function

    End Class
End Namespace
