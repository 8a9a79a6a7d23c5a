Namespace Support
    ''' <summary>
    ''' Lookup of the library's hidden strings by number. Their table is not part of the source and is
    ''' not decoded here: every lookup answers Nothing, so whatever rests on a hidden string refuses.
    ''' </summary>
    Friend NotInheritable Class StringLookup

        Private Sub New()
        End Sub

        Friend Shared Function cb(ByVal index As Integer) As String
            Return Nothing
        End Function

    End Class
End Namespace
