Namespace FieldBasemap
''' <summary>
''' Settings of a basemap made for the field (portal category and sector, local copy, alerts the
''' field program raises near or inside the features of a layer).
''' </summary>
Public Class FieldBasemapManager

    ''' <summary>An alert on a layer of the basemap: when the position is near (Distance), inside or outside its features.</summary>
    Public Class Alert
        Public Property LayerName As String
        Public Property Type As ProximityInclusionTypes
        Public Property Distance As Double
        Public Property Message As String
    End Class

    Public Class FieldBasemapSettings
        Public Property KeepLocalCopy As Boolean
        Public Property LocalCopyPath As String
        Public Property CategoryID As Integer?
        Public Property SectorID As Integer?
        Public Property Alerts As New List(Of Alert)
    End Class

End Class
End Namespace
