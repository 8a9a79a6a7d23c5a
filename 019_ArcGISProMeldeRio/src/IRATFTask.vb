' A task's contract exposes its collected error points and a message text.
Imports ArcGISPro_MeldeRio.ZALDABEX

Public Interface IRATFTask
    ''' <summary>
    ''' Being settable, implementers or callers may replace the whole list.
    ''' </summary>
    Property TotalErrorPoints As List(Of ErrorPoint)

    Property Messages As String
End Interface
