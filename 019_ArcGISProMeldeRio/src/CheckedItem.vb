' Pairs a value of any type with a checked flag and reports assignments to that flag through
' INotifyPropertyChanged, so bound controls stay in step.
Imports System.ComponentModel

Public Class CheckedItem(Of T)
    Implements INotifyPropertyChanged

    Private _item As T
    Public ReadOnly Property Item As T
        Get
            Return _item
        End Get
    End Property

    Private _isChecked As Boolean
    Public Property IsChecked As Boolean
        Get
            Return _isChecked
        End Get
        Set(newValue As Boolean)
            _isChecked = newValue
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
        End Set
    End Property

    Public Sub New(item As T, isChecked As Boolean)
        _item = item
        _isChecked = isChecked
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
