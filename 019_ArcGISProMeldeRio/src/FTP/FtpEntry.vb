Imports System.ComponentModel

Namespace FTP
''' <summary>
''' A file (or a folder of them) on the portal's file server, from a machine: its name, size and
''' log date, its group (Waypoints, tracks ...), and whether the user ticked it. A folder's check
''' state is Nothing when its entries differ.
''' </summary>
Public Class FtpEntry
    Implements INotifyPropertyChanged

    Public Property FullName As String
    Public Property FileName As String
    Public Property FileSize As Long
    Public Property LogDate As DateTime
    Public Property MachineName As String
    Public Property MachineID As Integer
    Public Property Group As String
    Public Property IsFolder As Boolean
    Public Property Entries As New List(Of FtpEntry)

    Private _isChecked As Boolean? = False
    Public Property IsChecked As Boolean?
        Get
            Return _isChecked
        End Get
        Set(value As Boolean?)
            _isChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsChecked)))
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
