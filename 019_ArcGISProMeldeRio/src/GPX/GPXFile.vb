' Reads tracks and waypoints from GPX files through the GpxControl library and turns its DataTable
' rows into GpxTrack, GpxTrackpoint and GpxWaypoint objects. It also writes those objects back out
' as GPX 1.0 text built from the format-string templates below. Every library call passes the same
' serial constant. A write always runs in a fixed order: the header with the current UTC time and
' the extent bounds, then one block per track or waypoint, then the footer that closes the root
' element. Numbers are parsed and formatted with the invariant culture, so the decimal separator
' stays a dot whatever the machine's locale.
Imports System.Text

Namespace GPX
''' <summary>
''' Schnittstelle zur GpxControl Library
''' </summary>
Public Class GpxManager
    Private Const GPX_CONTROL_SERIAL As String = "YOUR-GPXCONTROL-SERIAL"
    ''' <summary>
    ''' Placeholder {0} takes the creation time, and {1} to {4} take maxlat, maxlon, minlat and
    ''' minlon, which BuildGPXHeader fills from the envelope's Y (latitude) and X (longitude)
    ''' limits.
    ''' </summary>
    Private Const GPX_HEADER As String = "<?xml version=""1.0"" encoding=""UTF-8""?>
<gpx
  version=""1.0""
  creator=""VALVOBEX""
  xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""
  xmlns=""http://www.topografix.com/GPX/1/0""
  xsi:schemaLocation=""http://www.topografix.com/GPX/1/0 http://www.topografix.com/GPX/1/0/gpx.xsd"">
<time>{0}</time>
<bounds maxlat=""{1}"" maxlon=""{2}"" minlat=""{3}"" minlon=""{4}""/>
"
    Private Const GPX_FOOTER As String = "</gpx>
"

    ''' <summary>
    ''' This is a VB literal, so backslash is an ordinary character and the doubled quote is one
    ''' double quote. GetXMLSafeString replaces each character listed here with an underscore.
    ''' </summary>
    Private Const RESERVED_CHARS As String = "|\\?*<\"":>+[]/'"
    Private Const TRACK_HEADER As String = "<trk>
<name>{0}</name>
<trkseg>
"
    Private Const TRACK_FOOTER As String = "</trkseg>
</trk>
"
    Private Const GPX_TRACK As String = "<trkpt lat=""{0}"" lon=""{1}"">
<ele>{2}</ele>
<time>{3}</time>
</trkpt>
"
    Private Const GPX_WAYPOINT As String = "<wpt lat=""{0}"" lon=""{1}"">
