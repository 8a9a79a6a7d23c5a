' Writes a .mp text file that describes a map. The file holds a header section with a random map
' ID, the map name and fixed level settings. After it comes one shapefile section for each
' non-empty polyline, polygon or point path. The caller creates the object, sets the shapefile
' path properties, then calls WriteFile, which overwrites the file at Path. MapID is generated
' once in the constructor and exposed read-only, so the same value can be passed on to other code.
Imports System.IO
Imports System.Text

Namespace Garmin
Public Class MpFile
    Public Property Path As String
    Private _mapID As String
    ''' <summary>
    ''' Set only in the constructor; the private setter keeps the random ID fixed for the object's
    ''' lifetime.
    ''' </summary>
    Public Property MapID As String
        Get
            Return _mapID
        End Get
        Private Set(value As String)
            _mapID = value
        End Set
    End Property

    Public Property MapName As String

    Public Property Marin As Boolean

    ''' <summary>
    ''' Win32 call that writes the short (8.3) form of a path into the buffer and returns its
    ''' length.
    ''' </summary>
    Public Declare Unicode Function GetShortPathName Lib "kernel32.dll" Alias "GetShortPathNameW" (ByVal lpszLongPath As String, ByVal lpszShortPath As StringBuilder, ByVal cchBuffer As Integer) As Integer

    Public Property PointShapefilePath As String

    ''' <summary>
    ''' Each short-path property uses a fixed 256-character buffer and ignores the return value, so
    ''' the result is whatever the buffer holds after the call.
    ''' </summary>
    Private ReadOnly Property PointShapefileShortPath As String
        Get
            Dim buffer = New StringBuilder(256)
            GetShortPathName(PointShapefilePath, buffer, buffer.Capacity)
            Return buffer.ToString()
        End Get
    End Property

    Public Property PolylineShapefilePath As String

    Private ReadOnly Property PolylineShapefileShortPath As String
        Get
            Dim buffer = New StringBuilder(256)
            GetShortPathName(PolylineShapefilePath, buffer, buffer.Capacity)
            Return buffer.ToString()
        End Get
    End Property

    Public Property PolygonShapefilePath As String

    Private ReadOnly Property PolygonShapefileShortPath As String
        Get
            Dim buffer = New StringBuilder(256)
            GetShortPathName(PolygonShapefilePath, buffer, buffer.Capacity)
            Return buffer.ToString()
        End Get
    End Property

    Public Sub New(path As String, mapName As String, marin As Boolean)
        Me.Path = path
        ' MapID starts as Nothing, so appending eight random digits yields an eight-character
        ' string such as 40718235.
        Dim rdm As New Random
        For i As Integer = 0 To 7
            MapID &= rdm.Next(0, 9).ToString
        Next
        Me.MapName = mapName
        Me.Marin = marin
    End Sub

    Public Sub WriteFile()
        ' CreateText creates or overwrites the file as UTF-8. WriteLine adds one more CRLF after
        ' blocks that already end in one, which leaves a blank line after the header.
        Using sW As StreamWriter = File.CreateText(Path)
            sW.WriteLine(GetHeader)
            sW.WriteLine(GetShapefileDescription)
            sW.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Only the ID, the Name and the optional MARINE line vary; the remaining keys are constant.
    ''' </summary>
    Private Function GetHeader() As String
        Dim s As String = "[IMG ID]" & vbCrLf
        s &= "ID=" & MapID & vbCrLf
        s &= "Name=" & MapName & vbCrLf
        s &= "Copyright=VALVOBEX" & vbCrLf
        If Marin Then
            s &= "MARINE=X" & vbCrLf
        End If
        s &= "Transparent=Y" & vbCrLf
        s &= "PreProcess=P" & vbCrLf
        s &= "Datum=W84" & vbCrLf
        s &= "TreSize=2000" & vbCrLf
        s &= "Levels=8" & vbCrLf
        s &= "Level0=24" & vbCrLf
        s &= "Level1=23" & vbCrLf
        s &= "Level2=22" & vbCrLf
        s &= "Level3=21" & vbCrLf
        s &= "Level4=20" & vbCrLf
        s &= "Level5=19" & vbCrLf
        s &= "Level6=18" & vbCrLf
        s &= "Level7=17" & vbCrLf
        s &= "[END-IMG ID]" & vbCrLf

        Return s
    End Function

    ''' <summary>
    ''' Sections appear in polyline, polygon, point order, one for each path that is not empty; a
    ''' Nothing path also compares equal to "" in Visual Basic and is skipped.
    ''' </summary>
    Private Function GetShapefileDescription() As String
        Dim s As String = ""
        If PolylineShapefilePath <> "" Then
            s &= "[SHP]" & vbCrLf
            ' Name drops a trailing .shp in any letter case, so C:\data\roads.SHP becomes
            ' C:\data\roads; other paths are kept as given.
            s &= "Name=" & If(PolylineShapefilePath.EndsWith(".shp", StringComparison.OrdinalIgnoreCase), PolylineShapefilePath.Substring(0, PolylineShapefilePath.Length - 4), PolylineShapefilePath) & vbCrLf
            s &= "Type=64" & vbCrLf
            s &= "LabelField=Label" & vbCrLf
            s &= "TypeField=Type" & vbCrLf
            s &= "Level=0" & vbCrLf
            s &= "EndLevel=7" & vbCrLf
            s &= "[END-SHP]" & vbCrLf & vbCrLf
        End If
        If PolygonShapefilePath <> "" Then

            s &= "[SHP]" & vbCrLf
            s &= "Name=" & If(PolygonShapefilePath.EndsWith(".shp", StringComparison.OrdinalIgnoreCase), PolygonShapefilePath.Substring(0, PolygonShapefilePath.Length - 4), PolygonShapefilePath) & vbCrLf
            s &= "Type=128" & vbCrLf
            s &= "labelField=Label" & vbCrLf
            s &= "typeField=Type" & vbCrLf
            s &= "Level=0" & vbCrLf
            s &= "EndLevel=7" & vbCrLf
            s &= "[END-SHP]" & vbCrLf & vbCrLf
        End If
        If PointShapefilePath <> "" Then
            s &= "[SHP]" & vbCrLf
            s &= "Name=" & If(PointShapefilePath.EndsWith(".shp", StringComparison.OrdinalIgnoreCase), PointShapefilePath.Substring(0, PointShapefilePath.Length - 4), PointShapefilePath) & vbCrLf
            s &= "Type=16" & vbCrLf
            s &= "labelField=Label" & vbCrLf
            s &= "typeField=Type" & vbCrLf
            s &= "Level=0" & vbCrLf
            s &= "EndLevel=7" & vbCrLf
            s &= "[END-SHP]" & vbCrLf & vbCrLf
        End If
        Return s
    End Function

End Class
End Namespace
