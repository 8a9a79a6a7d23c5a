Imports System.ComponentModel

Namespace FileHelper
''' <summary>A file of the local disk, as an IFile: its path is known at once.</summary>
Public Class DiskFile
    Implements IFile

    ''' <summary>
    ''' The path as given to the constructor; Name and IsReady both read from it, and nothing checks
    ''' that it is absolute or exists.
    ''' </summary>
    Private ReadOnly _path As String

    Public Sub New(path As String)
        _path = path
    End Sub

    Public ReadOnly Property Name As String Implements IFile.Name
        Get
            Return IO.Path.GetFileName(_path)
        End Get
    End Property

    Public ReadOnly Property IsReady As Boolean Implements IFile.IsReady
        Get
            ' Checked on each read, so IsReady turns false as soon as the file is gone from the
            ' disk.
            Return IO.File.Exists(_path)
        End Get
    End Property

    Public Function GetPath() As Task(Of String) Implements IFile.GetPath
        ' The path needs no fetching, so it comes back as an already completed task.
        Return Task.FromResult(_path)
    End Function

    ''' <summary>
    ''' Nothing to release; the file on disk is left in place.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
