' Holds shared constants and folder paths for the Android side of GSFNAV, and saves or loads a
' ProjectFile as a single JSON text file using Newtonsoft.Json.
Imports System.IO
Imports Newtonsoft.Json

Namespace GSFNAV.Android
Public Class Android
    ''' <summary>
    ''' Both name lists are lowercase, so any caller comparing names against them must handle casing
    ''' itself.
    ''' </summary>
    Public Shared ReadOnly RESERVED_LAYER_NAMES As String() = {"tracklog", "waypoint", "line", "polyg"}
    Public Shared ReadOnly GEOGSF_RESERVED_FIELD_NAMES As String() = {"objectid", "layer", "valvobex_prj_wkid", "valvobex_geometry_type", "valvobex_geometry", "valvobex_photos", "valvobex_audio", "valvobex_geometry_json", "geom"}

    Public Shared ReadOnly Property TemplateGdbPath As String
        Get
            ' Computed again on each access, and GetFullPath turns the combined path into an
            ' absolute one.
            Return Path.GetFullPath(Path.Combine(FileHelper.File.ApplicationPath, "Data", "GSFNAV", "TemplateAGMobile.gdb"))
        End Get
    End Property

    Public Shared ReadOnly Property LyrFilesPath As String
        Get
            Return Path.GetFullPath(Path.Combine(FileHelper.File.ApplicationPath, "Data", "GSFNAV", "Android"))
        End Get
    End Property

    Public Shared Sub WriteProjectFile(projectFilePath As String, projectFile As ProjectFile)
        Dim jsonString = JsonConvert.SerializeObject(projectFile)

        ' CreateText creates the file or truncates an existing one, so the whole previous project
        ' file is replaced, and the Using block disposes the writer even if Write throws.
        Using sw = IO.File.CreateText(projectFilePath)
            sw.Write(jsonString)
            sw.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Throws if the file is missing, and returns Nothing if the file holds the JSON literal null.
    ''' </summary>
    Public Shared Function ReadProjectFile(projectFilePath As String) As ProjectFile
        Dim jsonString = IO.File.ReadAllText(projectFilePath)
        Return JsonConvert.DeserializeObject(Of ProjectFile)(jsonString)
    End Function
End Class
End Namespace
