''' <summary>
''' Implemented by handlers that receive dropped paths together in one list.
''' </summary>
Public Interface IDragDropHandler
    Sub OnPathDrop(paths As List(Of String))
End Interface
