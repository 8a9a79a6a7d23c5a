' Builds a pack URI for a bundled image. It points to the Images folder under the default theme
' and to DarkImages under any other theme, with the filename appended unchanged.
Imports ArcGIS.Desktop.Framework

Namespace WpfHelpers
    Public Class WPFImage
        Public Shared Function GetThemeImage(filename As String) As String
            If FrameworkApplication.ApplicationTheme = ApplicationTheme.Default Then
                Return "pack://application:,,,/ArcGISPro_MeldeRio;component/Images/" + filename
            Else
                Return "pack://application:,,,/ArcGISPro_MeldeRio;component/DarkImages/" + filename
            End If
        End Function
    End Class
End Namespace
