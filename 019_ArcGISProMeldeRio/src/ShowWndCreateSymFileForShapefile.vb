' Opens the shapefile symbology export window as one modeless window, owned by the main
' application window. A click while it is open does nothing, and closing it clears the reference
' so the next click opens a new one.
Imports System.Windows
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Contracts
Imports LanviNia

Friend Class ShowWndCreateSymFileForShapefile
    Inherits Button
    ''' <summary>
    ''' Holds the open window, or Nothing when none is shown. OnClick uses it to tell whether the
    ''' window is already open.
    ''' </summary>
    Private WithEvents _wndcreatesymfileforshapefile As WndCreateSymFileForShapefile = Nothing

    Protected Overrides Sub OnClick()
        'already open?
        If _wndcreatesymfileforshapefile IsNot Nothing Then Return
        _wndcreatesymfileforshapefile = New WndCreateSymFileForShapefile()
        _wndcreatesymfileforshapefile.Owner = System.Windows.Application.Current.MainWindow
        ' Without this reset the field would keep the closed window, and the button would never
        ' open it again.
        AddHandler _wndcreatesymfileforshapefile.Closed, (Sub() OnCloseProWindowEvent())
        _wndcreatesymfileforshapefile.Show()
    End Sub

    Public Sub OnCloseProWindowEvent()
        _wndcreatesymfileforshapefile = Nothing
    End Sub
End Class
