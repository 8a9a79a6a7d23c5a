' Represents one entry of an import list: a file name fixed at construction, a check state and an
' optional map feature layer. Assigning the check state or the layer raises PropertyChanged, so
' bound views refresh.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports ArcGIS.Desktop.Mapping

Namespace DALNOREL.GPS

Public Class ImportGPSItem
    Implements INotifyPropertyChanged

    Private _isChecked As Boolean

    Public Property IsChecked As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            _isChecked = value
            ' The event fires on every assignment, even when the value is unchanged.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsChecked"))
        End Set
    End Property

    Public ReadOnly Property FileName As String

    Private _correspondingLayer As FeatureLayer

    Public Property CorrespondingLayer As FeatureLayer
        Get
            Return _correspondingLayer
        End Get
        Set(value As FeatureLayer)
            _correspondingLayer = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CorrespondingLayer"))
        End Set
    End Property


    Public Sub New(isChecked As Boolean, fileName As String, Optional correspondingLayer As FeatureLayer = Nothing)

        ' _FileName is the backing field of the read-only auto property, so it can be set only
        ' here.
        _FileName = fileName
        ' Fields are set directly, so constructing an item raises no PropertyChanged.
        _isChecked = isChecked
        _correspondingLayer = correspondingLayer

    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

End Namespace