<ele>{2}</ele>
<name>{3}</name>
<cmt></cmt>
<desc></desc>
</wpt>
"

    '''<summary>
    '''Return a list of GPX Tracks with all the track points
    '''</summary>
    Public Shared Function GetListOfTracksFromGpxFile(gpxPath As String, originalfileName As String) As List(Of GpxTrack)
        Dim gpxTracks As New List(Of GpxTrack)
        Dim lyrname As String = ""
        ' The pattern is not anchored and takes the text after the first hyphen, up to ".gpx", as
        ' the layer name. For example, "0000_00_00 00_00_00 abc-River walk.gpx" yields "River
        ' walk", while "0000_00_00 00_00_00 abc.gpx" yields an empty name.
        Dim regex As New System.Text.RegularExpressions.Regex("\d\d\d\d_\d\d_\d\d \d\d_\d\d_\d\d [^-\.]*-?(.*)\.gpx")
        Dim match As System.Text.RegularExpressions.Match = regex.Match(originalfileName)
        ' When nothing matches, lyrname stays empty and every point gets an empty Name.
        If match.Success AndAlso match.Groups.Count = 2 Then
            lyrname = match.Groups(1).Value
        End If
        ' Each DataTable is one track, and its TableName becomes the track name. Columns are read
        ' by position: 0 latitude, 1 longitude, 2 elevation, 3 time.
        For Each dataTable As DataTable In GpxControl.GetGPXTracks(gpxPath, GPX_CONTROL_SERIAL)
            Dim gpxPoints As New List(Of GpxTrackpoint)(dataTable.Rows.Count)

            For Each row As DataRow In dataTable.Rows
                ' If latitude, longitude or elevation fails to parse, that row is skipped silently
                ' and the track keeps its other points. Other exception types are not caught here.
                Try
                    Dim gpxPoint As New GpxTrackpoint With {
                        .Name = lyrname
                    }

                    gpxPoint.Latitude = Double.Parse(row(0), System.Globalization.CultureInfo.InvariantCulture)
                    gpxPoint.Longitude = Double.Parse(row(1), System.Globalization.CultureInfo.InvariantCulture)

                    ' An empty elevation leaves Elevation at 0, and the writer later emits that 0.
                    If row(2) IsNot Nothing AndAlso row(2).ToString() <> "" Then gpxPoint.Elevation = Double.Parse(row(2), System.Globalization.CultureInfo.InvariantCulture)

                    gpxPoint.Date = row(3)

                    gpxPoints.Add(gpxPoint)
                Catch ex As FormatException
                End Try
            Next

            gpxTracks.Add(New GpxTrack(gpxPoints, dataTable.TableName))
        Next

        Return gpxTracks
    End Function

    ''' <summary>
    ''' Ruft die Anzahl der Tracks und deren Trackpoints aus einer GPX-Datei ab.
    ''' </summary>
    ''' <param name="gpxPath">Der Pfad zur GPX-Datei.</param>
    ''' <returns>Ein Tupel, das die Anzahl der Tracks und die Anzahl der Trackpoints enthält.</returns>
    Public Shared Function GetTrackCountFromGpxFile(gpxPath As String) As Tuple(Of Integer, Integer)
        Dim values As ArrayList = GpxControl.GetTracksCount(gpxPath, GPX_CONTROL_SERIAL)
        ' Item 0 of the returned list is ignored. Items 1 and 2 become the track count and the
        ' trackpoint count.
        Return New Tuple(Of Integer, Integer)(CInt(values(1)), CInt(values(2)))
    End Function

    ''' <summary>
    ''' Return a list of GPX Waypoints
    ''' </summary>
    Public Shared Function GetListOfWaypointsFromGpxFile(gpxPath As String) As List(Of GpxWaypoint)
        Dim gpxWaypoints As New List(Of GpxWaypoint)

        ' GetWaypointCountFromGpxFile uses the same argument 2, so both methods read the same
        ' tables. Columns are: 0 name, 1 latitude, 2 longitude, 3 elevation, 4 comment, 5 symbol,
        ' 6 time.
        For Each dataTable As DataTable In GpxControl.GetAllGpxPoint(gpxPath, 2, GPX_CONTROL_SERIAL)
            For Each row As DataRow In dataTable.Rows
                Try
                    Dim gpxWaypoint As New GpxWaypoint

                    gpxWaypoint.Name = row(0)
                    gpxWaypoint.Latitude = Double.Parse(row(1), System.Globalization.CultureInfo.InvariantCulture)
                    gpxWaypoint.Longitude = Double.Parse(row(2), System.Globalization.CultureInfo.InvariantCulture)

                    If row(3) IsNot Nothing AndAlso row(3).ToString() <> "" Then gpxWaypoint.Elevation = Double.Parse(row(3), System.Globalization.CultureInfo.InvariantCulture)

                    gpxWaypoint.Cmt = row(4)
                    gpxWaypoint.Sym = row(5)
                    gpxWaypoint.Time = row(6)

                    gpxWaypoints.Add(gpxWaypoint)
                Catch ex As FormatException
                End Try
            Next
        Next

        Return gpxWaypoints
    End Function

    ''' <summary>
    ''' Ruft die Anzahl der Waypoints aus einer GPX-Datei ab.
    ''' </summary>
    ''' <param name="gpxPath">Der Pfad zur GPX-Datei.</param>
    ''' <returns>Die Anzahl der Waypoints.</returns>
    Public Shared Function GetWaypointCountFromGpxFile(gpxPath As String) As Integer
        ' This counts every row, including rows the reader drops on a FormatException, so it can
        ' be larger than the list GetListOfWaypointsFromGpxFile returns.
        Return GpxControl.GetAllGpxPoint(gpxPath, 2, GPX_CONTROL_SERIAL).OfType(Of DataTable).Sum(Function(dataTable) dataTable.Rows.Count)
    End Function

    Public Shared Sub WriteListOfTracksToGpxFile(gpxPath As String, listOfGpxTracks As List(Of GpxTrack), layerExtent As ArcGIS.Core.Geometry.Envelope)
        ' File.Create overwrites an existing file. The StreamWriter's default UTF-8 encoding
        ' matches the encoding declared in the header.
        Using sWriter As New System.IO.StreamWriter(System.IO.File.Create(gpxPath))
            sWriter.Write(BuildGPXHeader(layerExtent:=layerExtent))

            For Each gpxTrack As GpxTrack In listOfGpxTracks
                sWriter.Write(BuildGPXTrackString(gpxTrack))
            Next

            sWriter.Write(GPX_FOOTER)
            sWriter.Flush()
        End Using
    End Sub

    Public Shared Sub WriteListOfWaypointsToGpxFile(gpxPath As String, listOfWaypoints As List(Of GpxWaypoint), layerExtent As ArcGIS.Core.Geometry.Envelope)
        ' Only name, position and elevation are written. Cmt, Sym and Time are not written, and
        ' the cmt and desc elements stay empty.
        Using sWriter As New System.IO.StreamWriter(System.IO.File.Create(gpxPath))
            sWriter.Write(BuildGPXHeader(layerExtent:=layerExtent))

            For Each gpxWaypoint As GpxWaypoint In listOfWaypoints
                sWriter.Write(BuildGPXWaypointString(gpxWaypoint))
            Next

            sWriter.Write(GPX_FOOTER)
            sWriter.Flush()
        End Using
    End Sub
    Private Shared Function BuildGPXHeader(layerExtent As ArcGIS.Core.Geometry.Envelope) As String
        ' Latitude maps to Y and longitude to X, so maxlat is YMax and minlon is XMin.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, GPX_HEADER, GetCurrentTimeGPXString(), layerExtent.YMax, layerExtent.XMax, layerExtent.YMin, layerExtent.XMin)
    End Function

    Public Shared Function GetTimeGPXStringFromTime(datetime As DateTime) As String
        ' The trailing Z is a literal and no conversion happens, so the caller must pass a UTC
        ' value, as GetCurrentTimeGPXString does.
        Return datetime.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Shared Function GetCurrentTimeGPXString() As String
        Return GetTimeGPXStringFromTime(DateTime.UtcNow)
    End Function

    Private Shared Function BuildGPXTrackString(gpxTrack As GpxTrack) As String
        Dim sb As StringBuilder = New StringBuilder
        sb.Append(BuildGPXTrackHeader(gpxTrack.TrackName))

        For Each gpxPoint As GpxTrackpoint In gpxTrack.GpxPoints
            ' Date is inserted unescaped and unchanged, so it must already be GPX time text, such
            ' as the text read in by GetListOfTracksFromGpxFile.
            sb.Append(String.Format(System.Globalization.CultureInfo.InvariantCulture, GPX_TRACK, gpxPoint.Latitude, gpxPoint.Longitude, gpxPoint.Elevation, gpxPoint.Date))
        Next

        sb.Append(BuildGPXTrackFooter())

        Return sb.ToString()
    End Function
    Private Shared Function BuildGPXTrackHeader(layerName As String) As String
        ' Reserved characters are replaced first, then Escape encodes what remains. For example,
        ' "A/B & C" becomes "A_B &amp; C".
        Dim trackName As String = System.Security.SecurityElement.Escape(GetXMLSafeString(layerName))
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, TRACK_HEADER, trackName)
    End Function

    Private Shared Function BuildGPXWaypointString(gpxWaypoint As GpxWaypoint) As String
        ' Waypoint names are escaped but do not pass through GetXMLSafeString, so characters such
        ' as slash or colon are kept.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, GPX_WAYPOINT, gpxWaypoint.Latitude, gpxWaypoint.Longitude, gpxWaypoint.Elevation, System.Security.SecurityElement.Escape(gpxWaypoint.Name))
    End Function

    Private Shared Function GetXMLSafeString(ByVal str As String) As String
        Dim result As String = String.Copy(str)

        For count As Integer = 0 To RESERVED_CHARS.Length - 1
            Dim sub_str As String = RESERVED_CHARS.Substring(count, 1)

            ' Skipping Replace when the character is absent does not change the result.
            If result.Contains(sub_str) Then
                result = result.Replace(sub_str, "_")
            End If
        Next

        Return result
    End Function

    Private Shared Function BuildGPXTrackFooter() As String
        Return TRACK_FOOTER
    End Function

    Public Shared Function MergeGPXFiles(files As List(Of String)) As DataTable
        Dim input As New ArrayList(files)
        ' Only the first element of the library's result list is returned, as a DataTable.
        Dim results As ArrayList = GpxControl.MergeGPXTracks(input, GPX_CONTROL_SERIAL)
        Return results(0)
    End Function

End Class

Public Class GpxTrack
    Public ReadOnly TrackName As String
    Public GpxPoints As List(Of GpxTrackpoint)

    Sub New(Optional gpxPoints As List(Of GpxTrackpoint) = Nothing, Optional trackName As String = "")
        Me.TrackName = trackName
        ' A missing list becomes an empty one, so BuildGPXTrackString can loop over GpxPoints
        ' without a null check and writes an empty trkseg.
        If gpxPoints Is Nothing Then gpxPoints = New List(Of GpxTrackpoint)()
        Me.GpxPoints = gpxPoints
    End Sub
End Class

Public Class GpxWaypoint
    Inherits GpxPoint

    Public Cmt As String
    Public Sym As String
    Public Time As String
End Class
Public Class GpxTrackpoint
    Inherits GpxPoint
    ''' <summary>
    ''' The time stays a string in both directions and is never parsed.
    ''' </summary>
    Public [Date] As String
End Class

Public Class GpxPoint
    Public Name As String
    Public Latitude As Double
    Public Longitude As Double
    Public Elevation As Double
End Class
End Namespace
