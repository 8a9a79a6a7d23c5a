Imports System.IO
Imports System.Reflection

Namespace FileHelper
''' <summary>
''' Paths of the add-in: its own folder, its temporary folder (the custom one of the settings or a
''' MeldeRio folder in the system's), and unique names in them.
''' </summary>
Public Class File

    ''' <summary>Folder of the add-in's assembly, where its Data, Gdal and tools folders lie.</summary>
    Public Shared ReadOnly Property ApplicationPath As String
        Get
            Return IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

    ''' <summary>The add-in's own temporary folder, created when missing; the whole folder may be emptied.</summary>
    Public Shared ReadOnly Property TempFolderPath As String
        Get
            Dim root = If(My.Settings.isCustomTemp AndAlso My.Settings.tempFolder <> "", My.Settings.tempFolder, IO.Path.GetTempPath())
            Dim folder = IO.Path.Combine(root, "MeldeRio")
            Directory.CreateDirectory(folder)
            Return folder
        End Get
    End Property

    ''' <summary>A new empty folder in the temporary folder.</summary>
    Public Shared Function CreateUniqueTempFolder() As String
        Dim folder = IO.Path.Combine(TempFolderPath, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>A path in the temporary folder with this extension, that nothing uses yet (not created).</summary>
    Public Shared Function GetUniqueTempFile(extension As String) As String
        Return IO.Path.Combine(TempFolderPath, "t" & Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>
    ''' The path itself when free, else the same name with the first free number: "carte.nav" gives
    ''' "carte_1.nav" when "carte.nav" exists.
    ''' </summary>
    Public Shared Function GetUniqueOutputPath(path As String) As String
        Dim folder = IO.Path.GetDirectoryName(path)
        Dim name = IO.Path.GetFileNameWithoutExtension(path)
        Dim extension = IO.Path.GetExtension(path)
        Dim candidate = path
        Dim index = 1
        While IO.File.Exists(candidate) OrElse Directory.Exists(candidate)
            candidate = IO.Path.Combine(folder, $"{name}_{index}{extension}")
            index += 1
        End While
        Return candidate
    End Function

    Public Shared Sub RemoveReadOnly(path As String)
        Dim info As New FileInfo(path)
        If info.Exists AndAlso info.IsReadOnly Then info.IsReadOnly = False
    End Sub

    ''' <summary>Pack address of an image of the add-in's Images folder.</summary>
    Public Shared Function GetImageURI(imageName As String) As Uri
        Return New Uri($"pack://application:,,,/ArcGISPro_MeldeRio;component/Images/{imageName}")
    End Function

End Class
End Namespace
