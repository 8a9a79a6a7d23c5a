Imports PortableDevices

Namespace MTP
    ''' <summary>
    ''' A file on a device storage, downloaded on demand: as an IFile, its path is that of its copy
    ''' in the temporary folder, made the first time it is asked for.
    ''' </summary>
    <DebuggerDisplay("{ToString()}")>
    Public Class MtpFile
        Implements FileHelper.IFile

        Private ReadOnly _portableDevice As PortableDevice
        Private ReadOnly _portableDeviceFile As PortableDeviceFile
        ''' <summary>
        ''' Caches the download as a task: the first GetPath call starts it and every later call
        ''' gets that same task back, so each instance fetches its file at most once. Nothing here
        ''' means no one has asked for the path yet.
        ''' </summary>
        Private _localCopy As Task(Of String)

        Public ReadOnly Property Name As String Implements FileHelper.IFile.Name
            Get
                Return _portableDeviceFile.Name
            End Get
        End Property

        Public ReadOnly Property IsReady As Boolean Implements FileHelper.IFile.IsReady
            Get
                ' True only when the download task finished without a fault or cancellation.
                ' Because the cached task is reused, a failed download stays not ready, and later
                ' GetPath calls return that same failed task.
                Return _localCopy IsNot Nothing AndAlso _localCopy.Status = TaskStatus.RanToCompletion
            End Get
        End Property

        Public Function GetPath() As Task(Of String) Implements FileHelper.IFile.GetPath
            If _localCopy Is Nothing Then
                _localCopy = Task.Run(Function()
                                          ' Each copy gets its own unique temporary folder. This
                                          ' lets it keep the device file's name without clashing
                                          ' with other downloaded files of the same name.
                                          Dim path = IO.Path.Combine(FileHelper.File.CreateUniqueTempFolder(), Name)
                                          Download(path)
                                          ' Raised on the thread-pool thread that ran the
                                          ' download, after the local file has been written.
                                          RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(IsReady)))
                                          Return path
                                      End Function)
            End If
            Return _localCopy
        End Function

        ''' <summary>
        ''' Nothing to release here; the temporary copy stays on disk.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Overrides Function ToString() As String
            Return "File" & ": " & Name
        End Function

        Public Sub New(portableDeviceFile As PortableDeviceFile, portableDevice As PortableDevice)
            _portableDeviceFile = portableDeviceFile
            _portableDevice = portableDevice
        End Sub

        Public Sub Download(localFilePath As String)
            ' DownloadFileToStream hands back the whole file as a byte array, so the file is held
            ' in memory in full before it is written.
            IO.File.WriteAllBytes(localFilePath, _portableDevice.DownloadFileToStream(_portableDeviceFile))
        End Sub
    End Class

    ''' <summary>
    ''' The storages (drives) of the connected devices.
    ''' </summary>
    Public NotInheritable Class MTP

        Private Sub New()
        End Sub

        Public Shared Function GetListOfDrives() As Task(Of List(Of MtpDrive))
            ' Device enumeration runs on the thread pool so the caller is not blocked while
            ' devices are queried.
            Return Task.Run(Function()
                                Dim devices As New PortableDeviceCollection()
                                devices.Refresh()
                                ' Refresh fills the collection with the connected devices before
                                ' they are enumerated. Each device's drives are flattened into one
                                ' list, and OfType keeps only MtpDrive items, dropping any Nothing
                                ' entries.
                                Return devices.SelectMany(Function(device) New MtpDevice(device).GetDrives()).OfType(Of MtpDrive)().ToList()
                            End Function)
        End Function
    End Class
End Namespace
