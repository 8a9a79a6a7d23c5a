Imports PortableDevices

Namespace MTP
    ''' <summary>
    ''' A top-level storage folder on a device. The named folders below are found with a
    ''' case-insensitive lookup, and each is Nothing when the drive lacks it.
    ''' </summary>
    Public Class MtpDrive
        Inherits MtpFolder

        Private _portableDeviceFolder As PortableDeviceFolder
        Private _deviceName As String

        ''' <summary>
        ''' Get the ValvobexExport directory
        ''' </summary>
        Public ReadOnly Property ValvobexExportFolder As MtpFolder
            Get
                Return GetFolder("ValvobexExport")
            End Get
        End Property

        ''' <summary>
        ''' Get the Gpx directory
        ''' </summary>
        Public ReadOnly Property GpxFolder As MtpFolder
            Get
                Return GetFolder("Gpx")
            End Get
        End Property

        ''' <summary>
        ''' Get the ValvobexMaps directory
        ''' </summary>
        Public ReadOnly Property ValvobexMapsFolder As MtpFolder
            Get
                Return GetFolder("ValvobexMaps")
            End Get
        End Property


        ''' <summary>
        ''' Get the pictures directory
        ''' </summary>
        Private ReadOnly Property PictureFolder As MtpFolder
            Get
                Return GetFolder("Pictures")
            End Get
        End Property

        ''' <summary>
        ''' Get the Audio directory
        ''' </summary>
        Private ReadOnly Property AudioFolder As MtpFolder
            Get
                ' Audio files are read from the Documents folder.
                Return GetFolder("Documents")
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                ' A device "Tablet" with storage "Card" gives "Tablet - Card". An empty device
                ' name gives " - Card".
                Return _deviceName & " - " & _portableDeviceFolder.Name
            End Get
        End Property


        Public Sub New(portableDeviceFolder As PortableDeviceFolder, portableDevice As PortableDevice, deviceName As String)
            MyBase.New(portableDeviceFolder, portableDevice)
            _portableDeviceFolder = portableDeviceFolder
            _deviceName = deviceName
        End Sub

        ''' <summary>
        ''' Get a directory listing for the given extension
        ''' </summary>
        ''' <param name="extension">The extension of the files we need to get</param>
        ''' <returns>A list of photos file on the drive corresponding to the given extension</returns>
        Public Function GetPhotos(extension As String) As IEnumerable(Of MtpFile)
            ' A drive without a Pictures folder yields an empty list instead of Nothing.
            If Me.PictureFolder Is Nothing Then
                Return New MtpFile() {}
            End If

            ' Case-insensitive suffix match, so ".jpg" also matches "IMG_1.JPG", and an empty
            ' extension matches every file.
            Return PictureFolder.GetFiles().Where(Function(mtpFile) mtpFile.Name.ToLower().EndsWith(extension.ToLower()))
        End Function

        ''' <summary>
        ''' Copy a Photo to a given location
        ''' </summary>
        ''' <param name="photoName">The name of the photo to copy</param>
        ''' <param name="localPath">The local path where the photo will be copied on the disk</param>
        Public Sub DownloadPhoto(photoName As String, localPath As String)
            ' Does nothing when the Pictures folder is missing, and DownloadFile also returns
            ' silently if the photo is not found.
            If PictureFolder IsNot Nothing Then
                PictureFolder.DownloadFile(photoName, localPath)
            End If
        End Sub


        ''' <summary>
        ''' Copy Audio to a given location
        ''' </summary>
        ''' <param name="audioName">The name of the audio to copy</param>
        ''' <param name="localPath">The local path where the audio will be copied on the disk</param>
        Public Sub DownloadAudio(audioName As String, localPath As String)
            ' Does nothing when the Documents folder is missing or the file name has no exact
            ' match.
            If AudioFolder IsNot Nothing Then
                AudioFolder.DownloadFile(audioName, localPath)
            End If
        End Sub

    End Class
End Namespace
