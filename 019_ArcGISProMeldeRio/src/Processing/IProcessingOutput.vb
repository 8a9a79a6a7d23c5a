Namespace Processing
    ''' <summary>
    ''' Where a task writes its features: an existing layer or a new one. Header names it in a list,
    ''' HeaderWithName adds the new layer's name.
    ''' </summary>
    Public Interface ProcessingOutput
        ReadOnly Property Header As String
        ReadOnly Property HeaderWithName As String
    End Interface
End Namespace
