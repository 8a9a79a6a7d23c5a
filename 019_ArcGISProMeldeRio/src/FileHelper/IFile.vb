Imports System.ComponentModel

Namespace FileHelper
''' <summary> 
''' Wrapper for file or directory from MTP Windows Shell Object or MTPDevice 
''' </summary>
Public Interface IFile
    Inherits IDisposable, INotifyPropertyChanged


    ''' <summary>
    ''' Get name of file
    ''' </summary>
    ReadOnly Property Name As String

    ''' <summary>
    ''' Check if file is avaible
    ''' </summary>
    ReadOnly Property IsReady As Boolean


    ''' <summary>
    ''' The path is returned as a Task, so callers must await it, unlike Name and IsReady.
    ''' </summary>
    Function GetPath() As Task(Of String)

End Interface
End Namespace
