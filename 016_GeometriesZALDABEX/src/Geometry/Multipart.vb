' Bounds a geometry made of several parts by merging the envelopes of its parts with
' Envelope.Union. The proximity search reads this envelope to prune pairs of geometries.
Namespace Geometry
Public MustInherit Class Multipart

    Public ReadOnly Property Parts As List(Of Part) = New List(Of Part)
    Public ReadOnly Property Envelope As Envelope

    ''' <summary>
    ''' The given list is kept as is and replaces the initializer's empty list. With no parts,
    ''' Envelope stays Nothing.
    ''' </summary>
    Public Sub New(parts As List(Of Part))
        _Parts = parts
        Dim unionEnvelope As Envelope = Nothing
        For Each currentPart In parts
            If unionEnvelope Is Nothing Then
                unionEnvelope = currentPart.Envelope
            Else
                unionEnvelope = unionEnvelope.Union(currentPart.Envelope)
            End If
        Next
        _Envelope = unionEnvelope
    End Sub

End Class
End Namespace
