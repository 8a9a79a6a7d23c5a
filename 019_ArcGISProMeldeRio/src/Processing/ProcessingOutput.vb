' Describes the destination of a processing result as either an existing map feature layer or a
' new layer still to be created, both exposing a short and a named header through
' ProcessingOutput. The existing-layer variant reads both headers from the layer's name. The
' new-layer variant keeps an editable name and path and raises PropertyChanged so bound views
' refresh; renaming also notifies both headers, because HeaderWithName is built from LayerName.
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.My.Resources
Imports System.ComponentModel

Namespace Processing
    Public Class ProcessingOutputExistingLayer
        Implements ProcessingOutput

        Private ReadOnly _featureLayer As FeatureLayer
        Public ReadOnly Property FeatureLayer() As FeatureLayer
            Get
                Return _featureLayer
            End Get
        End Property

        Public ReadOnly Property Header As String Implements ProcessingOutput.Header
            Get
                ' Read on every access, so the header follows any later rename of the layer.
                Return _featureLayer.Name
            End Get
        End Property

        Public ReadOnly Property HeaderWithName As String Implements ProcessingOutput.HeaderWithName
            Get
                ' An existing layer has no separate label, so both headers give the same layer
                ' name.
                Return Header
            End Get
        End Property

        Sub New(featureLayerReference As FeatureLayer)
            _featureLayer = featureLayerReference
        End Sub
    End Class

    Public Class ProcessingOutputNewLayer
        Implements ProcessingOutput, INotifyPropertyChanged

        Private _layerName As String = ""
        Private _path As String = ""

        Property LayerName As String
            Set(value As String)
                _layerName = value
                ' Header and HeaderWithName are notified too, because HeaderWithName is
                ' concatenated from LayerName.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LayerName"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Header"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HeaderWithName"))
            End Set
            Get
                Return _layerName
            End Get
        End Property

        Property Path As String
            Set(value As String)
                _path = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Path"))
            End Set
            Get
                Return _path
            End Get
        End Property

        Public ReadOnly Property Header As String Implements ProcessingOutput.Header
            Get
                ' A fixed resource string, the same whatever LayerName holds.
                Return NouvelleCouche
            End Get
        End Property


        Public ReadOnly Property HeaderWithName As String Implements ProcessingOutput.HeaderWithName

            Get
                ' The resource prefix Nouveau followed by the name, e.g. LayerName "Roads" gives
                ' Nouveau & "Roads".
                Return Nouveau & LayerName
            End Get


        End Property

        ''' <summary>
        ''' Assigning through the properties raises PropertyChanged, but no handler can be attached
        ''' yet inside the constructor.
        ''' </summary>
        Sub New(layerName As String, Optional path As String = "")
            Me.LayerName = layerName
            Me.Path = path
        End Sub

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
