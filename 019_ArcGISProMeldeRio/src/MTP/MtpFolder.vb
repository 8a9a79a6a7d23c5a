Imports System.IO
Imports PortableDevices

Namespace MTP
    ''' <summary>
    ''' Wraps one device folder. Its contents are fetched once on first use and then cached for the
    ''' life of the instance.
    ''' </summary>
    <DebuggerDisplay("{ToString()}")>
    Public Class MtpFolder

        Private _portableDevice As PortableDevice
        Private _portableDeviceFolder As PortableDeviceFolder
        Private _isLoaded As Boolean = False
        Private _folders As List(Of MtpFolder)
        Private _files As List(Of MtpFile)

        Public Overridable ReadOnly Property Name As String
            Get
                Return _portableDeviceFolder.Name
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Folder" & ": " & Name
        End Function

        ''' <summary>
        ''' Initialize the MTPFolder object
        ''' </summary>
        ''' <param name="portableDeviceFolder">The portable device folder</param>
        ''' <param name="portableDevice">The portable device</param>
        Public Sub New(portableDeviceFolder As PortableDeviceFolder, portableDevice As PortableDevice)
            _portableDeviceFolder = portableDeviceFolder
            _portableDevice = portableDevice
        End Sub

        ''' <summary>
        ''' There is no refresh, so files uploaded or folders created after the first load never
        ''' show up in this instance's lists.
        ''' </summary>
        Private Sub GetContentsIfNeeded()
            If _isLoaded Then
                Return
            End If

            ' The lists below are built from the folder's Files after this single-level fetch.
            _portableDevice.GetContentsNonRecursive(_portableDeviceFolder)

            _folders =
                _portableDeviceFolder.Files.OfType(Of PortableDeviceFolder)().Select(
                    Function(folder) New MtpFolder(folder, _portableDevice)).
                    ToList()

            _files = _portableDeviceFolder.Files.OfType(Of PortableDeviceFile)().
                Select(Function(portableDeviceFile) New MtpFile(portableDeviceFile, _portableDevice)).
                ToList()

            ' The flag is set only after both lists are built, so if the device call throws, the
            ' next call tries again.
            _isLoaded = True
        End Sub

        ''' <summary>
        ''' Get the files in this folder
        ''' </summary>
        Public Function GetFiles() As IEnumerable(Of MtpFile)
            GetContentsIfNeeded()
            Return _files
        End Function

        ''' <summary>
        '''  Get the files in this folder
        ''' </summary>
        ''' <param name="extension">The extension of the files that we need to get</param>
        ''' <returns></returns>
        Public Function GetFiles(extension As String) As IEnumerable(Of MtpFile)
            ' Case-insensitive suffix match. An empty extension returns all files.
            Return GetFiles().Where(Function(mtpFile) mtpFile.Name.ToLower().EndsWith(extension.ToLower()))
        End Function

        ''' <summary>
        ''' Get the subfolders in this folder
        ''' </summary>
        Public Function GetFolders() As IEnumerable(Of MtpFolder)
            GetContentsIfNeeded()
            Return _folders
        End Function

        ''' <summary>
        ''' Get a given subfolder
        ''' </summary>
        ''' <param name="folderName">The name of the subfolder that we want to get</param>
        ''' <returns>The requested folder if it exists, null if not</returns>
        Public Function GetFolder(folderName As String) As MtpFolder
            ' Names are compared case-insensitively. When two names differ only by case, the first
            ' one wins, and Nothing is returned when none match.
            Return GetFolders().FirstOrDefault(Function(mtpFolder) mtpFolder.Name.ToLower() = folderName.ToLower())
        End Function

        ''' <summary>
        ''' Download the given file to a local folder on the disk
        ''' </summary>
        ''' <param name="fileName">The name of the file that we want to download</param>
        ''' <param name="localFilePath">The path where we want to save the file</param>
        Public Sub DownloadFile(fileName As String, localFilePath As String)
            GetContentsIfNeeded()
            ' Unlike GetFolder, this match is exact and case-sensitive, and a missing file is
            ' skipped without error.
            Dim portableDeviceFile = _portableDeviceFolder.Files.OfType(Of PortableDeviceFile)().
                FirstOrDefault(Function(portableDeviceFile2) portableDeviceFile2.Name = fileName)

            If portableDeviceFile Is Nothing Then
                Return
            End If

            ' The whole file is held in memory before it is written, and an existing local file is
            ' overwritten.
            Dim data As Byte() = _portableDevice.DownloadFileToStream(portableDeviceFile)
            File.WriteAllBytes(localFilePath, data)
        End Sub

        ''' <summary>
        ''' Upload a file from local disk to the device
        ''' </summary>
        ''' <param name="localFilePath">The path to the file on disk</param>
        Public Sub UploadFile(localFilePath As String)
            _portableDevice.TransferContentToDevice(localFilePath, _portableDeviceFolder.Id)
        End Sub

        ''' <summary>
        ''' The whole local file is loaded into memory. On the device the file gets uploadFileName,
        ''' not the local name.
        ''' </summary>
        Public Sub UploadFile(localFilePath As String, uploadFileName As String)
            Using stream = New MemoryStream(File.ReadAllBytes(localFilePath))
                _portableDevice.TransferContentToDeviceFromStream(uploadFileName, stream, _portableDeviceFolder.Id)
            End Using
        End Sub

        Public Function CreateFolder(folderName As String) As MtpFolder
            Dim newFolderId As String = _portableDevice.CreateFolder(_portableDeviceFolder.Id, folderName)
            ' The new folder is not added to this folder's cached subfolder list.
            Dim newPortableDeviceFolder As New PortableDeviceFolder(newFolderId, folderName)
            Return New MtpFolder(newPortableDeviceFolder, _portableDevice)
        End Function
    End Class
End Namespace
